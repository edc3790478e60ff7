''' <summary>
''' Seeds sent and unsent purchase orders, sale receipts and prepaid refunds, then checks that each
''' not-sent list call returns only the unsent ones with their header code, shop, card and member.
''' The date bounds go in as a SQL literal with its quotes already in place.
''' </summary>
Public Class NotSentListTests
    Private Const From As String = "'2026-03-05'"

    <Fact>
    Public Sub ListsLeaveOutWhatWasSentAndFreeBillsWhenAsked()
        Using conn = OpenDb()
            AddDocument(conn, 1, 1, Day1, New Decimal() {500, 1, 100, 100, 7})
            AddDocument(conn, 2, 1, Day1, New Decimal() {500, 1, 100, 100, 7})
            AddCashSale(conn, 1, Day1)
            AddCashSale(conn, 2, Day1)
            AddSale(conn, 3, Day1, 0)
            Exec(conn, "INSERT INTO PrepaidCardInfo VALUES (1, 2, 'CARD1', 0, 1)")
            Exec(conn, "INSERT INTO PrepaidCardRefundDetail VALUES (1, 1, 2, 9, 2026, 3, 1, @p0, 2, 5, 1, 1, 1, 1, 2), (2, 1, 2, 9, 2026, 3, 2, @p0, 2, 5, 1, 1, 1, 1, 2)", Day1)
            ' Marks document 1, receipt 1 and refund 2 as sent; as the asserts show, the third
            ' value 0, 1 or 2 tells documents, receipts and refunds apart, leaving document 2,
            ' receipt 2 and refund 1 unsent.
            Exec(conn, "INSERT INTO ExportDataToTRCloud_SuccessTransactionDocument VALUES (1, 2, 0), (1, 1, 1), (2, 1, 2)")

            Dim docs = ExportTRCloudSQL.GetDocumentNotSendToTRCloud(DB, conn, "2", From, From, "1", True)
            Assert.Equal({"2"}, docs.Rows.Cast(Of DataRow).Select(Function(r) r("DocumentID").ToString()))
            Dim docRow = ExportTRCloudSQL.GetDocumentNotSendToTRCloud(DB, conn, "2", From, From, "1", False).Rows.Cast(Of DataRow).Single()
            Assert.Equal({"PO", "S01", "2"}, {docRow("DocumentTypeHeader"), docRow("ProductLevelCode"), docRow("DocumentID").ToString()})

            ' Receipt 3 was paid 0: with the fifth argument True it drops out and only receipt 2
            ' remains, with False receipts 2 and 3 both come back.
            Assert.Equal(2, ExportTRCloudSQL.GetTransactionNotSendToTRCloud(DB, conn, "2", From, From, False, True).Rows.Count)
            Dim saleRow = ExportTRCloudSQL.GetTransactionNotSendToTRCloud(DB, conn, "2", From, From, True, False).Rows.Cast(Of DataRow).Single()
            Assert.Equal({"RC", "2"}, {saleRow("DocumentTypeHeader"), saleRow("TransactionID").ToString()})
            Assert.Equal(1, ExportTRCloudSQL.GetSaleDateForTransactionNotSendToTRCloud(DB, conn, "2", From, From, True).Rows.Count)

            Assert.Equal({"1"}, ExportTRCloudSQL.GetPrepaidRefundNotSendToTRCloud(DB, conn, "2", From, From, True).Rows.Cast(Of DataRow).Select(Function(r) r("RefundID").ToString()))
            Dim refundRow = ExportTRCloudSQL.GetPrepaidRefundNotSendToTRCloud(DB, conn, "2", From, From, False).Rows.Cast(Of DataRow).Single()
            Assert.Equal({"RF", "CARD1", "M001"}, {refundRow("DocumentTypeHeader"), refundRow("CardNo"), refundRow("MemberCode")})
        End Using
    End Sub
End Class
