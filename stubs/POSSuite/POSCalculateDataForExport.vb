' Stand-in for the point-of-sale suite's export calculation: it fills Export_Sale_OrderDetail and
' Export_Sale_PaymentDetail from a transaction's order lines and payments, splitting each
' VAT-inclusive amount into its before-VAT and VAT parts at the transaction's VATPercent.
Namespace POSCalculateDataForExport
    Public Module POSCalculateDataForExport
        ' The before-VAT part of a VAT-inclusive column, at four places, and the VAT part as the rest.
        Private Function SplitVAT(ByVal column As String, ByVal name As String) As String
            Dim beforeVAT As String = "ROUND((" & column & ") * 100 / (100 + ot.VATPercent), 4)"
            Return column & " as " & name & ", " & beforeVAT & " as " & name & "BeforeVAT, (" & column & ") - " & beforeVAT & " as " & name & "VAT"
        End Function

        Friend Function Execute(ByVal conn As MySqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using cmd As New MySqlCommand(sql, conn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Using adapter As New MySqlDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Replaces the export rows of one transaction. Returns False, with the reason in
        ''' resultText, when the transaction is not there or the SQL fails.
        ''' </summary>
        Public Function CalculateDataForExportForOneTransaction(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal conn As MySqlConnection, ByVal transID As Integer, ByVal computerID As Integer, ByVal flag As Boolean, ByRef resultText As String) As Boolean
            Try
                If Execute(conn, "Select TransactionID From OrderTransaction Where TransactionID = @p0 AND ComputerID = @p1", transID, computerID).Rows.Count = 0 Then
                    resultText = "Transaction " & transID & ":" & computerID & " not found"
                    Return False
                End If
                Execute(conn, "Delete From Export_Sale_OrderDetail Where TransactionID = @p0 AND ComputerID = @p1", transID, computerID)
                Execute(conn, "Delete From Export_Sale_PaymentDetail Where TransactionID = @p0 AND ComputerID = @p1", transID, computerID)
                Execute(conn, "Insert INTO Export_Sale_OrderDetail(TransactionID, ComputerID, OrderDetailID, SaleDate, ShopID, ProductID, OrderStatusID, Amount, " &
                                "TotalRetailPrice, TotalRetailPriceBeforeVAT, TotalRetailPriceVAT, DiscountPrice, DiscountPriceBeforeVAT, DiscountPriceVAT, " &
                                "SalePrice, SalePriceBeforeVAT, SalePriceVAT, ServiceCharge, ServiceChargeBeforeVAT, ServiceChargeVAT) " &
                              "Select od.TransactionID, od.ComputerID, od.OrderDetailID, ot.SaleDate, ot.ShopID, od.ProductID, od.OrderStatusID, od.Amount, " &
                                SplitVAT("od.TotalRetailPrice", "TotalRetailPrice") & ", " & SplitVAT("od.DiscountPrice", "DiscountPrice") & ", " &
                                SplitVAT("od.TotalRetailPrice - od.DiscountPrice", "SalePrice") & ", " & SplitVAT("od.ServiceCharge", "ServiceCharge") &
                              " From OrderDetail od INNER JOIN OrderTransaction ot ON od.TransactionID = ot.TransactionID AND od.ComputerID = ot.ComputerID " &
                              "Where od.TransactionID = @p0 AND od.ComputerID = @p1", transID, computerID)
                Execute(conn, "Insert INTO Export_Sale_PaymentDetail(TransactionID, ComputerID, PayDetailID, PayPriceBeforeVAT, PayPriceVAT) " &
                              "Select pd.TransactionID, pd.ComputerID, pd.PayDetailID, " &
                                "IF(pd.IsCalculateVAT = @p2, pd.Amount, ROUND(pd.Amount * 100 / (100 + ot.VATPercent), 4)), " &
                                "IF(pd.IsCalculateVAT = @p2, 0, pd.Amount - ROUND(pd.Amount * 100 / (100 + ot.VATPercent), 4)) " &
                              "From PayDetail pd INNER JOIN OrderTransaction ot ON pd.TransactionID = ot.TransactionID AND pd.ComputerID = ot.ComputerID " &
                              "Where pd.TransactionID = @p0 AND pd.ComputerID = @p1", transID, computerID, CInt(POSMySQL.DBConnection.SalePayDetailCalculateVATEnum.NoCalculateVAT))
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Reads a date that the caller passed as a quoted SQL literal.</summary>
        Friend Function DateFromLiteral(ByVal literal As String) As Date
            Return Date.ParseExact(literal.Trim("'"c), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Module
End Namespace

' Stand-in for the suite's report preparation: prepares the export rows of every transaction of a
' shop in a date range, as the sale export reads them right after.
Namespace PreGenDataSQL
    Public Class PreGenSQL
        Public Shared Sub PrepareSummaryDataForCreateSaleReport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal conn As MySqlConnection, ByVal reportKind As Integer, ByVal reportTypeID As String, ByVal shopID As Integer, ByVal startDate As String, ByVal endDate As String)
            Dim dt As DataTable = POSCalculateDataForExport.Execute(conn, "Select TransactionID, ComputerID From OrderTransaction Where ShopID = @p0 AND SaleDate >= @p1 AND SaleDate <= @p2",
                                                                    shopID, POSCalculateDataForExport.DateFromLiteral(startDate), POSCalculateDataForExport.DateFromLiteral(endDate))
            Dim resultText As String = ""
            For Each row As DataRow In dt.Rows
                POSCalculateDataForExport.CalculateDataForExportForOneTransaction(dbUtil, conn, CInt(row("TransactionID")), CInt(row("ComputerID")), False, resultText)
            Next
        End Sub
    End Class
End Namespace

' Stand-in for the suite's costing library: the cost of what a shop sold in a range, from the
' standard unit cost kept in Products.StdCost.
Namespace CostingClass.pRoMiSeCosting
    Public Class CostClass
        ''' <summary>
        ''' Creates table tableName with ProductID and TotalProductCost for the shop's sales from
        ''' startDate up to, not including, endDate. Both dates come as quoted SQL literals.
        ''' </summary>
        Public Sub ProductStdCost(ByVal tableName As String, ByVal shopID As Integer, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal startDate As String, ByVal endDate As String, ByVal conn As MySqlConnection)
            POSCalculateDataForExport.POSCalculateDataForExport.Execute(conn, "DROP TABLE IF EXISTS " & tableName)
            POSCalculateDataForExport.POSCalculateDataForExport.Execute(conn, "CREATE TABLE " & tableName & " Select od.ProductID, SUM(od.Amount * p.StdCost) as TotalProductCost " &
                "From OrderTransaction ot INNER JOIN OrderDetail od ON od.TransactionID = ot.TransactionID AND od.ComputerID = ot.ComputerID " &
                " INNER JOIN Products p ON od.ProductID = p.ProductID " &
                "Where ot.ShopID = @p0 AND ot.SaleDate >= @p1 AND ot.SaleDate < @p2 AND ot.TransactionStatusID = 2 AND od.OrderStatusID IN (1, 2, 5) " &
                "Group By od.ProductID", shopID, POSCalculateDataForExport.POSCalculateDataForExport.DateFromLiteral(startDate), POSCalculateDataForExport.POSCalculateDataForExport.DateFromLiteral(endDate))
        End Sub
    End Class
End Namespace
