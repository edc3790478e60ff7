Imports System.IO
Public Class DocumentTests
    ''' <summary>
    ''' The asserts below read each array as product id, quantity, unit price, line amount and VAT:
    ''' Flour is 3 × 100 = 300 with 21 VAT, and Sugar is 2 × 50 = 100 with 7 VAT.
    ''' </summary>
    Private Shared ReadOnly Flour() As Decimal = {500, 3, 100, 300, 21}
    Private Shared ReadOnly Sugar() As Decimal = {501, 2, 50, 100, 7}

    ''' <summary>
    ''' Counts the rows marked as sent for documents, restricted to ComputerID 2; IsTransaction 0 is
    ''' Document in ExportSaleTypeForExportSuccessEnum.
    ''' </summary>
    Private Shared Function Marked(conn As MySqlConnection) As Integer
        Return CInt(Exec(conn, "SELECT COUNT(*) FROM ExportDataToTRCloud_SuccessTransactionDocument WHERE ComputerID = 2 AND IsTransaction = 0").Rows(0)(0))
    End Function

    <Fact>
    Public Sub PurchaseOrderIsSentOnceWithItsLinesAndTotals()
        Using conn = OpenDb()
            AddDocument(conn, 1, 1, Day1, Flour, Sugar)
            AddDocument(conn, 2, 1, Day1, Sugar)
            Dim exporter = NewExporter(conn)
            Dim resultText As String = ""
            Assert.True(exporter.ExportPOData_OneDocument(1, Shop, resultText))
            Dim po = Payloads("po").Single()
            ' The document number is year 26, month 03 and the number padded to four digits. The
            ' tax is 28 = 21 + 7, the total is 400 = 300 + 100, the grand total is 428 = 400 + 28
            ' and the quantity is 5 = 3 + 2.
            Assert.Equal({"2603/0001", "PO", "2026-03-05", "Vendor & Co", "28"}, {po("document_number"), po("company_format"), po("issue_date"), po("vendor")("name"), po("tax")})
            Assert.Equal({400D, 428D, 5D}, {CDec(po("total")), CDec(po("grand_total")), CDec(po("sum_quantity"))})
            Assert.Equal({"MAT500", "MAT501"}, CType(po("product"), ArrayList).Cast(Of Dictionary(Of String, Object)).Select(Function(p) CStr(p("id"))))
            ' After a successful send, the document log is expected to hold ExportStatus 1 for the
            ' document.
            Assert.Equal("1", Exec(conn, "SELECT ExportStatus FROM ExportDataToTRCloud_ExportDocumentLog WHERE DocumentID = 1").Rows(0)(0).ToString())

            ' Document 1 already went out alone, so this run sends only document 2. A second run
            ' finds nothing left, which makes two payloads and two marks in all.
            Assert.True(exporter.ExportPOData_NotSendDataToTRCloud(Shop, Day1, Day1, resultText))
            Assert.Equal("2603/0002", Payloads("po")(1)("document_number"))
            Assert.True(exporter.ExportPOData_NotSendDataToTRCloud(Shop, Day1, Day1, resultText))
            Assert.Equal(2, Payloads("po").Count)
            Assert.Equal(2, Marked(conn))
        End Using
    End Sub

    <Fact>
    Public Sub RemarkWithFormSignsArrivesUnchanged()
        Using conn = OpenDb()
            AddDocument(conn, 1, 1, Day1, Flour)
            ' Form decoding would change the plus, the %25 and the ampersand if they were sent
            ' raw, because ParseQueryString turns + into a space and %25 into %, and & splits
            ' fields.
            Exec(conn, "UPDATE Document SET Remark = 'milk+flour 10%25 off & more'")
            Assert.True(NewExporter(conn).ExportPOData_OneDocument(1, Shop, ""))
            Assert.Equal("milk+flour 10%25 off & more", Payloads("po").Single()("invoice_note"))
        End Using
    End Sub

    <Fact>
    Public Sub PurchaseOrderAsExpenseCarriesTheFormulaAndDates()
        Using conn = OpenDb()
            ' ExportDataPOType 1 sends the purchase order as an expense whose type is the
            ' AccountFormula_PO value. It carries invoice_no in place of document_number, and its
            ' due and tax dates equal the issue date.
            Setting(conn, "ExportDataPOType", 1)
            Setting(conn, "AccountFormula_PO", "EXP")
            AddDocument(conn, 1, 1, Day1, Flour, Sugar)
            ' A VAT-inclusive unit price with a percent discount, and a fixed discount amount.
            Exec(conn, "UPDATE DocDetail SET ProductTaxType = 2, ProductPricePerUnit = 107, ProductDiscount = 10 WHERE DocDetailID = 1")
            Exec(conn, "UPDATE DocDetail SET ProductDiscountAmount = 5 WHERE DocDetailID = 2")
            Dim resultText As String = ""
            Assert.True(NewExporter(conn).ExportPOData_AllDay(Day1, Day1, Shop, resultText))
            Dim po = Payloads("po").Single()
            Assert.Equal({"EXP", "2603/0001", "2026-03-05", "2026-03-05", "428"}, {po("type"), po("invoice_no"), po("due_date"), po("tax_date"), CStr(po("grand_total"))})
            ' The first item's price 107 with tax type 2 comes out as 100, that is 107 / 1.07. Its
            ' discount 32.1 is 10 percent of 3 × 107 = 321. The second item keeps its price 50
            ' with the fixed discount 5.
            Assert.Equal({"100", "32.1", "50", "5"}, {CStr(po("product")(0)("price")), po("product")(0)("discount"), CStr(po("product")(1)("price")), po("product")(1)("discount")})
            Assert.False(po.ContainsKey("document_number"))
            Assert.Equal(1, Marked(conn))
        End Using
    End Sub

    ''' <summary>
    ''' Document type ids 2, 3, 4 and 10 each pair with the path name under which the stub service
    ''' files their payloads.
    ''' </summary>
    <Theory>
    <InlineData(2, "dro")>
    <InlineData(3, "transfer")>
    <InlineData(4, "rotransfer")>
    <InlineData(10, "transferstock")>
    Public Sub UnsentDocumentGoesToItsOwnServiceOnce(docType As Integer, pathName As String)
        Using conn = OpenDb()
            ' Formulas for both transfer kinds are set in every case, but only cases 3 and 4 check
            ' accounting_formula.
            Setting(conn, "AccountFormula_Transfer", "F-TR")
            Setting(conn, "AccountFormula_ROTransfer", "F-RO")
            AddDocument(conn, 7, docType, Day1, Flour, Sugar)
            Dim exporter = NewExporter(conn)
            Dim resultText As String = ""
            Dim send As Func(Of Boolean) =
                Function()
                    Select Case docType
                        Case 2 : Return exporter.ExportDROData_NotSendDataToTRCloud(Shop, Day1, Day1, resultText)
                        Case 3 : Return exporter.ExportTransferData_NotSendDataToTRCloud(Shop, Day1, Day1, resultText)
                        Case 4 : Return exporter.ExportROTransferData_NotSendDataToTRCloud(Shop, Day1, Day1, resultText)
                        Case Else : Return exporter.ExportTransferStockData_NotSendDataToTRCloud(Shop, Day1, Day1, resultText)
                    End Select
                End Function
            Assert.True(send())
            ' The second call must send nothing, which leaves one payload file and one mark after
            ' both calls.
            Assert.True(send())
            Dim doc = Payloads(pathName).Single()
            Assert.Equal(1, Directory.GetFiles(PayloadFolder).Length)
            Assert.Equal(1, Marked(conn))
            Select Case docType
                Case 2
                    ' The DRO amount 321 matches Flour's line amount 300 plus its 21 VAT.
                    Assert.Equal({"2603/0007", "Vendor & Co", "321"}, {doc("document_number"), doc("name"), CStr(doc("product")(0)("amount"))})
                Case 3, 4
                    ' Both transfer kinds expect the vendor as client_name and the second item's
                    ' amount as 0.
                    Assert.Equal({"2603/0007", "Vendor & Co", If(docType = 3, "F-TR", "F-RO"), "0"},
                                 {doc("document_number"), doc("client_name"), doc("accounting_formula"), CStr(doc("product")(1)("amount"))})
                Case Else
                    ' Transfer stock expects its date and last_movement one day before the issue
                    ' date that the PO tests get for Day1, with calculation "manual" and MAT501 as
                    ' the second w3c entry.
                    Assert.Equal({"2026-03-04", "manual", "2026-03-04", "MAT501"}, {doc("date"), doc("calculation"), doc("w3c")(1)("last_movement"), doc("w3c")(1)("id")})
            End Select
        End Using
    End Sub
End Class
