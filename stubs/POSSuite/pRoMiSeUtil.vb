' Stand-in for the point-of-sale suite's utility module pRoMiSeUtil: SQL literals, document and
' receipt numbers, and the before-VAT and VAT parts of VAT-inclusive amounts.
Imports System.Globalization

Namespace pRoMiSeUtil
    Public Module pRoMiSeUtil
        Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>A quoted date literal, such as '2026-12-15'.</summary>
        Public Function FormatDateForMySQL(ByVal dDate As Date) As String
            Return "'" & dDate.ToString("yyyy-MM-dd", Invariant) & "'"
        End Function

        Public Function FormatDateTimeForMySQL(ByVal dDate As DateTime) As String
            Return "'" & dDate.ToString("yyyy-MM-dd HH:mm:ss", Invariant) & "'"
        End Function

        ''' <summary>Escapes text for a quoted MySQL literal.</summary>
        Public Function ReplaceSuitableStringForSQL(ByVal text As String) As String
            If text Is Nothing Then Return ""
            Return text.Replace("\", "\\").Replace("'", "''")
        End Function

        Public Function CreateNewGUID() As String
            Return Guid.NewGuid().ToString()
        End Function

        ''' <summary>
        ''' Header, two-digit year, two-digit month, "/" and the number padded to four digits, for
        ''' example PO2612/0007. displayYear 2 counts the year in the Buddhist era.
        ''' </summary>
        Public Function GetDocumentHeader(ByVal header As String, ByVal docYear As Integer, ByVal docMonth As Integer, ByVal docNumber As String, ByVal displayYear As Integer) As String
            If displayYear = 2 Then docYear += 543
            Return header & (docYear Mod 100).ToString("00") & docMonth.ToString("00") & "/" & docNumber.PadLeft(4, "0"c)
        End Function

        ''' <summary>Header, two-digit year, two-digit month, "/" and the receipt id padded to six digits.</summary>
        Public Function GetReceiptHeader(ByVal header As String, ByVal receiptYear As Integer, ByVal receiptMonth As Integer, ByVal receiptID As String) As String
            Return header & (receiptYear Mod 100).ToString("00") & receiptMonth.ToString("00") & "/" & receiptID.PadLeft(6, "0"c)
        End Function

        Public Function CalculateProductPriceExcludeVAT(ByVal price As Decimal, ByVal vatPercent As Decimal) As Decimal
            Return price * 100D / (100D + vatPercent)
        End Function

        Public Function CalculateProductPriceExcludeVATWithDecimalPosition(ByVal amount As Decimal, ByVal vatPercent As Decimal, ByVal places As Integer) As Decimal
            Return Math.Round(CalculateProductPriceExcludeVAT(amount, vatPercent), places, MidpointRounding.AwayFromZero)
        End Function

        Public Function CalculateVATFor4Digit(ByVal amount As Decimal, ByVal vatPercent As Decimal, ByVal places As Integer) As Decimal
            Return Math.Round(amount * vatPercent / (100D + vatPercent), places, MidpointRounding.AwayFromZero)
        End Function
    End Module
End Namespace

' Stand-in for the suite's SQL helpers of the front program.
Namespace POSDBSQLFront
    Public Module POSUtilSQL
        Public Function GetServerCurrentDateTime(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal conn As MySqlConnection) As DateTime
            Return CDate(dbUtil.List("Select NOW() as CurrentDateTime", conn).Rows(0)(0))
        End Function
    End Module
End Namespace
