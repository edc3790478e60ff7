''' <summary>
''' Sends prepaid-card refunds as credit notes through the single, not-sent and day-range export
''' calls. It checks the payload, the log note, and that no refund is sent twice. AddRefund writes a
''' refund row of shop 2 whose receipt number is its own id and that points back at sale 50.
''' </summary>
Public Class RefundTests
    Private Shared Sub AddRefund(conn As MySqlConnection, refundID As Integer, refundDate As Date, amount As Decimal)
        Exec(conn, "INSERT INTO PrepaidCardRefundDetail(RefundID, RefundComputerID, ShopID, DocType, ReceiptYear, ReceiptMonth, ReceiptID, RefundDate, " &
                   "RefundAmount, RefundFromTransactionID, RefundFromComputerID, MemberID, CardID, CardProductLevelID) " &
                   "VALUES (@p0, 1, 2, 9, @p1, @p2, @p0, @p3, @p4, 50, 1, 1, 1, 2)", refundID, refundDate.Year, refundDate.Month, refundDate, amount)
    End Sub

    <Fact>
    Public Sub RefundIsSentOnceAsACreditNoteWhoseVATAddsUpToTheRefund()
        Using conn = OpenDb()
            AddCashSale(conn, 50, Day1)
            Exec(conn, "INSERT INTO PrepaidCardInfo VALUES (1, 2, 'CARD1', 0, 1)")
            AddRefund(conn, 1, Day1, 100)
            AddRefund(conn, 2, Day1, 10)
            AddRefund(conn, 3, Day1.AddDays(1), 20)
            Dim exporter = NewExporter(conn)
            Dim resultText As String = ""
            Assert.True(exporter.ExportPrepaidRefundData_OneTransaction(1, 1, resultText), resultText)
            Dim cn = Payloads("refund").Single()
            ' Refund 1 of 100 splits at 7% into 93.46 before VAT and 6.54 tax; original_invoice
            ' carries the number of sale 50, and the name joins first and last name with two
            ' spaces.
            Assert.Equal({"cn", "CN", "2603/000001", "2603/000050", "REFUND", "6.54", "Ann  Lee"},
                         {cn("type"), cn("company_format"), cn("invoice_no"), cn("original_invoice"), cn("product")(0)("id"), cn("tax"), cn("customer")("name")})
            Assert.Equal({93.46D, 100D}, {CDec(cn("total")), CDec(cn("grand_total"))})
            Assert.Equal(100D, CDec(cn("product")(0)("before")) + CDec(cn("product")(0)("vat")))
            Assert.Equal("PrepaidRefund : Saved invoice_no 2603/000001", Exec(conn, "SELECT ExportNote FROM ExportDataToTRCloud_ExportTransactionLog").Rows(0)(0))

            ' The first not-sent run sends only refund 2, since refund 1 is marked, the second
            ' finds nothing, and the next day's range sends refund 3, so numbers 1 to 3 each
            ' arrive once.
            Assert.True(exporter.ExportPrepaidRefundData_NotSendDataToTRCloud(Shop, Day1, Day1, resultText), resultText)
            Assert.True(exporter.ExportPrepaidRefundData_NotSendDataToTRCloud(Shop, Day1, Day1, resultText), resultText)
            Assert.True(exporter.ExportPrepaidRefundData_AllDay(Day1.AddDays(1), Day1.AddDays(1), Shop, resultText), resultText)
            Assert.Equal({"2603/000001", "2603/000002", "2603/000003"}, Payloads("refund").Select(Function(r) CStr(r("invoice_no"))))
            Assert.Equal(3, CInt(Exec(conn, "SELECT COUNT(*) FROM ExportDataToTRCloud_SuccessTransactionDocument WHERE IsTransaction = 2").Rows(0)(0)))
        End Using
    End Sub
End Class
