Public Class SaleTests
    <Fact>
    Public Sub OneReceiptArrivesWithVATPartsThatAddUpToThePayment()
        Using conn = OpenDb()
            AddSale(conn, 1, Day1, 160.5D)
            AddOrder(conn, 1, 1, 100, 1, 107)
            AddOrder(conn, 1, 2, 101, 1, 53.5D)
            AddPay(conn, 1, 1, 1, 160.5D)
            Dim resultText As String = ""
            Assert.True(NewExporter(conn).ExportTransactionSaleData_OneTransaction(1, 1, resultText), resultText)
            Dim sale = Payloads("sale").Single()
            Assert.Equal({"000001", "RC", "M001", "Ann  Lee"}, {Right(sale("invoice_no"), 6), sale("company_format"), sale("customer")("title"), sale("customer")("name")})
            Assert.Equal(150D, CDec(sale("total")))
            Assert.Equal(10.5D, CDec(sale("tax")))
            Assert.Equal(160.5D, CDec(sale("grand_total")))
            Assert.Equal(0D, CDec(sale("c9")))
            Assert.Equal(1, Count(conn, "ExportDataToTRCloud_SuccessTransactionDocument"))
            Assert.Equal("1", Exec(conn, "SELECT ExportStatus FROM ExportDataToTRCloud_ExportTransactionLog").Rows(0)(0).ToString())
        End Using
    End Sub
End Class
