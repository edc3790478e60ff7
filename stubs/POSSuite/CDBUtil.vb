' Stand-in for the point-of-sale suite's database helper POSMySQL.POSControl.CDBUtil, which the
' calling program creates and hands to the library. It runs the given SQL through MySql.Data.
Namespace POSMySQL.POSControl
    Public Class CDBUtil
        Public Function List(ByVal sql As String, ByVal conn As MySqlConnection) As DataTable
            Return List(sql, conn, Nothing)
        End Function

        Public Function List(ByVal sql As String, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction) As DataTable
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(New MySqlCommand(sql, conn, trans))
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal conn As MySqlConnection) As Integer
            Return sqlExecute(sql, conn, Nothing)
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction) As Integer
            Using cmd As New MySqlCommand(sql, conn, trans)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class
End Namespace

' Stand-in for the suite's pay type ids; the stand-in schema's PayType rows use the same id.
Namespace POSMySQL
    Public Enum PayTypeEnum
        PayTypeCreditCard = 2
    End Enum
End Namespace

' Stand-in for the suite's PayDetail.IsCalculateVAT values.
Namespace POSMySQL.DBConnection
    Public Enum SalePayDetailCalculateVATEnum
        NoCalculateVAT = 0
    End Enum
End Namespace
