Imports System.IO
Imports POSExportDataToTRCloud.CustomerDetail_Data
Imports POSExportDataToTRCloud.ProductDetail_Data
Imports POSExportDataToTRCloud.TRCloudPO_Data
Imports POSExportDataToTRCloud.TRCloudDRO_Data
Imports POSExportDataToTRCloud.TRCloudTransfer_Data
Imports POSExportDataToTRCloud.TRCloudTransferStock_Data
Imports POSExportDataToTRCloud.TRCloudResult_Data
Imports POSMySQL.DBConnection
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net

Module ExportDataToTRCloudModule

    ''' <summary>
    ''' Builds one purchase-order payload per header row in dtDocument and posts it to WS_URL_PO. It
    ''' returns False only when an exception escapes the loop. A send that fails or is rejected is
    ''' written to the document log and skipped, and the loop moves on to the next document. The
    ''' function still returns True and clears resultText, so the outcome of each document is
    ''' recorded only in the log and success tables.
    ''' </summary>
    Friend Function ExportPODataToTRCloudProcess(ByVal clsVariable As ClassGlobalVariable, ByVal dtDocument As DataTable, ByVal dtDocDetail As DataTable, ByRef resultText As String) As Boolean
        WriteDataLogFile(clsVariable, "ExportPODataToTRCloudProcess Start", "")

        Dim i, j As Integer
        Dim productPricePerUnit As Decimal
        Dim discountAmount As Decimal

        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim jsonData As String
        Dim poData As TRCloudPO_Data
        Dim productData As ProductDetail_Data
        Dim detailText As String
        Dim poDocNumber As String = ""
        Dim totalAmount, totalDiscountAmount, totalNetPrice, totalTaxAmount, totalGrandTotal As Decimal
        Dim taxOption As String = "ex"
        ' Holds the detail rows of the header currently being built; it is reassigned for each
        ' header by the Select further down.
        Dim aryDocDetailData As DataRow()

        Try
            For i = 0 To dtDocument.Rows.Count - 1
                ' The null header is replaced in the row itself, so this CStr and the later
                ' company_format assignment cannot fail on DBNull; the change stays in the
                ' caller's table.
                If IsDBNull(dtDocument.Rows(i).Item("DocumentTypeHeader")) Then dtDocument.Rows(i).Item("DocumentTypeHeader") = ""
                ' This number includes the header text and is used only in the log line below; the
                ' payload's document_number is rebuilt later with an empty header argument.
                poDocNumber = pRoMiSeUtil.GetDocumentHeader(CStr(dtDocument.Rows(i).Item("DocumentTypeHeader")), CInt(dtDocument.Rows(i).Item("DocumentYear")), CInt(dtDocument.Rows(i).Item("DocumentMonth")), CStr(dtDocument.Rows(i).Item("DocumentNumber")), clsVariable.POSDisplayYear)

                poData = New TRCloudPO_Data
                detailText = "Create Data For DocumentID = " & dtDocument.Rows(i).Item("DocumentID") & ", ShopID = " & dtDocument.Rows(i).Item("ShopID") & ", DocumentNumber = " & poDocNumber
                WriteDataLogFile(clsVariable, detailText, "")

                ' Each call builds a new object from the same vendor columns, so customer and
                ' vendor are separate objects with equal values, and the header row's vendor nulls
                ' are replaced as a side effect.
                poData.customer = SetVendorDetail(dtDocument, i)
                poData.vendor = SetVendorDetail(dtDocument, i)

                ' The totals are declared outside the loop, so they must be reset for each header;
                ' without this, the second document's totals would include the first's lines.
                totalAmount = 0
                totalDiscountAmount = 0
                totalNetPrice = 0
                totalTaxAmount = 0
                totalGrandTotal = 0
                ' The filter is built by plain concatenation, e.g. DocumentID 15 and ShopID 2 give
                ' "DocumentID = 15 AND ShopID = 2"; the values are unquoted, so both columns must
                ' hold numbers. No matching rows means a payload with no lines and zero totals.
                aryDocDetailData = dtDocDetail.Select("DocumentID = " & dtDocument.Rows(i).Item("DocumentID") & " AND ShopID = " & dtDocument.Rows(i).Item("ShopID"))
                detailText = "DocDetail = " & aryDocDetailData.Count
                WriteDataLogFile(clsVariable, detailText, "")

                For j = 0 To aryDocDetailData.Length - 1
                    productData = New ProductDetail_Data
                    ' Null code and name are replaced in the detail row so the CStr calls that
                    ' fill the line's id and product cannot throw.
                    If IsDBNull(aryDocDetailData(j).Item("MaterialCode")) Then aryDocDetailData(j).Item("MaterialCode") = ""
                    If IsDBNull(aryDocDetailData(j).Item("MaterialName")) Then aryDocDetailData(j).Item("MaterialName") = ""

                    ' Each money column is passed through Format with Format_Price and written
                    ' back into the caller's row, so every later read of these columns in this
                    ' loop sees the rounded value rather than the stored one.
                    aryDocDetailData(j).Item("ProductAmount") = Format(aryDocDetailData(j).Item("ProductAmount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductDiscount") = Format(aryDocDetailData(j).Item("ProductDiscount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductDiscountAmount") = Format(aryDocDetailData(j).Item("ProductDiscountAmount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductTax") = Format(aryDocDetailData(j).Item("ProductTax"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductNetPrice") = Format(aryDocDetailData(j).Item("ProductNetPrice"), clsVariable.ConfigData.Format_Price)

                    ' A percentage discount wins over a fixed one: amount 3, unit price 100 and
                    ' discount 10 give 3 × 100 × 10 / 100 = 30, then formatted.
                    ' ProductDiscountAmount is used only when the percentage is zero, and zero
                    ' when both are zero.
                    If aryDocDetailData(j).Item("ProductDiscount") <> 0 Then
                        discountAmount = CDec(Format(((aryDocDetailData(j).Item("ProductAmount") * aryDocDetailData(j).Item("ProductPricePerUnit")) * aryDocDetailData(j).Item("ProductDiscount")) / 100, clsVariable.ConfigData.Format_Price))
                    ElseIf aryDocDetailData(j).Item("ProductDiscountAmount") <> 0 Then
                        discountAmount = CDec(aryDocDetailData(j).Item("ProductDiscountAmount"))
                    Else
                        discountAmount = 0
                    End If

                    ' Only tax type 2 has its unit price converted by
                    ' CalculateProductPriceExcludeVAT with the header's VATPercent; every other
                    ' type sends the stored ProductPricePerUnit unchanged.
                    Select Case aryDocDetailData(j).Item("ProductTaxType")
                        Case 2
                            productPricePerUnit = CDec(aryDocDetailData(j).Item("ProductPricePerUnit"))
                            ' A zero VATPercent is overwritten with 7 in the header row before the
                            ' conversion, and because the row is edited, every later line of the
                            ' same document reads 7 as well.
                            If dtDocument.Rows(i).Item("VATPercent") = 0 Then dtDocument.Rows(i).Item("VATPercent") = 7

                            productPricePerUnit = pRoMiSeUtil.CalculateProductPriceExcludeVAT(productPricePerUnit, CDec(dtDocument.Rows(i).Item("VATPercent")))
                        Case Else
                            productPricePerUnit = CDec(aryDocDetailData(j).Item("ProductPricePerUnit"))
                    End Select

                    ' Line fields come from the formatted detail columns: price is the unit price
                    ' chosen above, quantity the formatted amount as text, before the net price
                    ' and vat the tax.
                    productData.id = CStr(aryDocDetailData(j).Item("MaterialCode"))
                    productData.product = CStr(aryDocDetailData(j).Item("MaterialName"))
                    productData.price = CDec(Format(productPricePerUnit, clsVariable.ConfigData.Format_Price))
                    productData.quantity = CStr(aryDocDetailData(j).Item("ProductAmount"))
                    productData.discount = Format(discountAmount, clsVariable.ConfigData.Format_Price)
                    productData.vat = CStr(aryDocDetailData(j).Item("ProductTax"))
                    productData.before = CDec(aryDocDetailData(j).Item("ProductNetPrice"))
                    ' The line amount is net plus tax, e.g. 200.00 net and 14.00 tax give 214.00;
                    ' the same sum is added to the grand total below.
                    productData.amount = CDec(aryDocDetailData(j).Item("ProductNetPrice") + aryDocDetailData(j).Item("ProductTax"))
                    productData.acc_code = ""

                    poData.product.Add(productData)

                    ' These running totals feed the header: total from net prices, tax from line
                    ' taxes, grand_total from net plus tax, sum_quantity from amounts.
                    totalAmount += CDec(aryDocDetailData(j).Item("ProductAmount"))
                    totalDiscountAmount += discountAmount
                    totalNetPrice += CDec(aryDocDetailData(j).Item("ProductNetPrice"))
                    totalTaxAmount += CDec(aryDocDetailData(j).Item("ProductTax"))
                    totalGrandTotal += CDec(aryDocDetailData(j).Item("ProductNetPrice") + aryDocDetailData(j).Item("ProductTax"))
                Next
                ' This summary goes only to the data log; none of the values formatted here are
                ' read back into the payload.
                detailText = "Amount = " & _
                                      Format(totalAmount, "0.##") & ", Discount = " & _
                                      Format(discountAmount, "0.00") & ", ProductNetPrice = " & _
                                      Format(totalNetPrice, "0.00") & ", Tax = " & _
                                      Format(totalTaxAmount, "0.00") & ", GrandTotal = " & _
                                      Format(totalGrandTotal, "0.00")
                WriteDataLogFile(clsVariable, detailText, "")

                ' An empty list rather than Nothing makes the serializer write an empty array for
                ' dropbox instead of null.
                poData.dropbox = New List(Of String)

                ' Remark and InvoiceRef nulls are replaced in the header row before the CStr calls
                ' that fill reference and invoice_note.
                If IsDBNull(dtDocument.Rows(i).Item("Remark")) Then dtDocument.Rows(i).Item("Remark") = ""
                If IsDBNull(dtDocument.Rows(i).Item("InvoiceRef")) Then dtDocument.Rows(i).Item("InvoiceRef") = ""

                ' The document date is sent as a yyyy-MM-dd string with no time part.
                poData.issue_date = GetDateStringForExportTRCloud(dtDocument.Rows(i).Item("DocumentDate"))
                poData.payment_term = ""

                ' The header text travels separately in company_format (and is copied to
                ' department), while document_number is built with an empty header argument.
                poData.company_format = CStr(dtDocument.Rows(i).Item("DocumentTypeHeader"))
                poDocNumber = pRoMiSeUtil.GetDocumentHeader("", CInt(dtDocument.Rows(i).Item("DocumentYear")), CInt(dtDocument.Rows(i).Item("DocumentMonth")), CStr(dtDocument.Rows(i).Item("DocumentNumber")), clsVariable.POSDisplayYear)
                poData.document_number = poDocNumber
                poData.reference = CStr(dtDocument.Rows(i).Item("InvoiceRef"))
                poData.invoice_note = CStr(dtDocument.Rows(i).Item("Remark"))
                ' The header discount is always sent as "0"; discounts are carried only in each
                ' line's discount field.
                poData.discount = "0"
                poData.tax = Format(totalTaxAmount, clsVariable.ConfigData.Format_Price)
                poData.total = CDec(Format(totalNetPrice, clsVariable.ConfigData.Format_Price))
                poData.grand_total = CDec(Format(totalGrandTotal, clsVariable.ConfigData.Format_Price))
                poData.tax_option = taxOption
                poData.url = ""
                ' The status text comes from configuration, not from the document row.
                poData.status = clsVariable.ConfigData.ExportTextStatus_PO
                poData.staff = ""
                poData.department = poData.company_format
                poData.project = ""
                poData.bill = ""
                poData.invoice = ""
                poData.delivery_due = ""
                poData.sum_quantity = CDec(Format(totalAmount, clsVariable.ConfigData.Format_Qty))
                poData.delivery_method = ""
                poData.company_id = clsVariable.ConfigData.WS_CompanyID
                poData.passkey = clsVariable.ConfigData.WS_PassKey

                ' The server clock is read once per document and used both for the payload
                ' timestamp and secure key and for the log row's time, so the two match.
                Dim currentDateTime As DateTime = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.POSDBUtil, clsVariable.POSConn)
                ' The key and timestamp are written straight into the payload's fields by
                ' reference; they must be set before serialization, which happens next.
                CreateSecureKeyAndTimeStamp(clsVariable, currentDateTime, poData.securekey, poData.timestamp)

                Dim formatCurrentDateTime As String = pRoMiSeUtil.FormatDateTimeForMySQL(currentDateTime)

                ' Serialization snapshots the payload, so any field set after this line would not
                ' be sent.
                jsonData = serializer.Serialize(poData)
                Dim exportResult As New TRCloudResult_Data
                ' isSendComplete is False only when the HTTP call throws; exportResult is replaced
                ' through ByRef with the parsed reply, and resultText may be set here, though it
                ' is cleared at the end of a normal run.
                Dim isSendComplete As Boolean = SendExportDataListToTRCloudWebService(clsVariable, jsonData, clsVariable.ConfigData.WS_URL_PO, exportResult, resultText)

                '-- after save -> insert log and update export success transaction
                detailText = "Insert DocumentLog"
                WriteDataLogFile(clsVariable, detailText, "")

                ' A log row is written for every attempt, success or not, carrying the reply's
                ' success flag and message.
                ExportTRCloudSQL.InsertExportDocumentLog(clsVariable.POSDBUtil, _
                                                         clsVariable.POSConn, _
                                                         CInt(dtDocument.Rows(i).Item("DocumentID")), _
                                                         CInt(dtDocument.Rows(i).Item("ShopID")), _
                                                         formatCurrentDateTime, _
                                                         exportResult.success, _
                                                         exportResult.message)

                ' A success record is written only when the reply reports success 1 and the call
                ' completed; a rejected document gets a log row but no success record.
                If exportResult.success = 1 And isSendComplete Then
                    ExportTRCloudSQL.InsertSuccessTransactionDocument(clsVariable.POSDBUtil, _
                                                                      clsVariable.POSConn, _
                                                                      CInt(dtDocument.Rows(i).Item("DocumentID")), _
                                                                      CInt(dtDocument.Rows(i).Item("ShopID")), _
                                                                      ExportSaleTypeForExportSuccessEnum.Document)
                End If
            Next

        Catch ex As Exception
            ' An exception stops the whole batch; documents already sent earlier in the loop keep
            ' their log and success rows.
            resultText = ex.ToString
            WriteDataLogFile(clsVariable, "ExportPODataToTRCloudProcess Failded : " & ex.ToString, " ")
            Return False
        End Try

        '-- End of Process  --------------------------
        WriteDataLogFile(clsVariable, "ExportPODataToTRCloudProcess Success", " ")
        ' Reached after every header row is processed; this overwrites any message a failed send
        ' left in resultText.
        resultText = ""
        Return True

    End Function

    ''' <summary>
    ''' Builds the expense form of a purchase order for each header row and posts it to the same
    ''' WS_URL_PO. Compared with the order form, it sends only a vendor, adds type, due_date,
    ''' tax_date and tax_report, and numbers the document through invoice_no. The dispatchers choose
    ''' between this and ExportPODataToTRCloudProcess by ExportDataPOType. Return value and error
    ''' handling are as in the order form: only an exception returns False.
    ''' </summary>
    Friend Function ExportPOExpenseDataToTRCloudProcess(ByVal clsVariable As ClassGlobalVariable, ByVal dtDocument As DataTable, ByVal dtDocDetail As DataTable, ByRef resultText As String) As Boolean
        WriteDataLogFile(clsVariable, "ExportPOExpenseDataToTRCloudProcess Start", "")

        Dim i, j As Integer
        Dim productPricePerUnit As Decimal
        Dim discountAmount As Decimal

        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim jsonData As String
        Dim poData As TRCloudPOExpense_Data
        Dim productData As ProductDetail_Data
        Dim detailText As String
        Dim poDocNumber As String = ""
        Dim totalAmount, totalDiscountAmount, totalNetPrice, totalTaxAmount, totalGrandTotal As Decimal
        Dim taxOption As String = "ex"
        ' Reassigned per header to that header's detail rows.
        Dim aryDocDetailData As DataRow()

        Try
            For i = 0 To dtDocument.Rows.Count - 1
                ' Null header text is replaced in the caller's row so the CStr calls for the log
                ' number and company_format cannot fail.
                If IsDBNull(dtDocument.Rows(i).Item("DocumentTypeHeader")) Then dtDocument.Rows(i).Item("DocumentTypeHeader") = ""
                poDocNumber = pRoMiSeUtil.GetDocumentHeader(CStr(dtDocument.Rows(i).Item("DocumentTypeHeader")), CInt(dtDocument.Rows(i).Item("DocumentYear")), CInt(dtDocument.Rows(i).Item("DocumentMonth")), CStr(dtDocument.Rows(i).Item("DocumentNumber")), clsVariable.POSDisplayYear)

                poData = New TRCloudPOExpense_Data
                detailText = "Create Data For DocumentID = " & dtDocument.Rows(i).Item("DocumentID") & ", ShopID = " & dtDocument.Rows(i).Item("ShopID") & ", DocumentNumber = " & poDocNumber
                WriteDataLogFile(clsVariable, detailText, "")

                ' Only the vendor is filled here; this payload type has no customer.
                poData.vendor = SetVendorDetail(dtDocument, i)

                ' Totals are reset per header since they are declared outside the loop.
                totalAmount = 0
                totalDiscountAmount = 0
                totalNetPrice = 0
                totalTaxAmount = 0
                totalGrandTotal = 0
                ' Same numeric, unquoted filter as the order export, e.g. "DocumentID = 15 AND
                ' ShopID = 2".
                aryDocDetailData = dtDocDetail.Select("DocumentID = " & dtDocument.Rows(i).Item("DocumentID") & " AND ShopID = " & dtDocument.Rows(i).Item("ShopID"))
                detailText = "DocDetail = " & aryDocDetailData.Count
                WriteDataLogFile(clsVariable, detailText, "")

                For j = 0 To aryDocDetailData.Length - 1
                    productData = New ProductDetail_Data
                    If IsDBNull(aryDocDetailData(j).Item("MaterialCode")) Then aryDocDetailData(j).Item("MaterialCode") = ""
                    If IsDBNull(aryDocDetailData(j).Item("MaterialName")) Then aryDocDetailData(j).Item("MaterialName") = ""

                    ' Money columns are rounded by Format_Price and written back into the caller's
                    ' detail rows before any of them is read.
                    aryDocDetailData(j).Item("ProductAmount") = Format(aryDocDetailData(j).Item("ProductAmount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductDiscount") = Format(aryDocDetailData(j).Item("ProductDiscount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductDiscountAmount") = Format(aryDocDetailData(j).Item("ProductDiscountAmount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductTax") = Format(aryDocDetailData(j).Item("ProductTax"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductNetPrice") = Format(aryDocDetailData(j).Item("ProductNetPrice"), clsVariable.ConfigData.Format_Price)

                    ' Percentage discount first, fixed amount second, else zero; e.g. 2 units at
                    ' 50 with 5 percent give 2 × 50 × 5 / 100 = 5.
                    If aryDocDetailData(j).Item("ProductDiscount") <> 0 Then
                        discountAmount = CDec(Format(((aryDocDetailData(j).Item("ProductAmount") * aryDocDetailData(j).Item("ProductPricePerUnit")) * aryDocDetailData(j).Item("ProductDiscount")) / 100, clsVariable.ConfigData.Format_Price))
                    ElseIf aryDocDetailData(j).Item("ProductDiscountAmount") <> 0 Then
                        discountAmount = CDec(aryDocDetailData(j).Item("ProductDiscountAmount"))
                    Else
                        discountAmount = 0
                    End If

                    ' Tax type 2 converts the unit price with CalculateProductPriceExcludeVAT;
                    ' other types use the stored price.
                    Select Case aryDocDetailData(j).Item("ProductTaxType")
                        Case 2
                            productPricePerUnit = CDec(aryDocDetailData(j).Item("ProductPricePerUnit"))
                            ' A zero VATPercent becomes 7 in the header row and stays so for the
                            ' rest of this document's lines.
                            If dtDocument.Rows(i).Item("VATPercent") = 0 Then dtDocument.Rows(i).Item("VATPercent") = 7

                            productPricePerUnit = pRoMiSeUtil.CalculateProductPriceExcludeVAT(productPricePerUnit, CDec(dtDocument.Rows(i).Item("VATPercent")))
                        Case Else
                            productPricePerUnit = CDec(aryDocDetailData(j).Item("ProductPricePerUnit"))
                    End Select

                    productData.id = CStr(aryDocDetailData(j).Item("MaterialCode"))
                    productData.product = CStr(aryDocDetailData(j).Item("MaterialName"))
                    productData.price = CDec(Format(productPricePerUnit, clsVariable.ConfigData.Format_Price))
                    productData.quantity = CStr(aryDocDetailData(j).Item("ProductAmount"))
                    productData.discount = Format(discountAmount, clsVariable.ConfigData.Format_Price)
                    productData.vat = CStr(aryDocDetailData(j).Item("ProductTax"))
                    productData.before = CDec(aryDocDetailData(j).Item("ProductNetPrice"))
                    ' Line amount is net plus tax, matching what is added to the grand total.
                    productData.amount = CDec(aryDocDetailData(j).Item("ProductNetPrice") + aryDocDetailData(j).Item("ProductTax"))
                    productData.acc_code = ""

                    poData.product.Add(productData)

                    ' Header totals: total = sum of net prices, tax = sum of line taxes,
                    ' grand_total = sum of net plus tax.
                    totalAmount += CDec(aryDocDetailData(j).Item("ProductAmount"))
                    totalDiscountAmount += discountAmount
                    totalNetPrice += CDec(aryDocDetailData(j).Item("ProductNetPrice"))
                    totalTaxAmount += CDec(aryDocDetailData(j).Item("ProductTax"))
                    totalGrandTotal += CDec(aryDocDetailData(j).Item("ProductNetPrice") + aryDocDetailData(j).Item("ProductTax"))
                Next
                ' Log only; these figures are not read back into the payload.
                detailText = "Amount = " & _
                                      Format(totalAmount, "0.##") & ", Discount = " & _
                                      Format(discountAmount, "0.00") & ", ProductNetPrice = " & _
                                      Format(totalNetPrice, "0.00") & ", Tax = " & _
                                      Format(totalTaxAmount, "0.00") & ", GrandTotal = " & _
                                      Format(totalGrandTotal, "0.00")
                WriteDataLogFile(clsVariable, detailText, "")

                ' An empty list makes the serializer emit an empty array for dropbox.
                poData.dropbox = New List(Of String)

                If IsDBNull(dtDocument.Rows(i).Item("Remark")) Then dtDocument.Rows(i).Item("Remark") = ""
                If IsDBNull(dtDocument.Rows(i).Item("InvoiceRef")) Then dtDocument.Rows(i).Item("InvoiceRef") = ""

                ' The type comes from the AccountFormula_PO setting and is the same for every
                ' document in the batch.
                poData.type = clsVariable.ConfigData.AccountFormula_PO
                poData.issue_date = GetDateStringForExportTRCloud(dtDocument.Rows(i).Item("DocumentDate"))
                ' A null DueDate falls back to the document date, so due_date always has a value.
                If IsDBNull(dtDocument.Rows(i).Item("DueDate")) Then
                    poData.due_date = GetDateStringForExportTRCloud(dtDocument.Rows(i).Item("DocumentDate"))
                Else
                    poData.due_date = GetDateStringForExportTRCloud(dtDocument.Rows(i).Item("DueDate"))
                End If

                ' tax_date reuses the issue date string, not a separate column.
                poData.tax_date = poData.issue_date

                poData.company_format = CStr(dtDocument.Rows(i).Item("DocumentTypeHeader"))
                ' Built with an empty header argument; the header text goes in company_format
                ' instead.
                poDocNumber = pRoMiSeUtil.GetDocumentHeader("", CInt(dtDocument.Rows(i).Item("DocumentYear")), CInt(dtDocument.Rows(i).Item("DocumentMonth")), CStr(dtDocument.Rows(i).Item("DocumentNumber")), clsVariable.POSDisplayYear)
                ' This payload numbers the document through invoice_no, where the order form uses
                ' document_number.
                poData.invoice_no = poDocNumber
                poData.reference = CStr(dtDocument.Rows(i).Item("InvoiceRef"))
                poData.invoice_note = CStr(dtDocument.Rows(i).Item("Remark"))
                ' Header discount is fixed at "0"; discounts sit on the lines.
                poData.discount = "0"
                poData.tax = Format(totalTaxAmount, clsVariable.ConfigData.Format_Price)
                poData.total = CDec(Format(totalNetPrice, clsVariable.ConfigData.Format_Price))
                poData.grand_total = CDec(Format(totalGrandTotal, clsVariable.ConfigData.Format_Price))
                poData.tax_option = taxOption
                poData.url = ""
                poData.status = clsVariable.ConfigData.ExportTextStatus_PO
                poData.staff = ""
                poData.department = poData.company_format
                poData.project = ""
                poData.warehouse = ""
                poData.payment = ""
                poData.wht = ""
                poData.po = ""
                ' tax_report is always sent as 1 for this payload type.
                poData.tax_report = 1
                poData.fx = ""
                poData.rate = ""
                poData.company_id = clsVariable.ConfigData.WS_CompanyID
                poData.passkey = clsVariable.ConfigData.WS_PassKey

                ' One server-clock reading feeds both the payload stamp and the log row's time.
                Dim currentDateTime As DateTime = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.POSDBUtil, clsVariable.POSConn)
                CreateSecureKeyAndTimeStamp(clsVariable, currentDateTime, poData.securekey, poData.timestamp)

                Dim formatCurrentDateTime As String = pRoMiSeUtil.FormatDateTimeForMySQL(currentDateTime)

                ' Serialized only after every field, including securekey and timestamp, has been
                ' set.
                jsonData = serializer.Serialize(poData)
                Dim exportResult As New TRCloudResult_Data
                ' The same WS_URL_PO endpoint receives both purchase-order shapes; only the
                ' payload class differs.
                Dim isSendComplete As Boolean = SendExportDataListToTRCloudWebService(clsVariable, jsonData, clsVariable.ConfigData.WS_URL_PO, exportResult, resultText)

                '-- after save -> insert log and update export success transaction
                detailText = "Insert DocumentLog"
                WriteDataLogFile(clsVariable, detailText, "")

                ' Logged for every attempt with the reply's flag and message.
                ExportTRCloudSQL.InsertExportDocumentLog(clsVariable.POSDBUtil, _
                                                         clsVariable.POSConn, _
                                                         CInt(dtDocument.Rows(i).Item("DocumentID")), _
                                                         CInt(dtDocument.Rows(i).Item("ShopID")), _
                                                         formatCurrentDateTime, _
                                                         exportResult.success, _
                                                         exportResult.message)

                ' The success record needs both a completed call and a success value of 1 in the
                ' reply.
                If exportResult.success = 1 And isSendComplete Then
                    ExportTRCloudSQL.InsertSuccessTransactionDocument(clsVariable.POSDBUtil, _
                                                                      clsVariable.POSConn, _
                                                                      CInt(dtDocument.Rows(i).Item("DocumentID")), _
                                                                      CInt(dtDocument.Rows(i).Item("ShopID")), _
                                                                      ExportSaleTypeForExportSuccessEnum.Document)
                End If
            Next

        Catch ex As Exception
            ' An exception ends the batch and is the only way this function returns False.
            resultText = ex.ToString
            WriteDataLogFile(clsVariable, "ExportPOExpenseDataToTRCloudProcess Failded : " & ex.ToString, " ")
            Return False
        End Try

        '-- End of Process  --------------------------
        WriteDataLogFile(clsVariable, "ExportPOExpenseDataToTRCloudProcess Success", " ")
        ' Cleared on normal completion, hiding any message left by an individual failed send.
        resultText = ""
        Return True

    End Function

    ''' <summary>
    ''' Builds a contact object from one header row's vendor columns. It replaces nulls in
    ''' VendorCode, VendorName, VendorEmail and VendorTelephone in the caller's row, so later reads
    ''' of those columns by the caller also see empty strings.
    ''' </summary>
    Private Function SetVendorDetail(ByVal dtDocument As DataTable, ByVal indexInDocument As Integer) As CustomerDetail_Data
        Dim vendorData As New CustomerDetail_Data
        If IsDBNull(dtDocument.Rows(indexInDocument).Item("VendorCode")) Then dtDocument.Rows(indexInDocument).Item("VendorCode") = ""
        If IsDBNull(dtDocument.Rows(indexInDocument).Item("VendorName")) Then dtDocument.Rows(indexInDocument).Item("VendorName") = ""
        If IsDBNull(dtDocument.Rows(indexInDocument).Item("VendorEmail")) Then dtDocument.Rows(indexInDocument).Item("VendorEmail") = ""
        If IsDBNull(dtDocument.Rows(indexInDocument).Item("VendorTelephone")) Then dtDocument.Rows(indexInDocument).Item("VendorTelephone") = ""

        ' The vendor code goes into title and the vendor name into name; organization, branch,
        ' address, tax_id and identifier are sent empty.
        vendorData.title = CStr(dtDocument.Rows(indexInDocument).Item("VendorCode"))
        vendorData.name = CStr(dtDocument.Rows(indexInDocument).Item("VendorName"))
        vendorData.organization = ""
        vendorData.branch = ""
        vendorData.email = CStr(dtDocument.Rows(indexInDocument).Item("VendorEmail"))
        vendorData.telephone = CStr(dtDocument.Rows(indexInDocument).Item("VendorTelephone"))
        vendorData.address = ""
        vendorData.tax_id = ""
        vendorData.identifier = ""
        vendorData.add_contact = False
        vendorData.update_contact = False
        ' VendorID is read through CStr here, so a null VendorID throws even though contact_id is
        ' replaced two lines down.
        vendorData.contact_id = CStr(dtDocument.Rows(indexInDocument).Item("VendorID"))
        ' After the later assignments, the returned object always has add_contact True,
        ' update_contact False and an empty contact_id.
        vendorData.add_contact = True
        vendorData.contact_id = ""

        Return vendorData
    End Function

    ''' <summary>
    ''' Builds one requisition payload per header row and posts it to WS_URL_DRO. Lines carry only
    ''' id, product, quantity and amount, and the header takes its accounting formula, GL entry,
    ''' status and approve status from configuration, with name and telephone from the vendor
    ''' columns. Only an exception returns False; individual send results go to the log and success
    ''' tables.
    ''' </summary>
    Friend Function ExportDRODataToTRCloudProcess(ByVal clsVariable As ClassGlobalVariable, ByVal dtDocument As DataTable, ByVal dtDocDetail As DataTable, ByRef resultText As String) As Boolean
        WriteDataLogFile(clsVariable, "ExportDRODataToTRCloudProcess Start", "")

        Dim i, j As Integer
        Dim productPricePerUnit As Decimal
        Dim discountAmount As Decimal

        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim jsonData As String
        Dim droData As TRCloudDRO_Data
        Dim productData As ProductDetail_Data
        Dim detailText As String
        ' Holds the header-prefixed number for the log line and later the plain number for the
        ' payload.
        Dim droDocNumber As String = ""
        Dim totalAmount, totalDiscountAmount, totalNetPrice, totalTaxAmount, totalGrandTotal As Decimal
        Dim taxOption As String = "ex"
        Dim aryDocDetailData As DataRow()

        Try
            For i = 0 To dtDocument.Rows.Count - 1
                If IsDBNull(dtDocument.Rows(i).Item("DocumentTypeHeader")) Then dtDocument.Rows(i).Item("DocumentTypeHeader") = ""
                droDocNumber = pRoMiSeUtil.GetDocumentHeader(CStr(dtDocument.Rows(i).Item("DocumentTypeHeader")), CInt(dtDocument.Rows(i).Item("DocumentYear")), CInt(dtDocument.Rows(i).Item("DocumentMonth")), CStr(dtDocument.Rows(i).Item("DocumentNumber")), clsVariable.POSDisplayYear)

                droData = New TRCloudDRO_Data
                detailText = "Create Data For DocumentID = " & dtDocument.Rows(i).Item("DocumentID") & ", ShopID = " & dtDocument.Rows(i).Item("ShopID") & ", DocumentNumber = " & droDocNumber
                WriteDataLogFile(clsVariable, detailText, "")

                ' Vendor nulls are replaced here in the caller's row because name and telephone
                ' are read with CStr further down; this export does not build a contact object.
                If IsDBNull(dtDocument.Rows(i).Item("VendorCode")) Then dtDocument.Rows(i).Item("VendorCode") = ""
                If IsDBNull(dtDocument.Rows(i).Item("VendorName")) Then dtDocument.Rows(i).Item("VendorName") = ""
                If IsDBNull(dtDocument.Rows(i).Item("VendorEmail")) Then dtDocument.Rows(i).Item("VendorEmail") = ""
                If IsDBNull(dtDocument.Rows(i).Item("VendorTelephone")) Then dtDocument.Rows(i).Item("VendorTelephone") = ""

                ' Per-header reset of the running totals.
                totalAmount = 0
                totalDiscountAmount = 0
                totalNetPrice = 0
                totalTaxAmount = 0
                totalGrandTotal = 0
                ' Numeric filter on DocumentID and ShopID; an empty result gives a payload with no
                ' lines.
                aryDocDetailData = dtDocDetail.Select("DocumentID = " & dtDocument.Rows(i).Item("DocumentID") & " AND ShopID = " & dtDocument.Rows(i).Item("ShopID"))
                detailText = "DocDetail = " & aryDocDetailData.Count
                WriteDataLogFile(clsVariable, detailText, "")

                For j = 0 To aryDocDetailData.Length - 1
                    productData = New ProductDetail_Data
                    If IsDBNull(aryDocDetailData(j).Item("MaterialCode")) Then aryDocDetailData(j).Item("MaterialCode") = ""
                    If IsDBNull(aryDocDetailData(j).Item("MaterialName")) Then aryDocDetailData(j).Item("MaterialName") = ""

                    ' Money columns rounded by Format_Price and written back into the caller's
                    ' rows.
                    aryDocDetailData(j).Item("ProductAmount") = Format(aryDocDetailData(j).Item("ProductAmount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductDiscount") = Format(aryDocDetailData(j).Item("ProductDiscount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductDiscountAmount") = Format(aryDocDetailData(j).Item("ProductDiscountAmount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductTax") = Format(aryDocDetailData(j).Item("ProductTax"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductNetPrice") = Format(aryDocDetailData(j).Item("ProductNetPrice"), clsVariable.ConfigData.Format_Price)

                    ' Discount is computed in the same order as the other exports: percentage,
                    ' then fixed amount, then zero.
                    If aryDocDetailData(j).Item("ProductDiscount") <> 0 Then
                        discountAmount = CDec(Format(((aryDocDetailData(j).Item("ProductAmount") * aryDocDetailData(j).Item("ProductPricePerUnit")) * aryDocDetailData(j).Item("ProductDiscount")) / 100, clsVariable.ConfigData.Format_Price))
                    ElseIf aryDocDetailData(j).Item("ProductDiscountAmount") <> 0 Then
                        discountAmount = CDec(aryDocDetailData(j).Item("ProductDiscountAmount"))
                    Else
                        discountAmount = 0
                    End If

                    Select Case aryDocDetailData(j).Item("ProductTaxType")
                        Case 2
                            productPricePerUnit = CDec(aryDocDetailData(j).Item("ProductPricePerUnit"))
                            ' A zero VATPercent is set to 7 in the header row and kept for the
                            ' remaining lines.
                            If dtDocument.Rows(i).Item("VATPercent") = 0 Then dtDocument.Rows(i).Item("VATPercent") = 7

                            productPricePerUnit = pRoMiSeUtil.CalculateProductPriceExcludeVAT(productPricePerUnit, CDec(dtDocument.Rows(i).Item("VATPercent")))
                        Case Else
                            productPricePerUnit = CDec(aryDocDetailData(j).Item("ProductPricePerUnit"))
                    End Select

                    productData.id = CStr(aryDocDetailData(j).Item("MaterialCode"))
                    productData.product = CStr(aryDocDetailData(j).Item("MaterialName"))
                    ' Quantity is the formatted amount as text; no price, discount or vat is set
                    ' on requisition lines.
                    productData.quantity = CStr(aryDocDetailData(j).Item("ProductAmount"))
                    ' Amount is net plus tax, e.g. 80.00 and 5.60 give 85.60.
                    productData.amount = CDec(aryDocDetailData(j).Item("ProductNetPrice") + aryDocDetailData(j).Item("ProductTax"))
                    productData.acc_code = ""
                    ' Remark and serial are sent as empty strings on every line.
                    productData.remark = ""
                    productData.serial = ""

                    droData.product.Add(productData)

                    ' The totals feed only the summary log line below; the requisition header
                    ' carries no total fields.
                    totalAmount += CDec(aryDocDetailData(j).Item("ProductAmount"))
                    totalDiscountAmount += discountAmount
                    totalNetPrice += CDec(aryDocDetailData(j).Item("ProductNetPrice"))
                    totalTaxAmount += CDec(aryDocDetailData(j).Item("ProductTax"))
                    totalGrandTotal += CDec(aryDocDetailData(j).Item("ProductNetPrice") + aryDocDetailData(j).Item("ProductTax"))
                Next
                detailText = "Amount = " & _
                                      Format(totalAmount, "0.##") & ", Discount = " & _
                                      Format(discountAmount, "0.00") & ", ProductNetPrice = " & _
                                      Format(totalNetPrice, "0.00") & ", Tax = " & _
                                      Format(totalTaxAmount, "0.00") & ", GrandTotal = " & _
                                      Format(totalGrandTotal, "0.00")
                WriteDataLogFile(clsVariable, detailText, "")

                ' An empty list makes the serializer emit an empty array for dropbox.
                droData.dropbox = New List(Of String)

                If IsDBNull(dtDocument.Rows(i).Item("Remark")) Then dtDocument.Rows(i).Item("Remark") = ""
                If IsDBNull(dtDocument.Rows(i).Item("InvoiceRef")) Then dtDocument.Rows(i).Item("InvoiceRef") = ""

                ' Accounting formula and GL entry are fixed per export type through configuration.
                droData.accounting_formula = clsVariable.ConfigData.AccountFormula_DRO
                droData.gl_entry = clsVariable.ConfigData.GL_Entry_DRO
                ' The document date goes into the field named date as yyyy-MM-dd.
                droData.date = GetDateStringForExportTRCloud(dtDocument.Rows(i).Item("DocumentDate"))

                droData.company_format = CStr(dtDocument.Rows(i).Item("DocumentTypeHeader"))
                ' Plain number with an empty header argument; the header text goes to
                ' company_format and department.
                droDocNumber = pRoMiSeUtil.GetDocumentHeader("", CInt(dtDocument.Rows(i).Item("DocumentYear")), CInt(dtDocument.Rows(i).Item("DocumentMonth")), CStr(dtDocument.Rows(i).Item("DocumentNumber")), clsVariable.POSDisplayYear)
                droData.document_number = droDocNumber
                droData.status = clsVariable.ConfigData.ExportTextStatus_DRO
                droData.request_by = ""
                droData.purpose = ""
                ' Name and telephone come from the vendor columns cleared of nulls earlier in this
                ' loop.
                droData.name = CStr(dtDocument.Rows(i).Item("VendorName"))
                droData.telephone = CStr(dtDocument.Rows(i).Item("VendorTelephone"))
                ' The document remark becomes the description; InvoiceRef is cleared of nulls but
                ' not sent.
                droData.description = CStr(dtDocument.Rows(i).Item("Remark"))
                droData.department = droData.company_format
                droData.project = ""
                droData.warehouse = ""
                droData.url = ""
                ' Approve status is a configuration value, the same for every requisition in the
                ' batch.
                droData.approve_status = clsVariable.ConfigData.ApproveStatus_DRO

                droData.company_id = clsVariable.ConfigData.WS_CompanyID
                droData.passkey = clsVariable.ConfigData.WS_PassKey

                ' One server time per document for both the payload stamp and the log row.
                Dim currentDateTime As DateTime = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.POSDBUtil, clsVariable.POSConn)
                CreateSecureKeyAndTimeStamp(clsVariable, currentDateTime, droData.securekey, droData.timestamp)

                Dim formatCurrentDateTime As String = pRoMiSeUtil.FormatDateTimeForMySQL(currentDateTime)

                ' Serialized after securekey and timestamp are in place.
                jsonData = serializer.Serialize(droData)
                Dim exportResult As New TRCloudResult_Data
                ' isSendComplete is False only when the HTTP call throws.
                Dim isSendComplete As Boolean = SendExportDataListToTRCloudWebService(clsVariable, jsonData, clsVariable.ConfigData.WS_URL_DRO, exportResult, resultText)


                '-- after save -> insert log and update export success transaction
                detailText = "Insert DocumentLog"
                WriteDataLogFile(clsVariable, detailText, "")

                ' A log row is written whatever the reply says.
                ExportTRCloudSQL.InsertExportDocumentLog(clsVariable.POSDBUtil, _
                                                         clsVariable.POSConn, _
                                                         CInt(dtDocument.Rows(i).Item("DocumentID")), _
                                                         CInt(dtDocument.Rows(i).Item("ShopID")), _
                                                         formatCurrentDateTime, _
                                                         exportResult.success, _
                                                         exportResult.message)

                ' A success record needs a completed call and a success value of 1.
                If exportResult.success = 1 And isSendComplete Then
                    ExportTRCloudSQL.InsertSuccessTransactionDocument(clsVariable.POSDBUtil, _
                                                                      clsVariable.POSConn, _
                                                                      CInt(dtDocument.Rows(i).Item("DocumentID")), _
                                                                      CInt(dtDocument.Rows(i).Item("ShopID")), _
                                                                      ExportSaleTypeForExportSuccessEnum.Document)
                End If
            Next

        Catch ex As Exception
            ' Exceptions end the batch and are the only False return.
            resultText = ex.ToString
            WriteDataLogFile(clsVariable, "ExportDRODataToTRCloudProcess Failded : " & ex.ToString, " ")
            Return False
        End Try

        '-- End of Process  --------------------------
        WriteDataLogFile(clsVariable, "ExportDRODataToTRCloudProcess Success", " ")
        ' Cleared on normal completion regardless of individual send outcomes.
        resultText = ""
        Return True

    End Function

    ''' <summary>
    ''' Builds a transfer payload per header row for two document kinds. When exportDocType equals
    ''' Transfer it uses the Transfer settings and URL; any other value uses the ROTransfer settings
    ''' and URL, so the caller must pass one of the two. Lines carry quantities with amount 0. Only
    ''' an exception returns False.
    ''' </summary>
    Friend Function ExportTransferOrROTransferDocumentDataToTRCloudProcess(ByVal clsVariable As ClassGlobalVariable, ByVal dtDocument As DataTable, ByVal dtDocDetail As DataTable, ByVal exportDocType As Integer, ByRef resultText As String) As Boolean
        ' The log names the kind being exported; the same Transfer test picks the settings,
        ' status, approve status and URL further down.
        If exportDocType = ExportDataDocumentTypeEnum.Transfer Then
            WriteDataLogFile(clsVariable, "ExportTransferDataToTRCloudProcess Start", "")
        Else
            WriteDataLogFile(clsVariable, "ExportROTransferDataToTRCloudProcess Start", "")
        End If

        Dim i, j As Integer
        Dim productPricePerUnit As Decimal
        Dim discountAmount As Decimal

        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim jsonData As String
        Dim transferData As TRCloudTransfer_Data
        Dim productData As ProductDetail_Data
        Dim detailText As String
        Dim docNumber As String = ""
        Dim totalAmount, totalDiscountAmount, totalNetPrice, totalTaxAmount, totalGrandTotal As Decimal
        Dim taxOption As String = "ex"
        Dim aryDocDetailData As DataRow()

        Try
            For i = 0 To dtDocument.Rows.Count - 1
                If IsDBNull(dtDocument.Rows(i).Item("DocumentTypeHeader")) Then dtDocument.Rows(i).Item("DocumentTypeHeader") = ""
                ' Header-prefixed number for the log line only.
                docNumber = pRoMiSeUtil.GetDocumentHeader(CStr(dtDocument.Rows(i).Item("DocumentTypeHeader")), CInt(dtDocument.Rows(i).Item("DocumentYear")), CInt(dtDocument.Rows(i).Item("DocumentMonth")), CStr(dtDocument.Rows(i).Item("DocumentNumber")), clsVariable.POSDisplayYear)

                transferData = New TRCloudTransfer_Data
                detailText = "Create Data For DocumentID = " & dtDocument.Rows(i).Item("DocumentID") & ", ShopID = " & dtDocument.Rows(i).Item("ShopID") & ", DocumentNumber = " & docNumber
                WriteDataLogFile(clsVariable, detailText, "")

                ' Vendor nulls are replaced in the caller's row because the vendor name and
                ' telephone are read with CStr into the client fields further down.
                If IsDBNull(dtDocument.Rows(i).Item("VendorCode")) Then dtDocument.Rows(i).Item("VendorCode") = ""
                If IsDBNull(dtDocument.Rows(i).Item("VendorName")) Then dtDocument.Rows(i).Item("VendorName") = ""
                If IsDBNull(dtDocument.Rows(i).Item("VendorEmail")) Then dtDocument.Rows(i).Item("VendorEmail") = ""
                If IsDBNull(dtDocument.Rows(i).Item("VendorTelephone")) Then dtDocument.Rows(i).Item("VendorTelephone") = ""

                ' Per-header reset of totals declared outside the loop.
                totalAmount = 0
                totalDiscountAmount = 0
                totalNetPrice = 0
                totalTaxAmount = 0
                totalGrandTotal = 0
                ' Numeric filter, e.g. "DocumentID = 15 AND ShopID = 2".
                aryDocDetailData = dtDocDetail.Select("DocumentID = " & dtDocument.Rows(i).Item("DocumentID") & " AND ShopID = " & dtDocument.Rows(i).Item("ShopID"))
                detailText = "DocDetail = " & aryDocDetailData.Count
                WriteDataLogFile(clsVariable, detailText, "")

                For j = 0 To aryDocDetailData.Length - 1
                    productData = New ProductDetail_Data
                    If IsDBNull(aryDocDetailData(j).Item("MaterialCode")) Then aryDocDetailData(j).Item("MaterialCode") = ""
                    If IsDBNull(aryDocDetailData(j).Item("MaterialName")) Then aryDocDetailData(j).Item("MaterialName") = ""

                    ' Money columns rounded by Format_Price and written back into the caller's
                    ' rows.
                    aryDocDetailData(j).Item("ProductAmount") = Format(aryDocDetailData(j).Item("ProductAmount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductDiscount") = Format(aryDocDetailData(j).Item("ProductDiscount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductDiscountAmount") = Format(aryDocDetailData(j).Item("ProductDiscountAmount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductTax") = Format(aryDocDetailData(j).Item("ProductTax"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductNetPrice") = Format(aryDocDetailData(j).Item("ProductNetPrice"), clsVariable.ConfigData.Format_Price)

                    ' Same discount order as the other exports: percentage, then fixed amount,
                    ' then zero.
                    If aryDocDetailData(j).Item("ProductDiscount") <> 0 Then
                        discountAmount = CDec(Format(((aryDocDetailData(j).Item("ProductAmount") * aryDocDetailData(j).Item("ProductPricePerUnit")) * aryDocDetailData(j).Item("ProductDiscount")) / 100, clsVariable.ConfigData.Format_Price))
                    ElseIf aryDocDetailData(j).Item("ProductDiscountAmount") <> 0 Then
                        discountAmount = CDec(aryDocDetailData(j).Item("ProductDiscountAmount"))
                    Else
                        discountAmount = 0
                    End If

                    Select Case aryDocDetailData(j).Item("ProductTaxType")
                        Case 2
                            productPricePerUnit = CDec(aryDocDetailData(j).Item("ProductPricePerUnit"))
                            ' A zero VATPercent is replaced by 7 in the header row.
                            If dtDocument.Rows(i).Item("VATPercent") = 0 Then dtDocument.Rows(i).Item("VATPercent") = 7

                            productPricePerUnit = pRoMiSeUtil.CalculateProductPriceExcludeVAT(productPricePerUnit, CDec(dtDocument.Rows(i).Item("VATPercent")))
                        Case Else
                            productPricePerUnit = CDec(aryDocDetailData(j).Item("ProductPricePerUnit"))
                    End Select

                    productData.id = CStr(aryDocDetailData(j).Item("MaterialCode"))
                    productData.product = CStr(aryDocDetailData(j).Item("MaterialName"))
                    ' Transfer lines send only id, product and quantity of the goods.
                    productData.quantity = CStr(aryDocDetailData(j).Item("ProductAmount"))
                    ' Amount is always 0 on transfer lines, unlike the requisition export which
                    ' sends net plus tax.
                    productData.amount = 0
                    productData.acc_code = ""
                    productData.remark = ""
                    productData.serial = ""

                    transferData.product.Add(productData)

                    ' The totals feed only the summary log line; the transfer header has no total
                    ' fields.
                    totalAmount += CDec(aryDocDetailData(j).Item("ProductAmount"))
                    totalDiscountAmount += discountAmount
                    totalNetPrice += CDec(aryDocDetailData(j).Item("ProductNetPrice"))
                    totalTaxAmount += CDec(aryDocDetailData(j).Item("ProductTax"))
                    totalGrandTotal += CDec(aryDocDetailData(j).Item("ProductNetPrice") + aryDocDetailData(j).Item("ProductTax"))
                Next
                detailText = "Amount = " & _
                                      Format(totalAmount, "0.##") & ", Discount = " & _
                                      Format(discountAmount, "0.00") & ", ProductNetPrice = " & _
                                      Format(totalNetPrice, "0.00") & ", Tax = " & _
                                      Format(totalTaxAmount, "0.00") & ", GrandTotal = " & _
                                      Format(totalGrandTotal, "0.00")
                WriteDataLogFile(clsVariable, detailText, "")

                ' An empty list makes the serializer emit an empty array for dropbox.
                transferData.dropbox = New List(Of String)

                If IsDBNull(dtDocument.Rows(i).Item("Remark")) Then dtDocument.Rows(i).Item("Remark") = ""
                If IsDBNull(dtDocument.Rows(i).Item("InvoiceRef")) Then dtDocument.Rows(i).Item("InvoiceRef") = ""

                ' Transfer uses the Transfer accounting formula and GL entry; every other
                ' exportDocType value uses the ROTransfer pair.
                If exportDocType = ExportDataDocumentTypeEnum.Transfer Then
                    transferData.accounting_formula = clsVariable.ConfigData.AccountFormula_Transfer
                    transferData.gl_entry = clsVariable.ConfigData.GL_Entry_Transfer
                Else
                    transferData.accounting_formula = clsVariable.ConfigData.AccountFormula_ROTransfer
                    transferData.gl_entry = clsVariable.ConfigData.GL_Entry_ROTransfer
                End If
                ' Document date as yyyy-MM-dd in the field named date.
                transferData.date = GetDateStringForExportTRCloud(dtDocument.Rows(i).Item("DocumentDate"))

                transferData.company_format = CStr(dtDocument.Rows(i).Item("DocumentTypeHeader"))
                ' Plain number built with an empty header argument; company_format holds the
                ' header text.
                docNumber = pRoMiSeUtil.GetDocumentHeader("", CInt(dtDocument.Rows(i).Item("DocumentYear")), CInt(dtDocument.Rows(i).Item("DocumentMonth")), CStr(dtDocument.Rows(i).Item("DocumentNumber")), clsVariable.POSDisplayYear)
                transferData.document_number = docNumber
                ' Status text follows the same Transfer-or-other split.
                If exportDocType = ExportDataDocumentTypeEnum.Transfer Then
                    transferData.status = clsVariable.ConfigData.ExportTextStatus_Transfer
                Else
                    transferData.status = clsVariable.ConfigData.ExportTextStatus_ROTransfer
                End If
                transferData.request_by = ""
                transferData.purpose = ""
                ' The vendor columns fill client_name and client_telephone in this payload.
                transferData.client_name = CStr(dtDocument.Rows(i).Item("VendorName"))
                transferData.client_telephone = CStr(dtDocument.Rows(i).Item("VendorTelephone"))
                transferData.description = CStr(dtDocument.Rows(i).Item("Remark"))
                transferData.department = transferData.company_format
                transferData.project = ""
                transferData.warehouse = ""
                transferData.url = ""
                ' Approve status also follows the Transfer-or-other split.
                If exportDocType = ExportDataDocumentTypeEnum.Transfer Then
                    transferData.approve_status = clsVariable.ConfigData.ApproveStatus_Transfer
                Else
                    transferData.approve_status = clsVariable.ConfigData.ApproveStatus_ROTransfer
                End If

                transferData.company_id = clsVariable.ConfigData.WS_CompanyID
                transferData.passkey = clsVariable.ConfigData.WS_PassKey

                ' One server-clock reading feeds the stamp and the log row's time.
                Dim currentDateTime As DateTime = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.POSDBUtil, clsVariable.POSConn)
                CreateSecureKeyAndTimeStamp(clsVariable, currentDateTime, transferData.securekey, transferData.timestamp)

                Dim formatCurrentDateTime As String = pRoMiSeUtil.FormatDateTimeForMySQL(currentDateTime)

                ' Serialized after all fields, including the key and timestamp, are set.
                jsonData = serializer.Serialize(transferData)
                Dim exportResult As New TRCloudResult_Data
                Dim isSendComplete As Boolean
                ' The endpoint follows the same split: WS_URL_Transfer for Transfer,
                ' WS_URL_ROTransfer for anything else.
                If exportDocType = ExportDataDocumentTypeEnum.Transfer Then
                    isSendComplete = SendExportDataListToTRCloudWebService(clsVariable, jsonData, clsVariable.ConfigData.WS_URL_Transfer, exportResult, resultText)
                Else
                    isSendComplete = SendExportDataListToTRCloudWebService(clsVariable, jsonData, clsVariable.ConfigData.WS_URL_ROTransfer, exportResult, resultText)
                End If

                '-- after save -> insert log and update export success transaction
                detailText = "Insert DocumentLog"
                WriteDataLogFile(clsVariable, detailText, "")

                ' A log row is written for every attempt.
                ExportTRCloudSQL.InsertExportDocumentLog(clsVariable.POSDBUtil, _
                                                         clsVariable.POSConn, _
                                                         CInt(dtDocument.Rows(i).Item("DocumentID")), _
                                                         CInt(dtDocument.Rows(i).Item("ShopID")), _
                                                         formatCurrentDateTime, _
                                                         exportResult.success, _
                                                         exportResult.message)

                ' A success record only with a completed call and a reply success of 1.
                If exportResult.success = 1 And isSendComplete Then
                    ExportTRCloudSQL.InsertSuccessTransactionDocument(clsVariable.POSDBUtil, _
                                                                      clsVariable.POSConn, _
                                                                      CInt(dtDocument.Rows(i).Item("DocumentID")), _
                                                                      CInt(dtDocument.Rows(i).Item("ShopID")), _
                                                                      ExportSaleTypeForExportSuccessEnum.Document)
                End If
            Next

        Catch ex As Exception
            ' An exception ends the batch; the log line names the kind being exported.
            resultText = ex.ToString
            If exportDocType = ExportDataDocumentTypeEnum.Transfer Then
                WriteDataLogFile(clsVariable, "ExportTransferDataToTRCloudProcess Failded : " & ex.ToString, " ")
            Else
                WriteDataLogFile(clsVariable, "ExportROTransferDataToTRCloudProcess Failded : " & ex.ToString, " ")
            End If
            Return False
        End Try

        '-- End of Process  --------------------------
        If exportDocType = ExportDataDocumentTypeEnum.Transfer Then
            WriteDataLogFile(clsVariable, "ExportTransferDataToTRCloudProcess Success", " ")
        Else
            WriteDataLogFile(clsVariable, "ExportROTransferDataToTRCloudProcess Success", " ")
        End If

        ' Cleared on normal completion even if individual sends failed.
        resultText = ""
        Return True

    End Function

    ''' <summary>
    ''' Builds a stock-transfer payload per header row and posts it to WS_URL_TransferStock. Its
    ''' lines go into the w3c list and each carries last_movement. The payload date and each line's
    ''' last_movement are one day before the document date. The header sends only the date,
    ''' calculation "manual" and the credentials. Only an exception returns False.
    ''' </summary>
    Friend Function ExportTransferStockDocumentDataToTRCloudProcess(ByVal clsVariable As ClassGlobalVariable, ByVal dtDocument As DataTable, ByVal dtDocDetail As DataTable, ByRef resultText As String) As Boolean
        WriteDataLogFile(clsVariable, "ExportTransferStockDataToTRCloudProcess Start", "")

        Dim i, j As Integer
        Dim productPricePerUnit As Decimal
        Dim documentDate As DateTime
        Dim discountAmount As Decimal

        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim jsonData As String
        Dim transferData As TRCloudTransferStock_Data
        Dim productData As ProductDetail_Data
        Dim detailText As String
        Dim docNumber As String = ""
        Dim totalAmount, totalDiscountAmount, totalNetPrice, totalTaxAmount, totalGrandTotal As Decimal
        Dim taxOption As String = "ex"
        Dim aryDocDetailData As DataRow()

        Try
            For i = 0 To dtDocument.Rows.Count - 1
                If IsDBNull(dtDocument.Rows(i).Item("DocumentTypeHeader")) Then dtDocument.Rows(i).Item("DocumentTypeHeader") = ""
                ' Header-prefixed number used only in the log line.
                docNumber = pRoMiSeUtil.GetDocumentHeader(CStr(dtDocument.Rows(i).Item("DocumentTypeHeader")), CInt(dtDocument.Rows(i).Item("DocumentYear")), CInt(dtDocument.Rows(i).Item("DocumentMonth")), CStr(dtDocument.Rows(i).Item("DocumentNumber")), clsVariable.POSDisplayYear)

                transferData = New TRCloudTransferStock_Data
                detailText = "Create Data For DocumentID = " & dtDocument.Rows(i).Item("DocumentID") & ", ShopID = " & dtDocument.Rows(i).Item("ShopID") & ", DocumentNumber = " & docNumber
                WriteDataLogFile(clsVariable, detailText, "")

                ' CDate throws on a null DocumentDate; the exception is caught below and ends the
                ' batch.
                documentDate = CDate(dtDocument.Rows(i).Item("DocumentDate"))
                ' The document date is moved back one day for both the payload date and every
                ' line's last_movement; e.g. a document dated the first of a month is sent with
                ' the last day of the month before.
                documentDate = documentDate.AddDays(-1)

                ' Totals reset per header; they feed only the summary log line.
                totalAmount = 0
                totalDiscountAmount = 0
                totalNetPrice = 0
                totalTaxAmount = 0
                totalGrandTotal = 0
                ' Numeric filter on DocumentID and ShopID.
                aryDocDetailData = dtDocDetail.Select("DocumentID = " & dtDocument.Rows(i).Item("DocumentID") & " AND ShopID = " & dtDocument.Rows(i).Item("ShopID"))
                detailText = "DocDetail = " & aryDocDetailData.Count
                WriteDataLogFile(clsVariable, detailText, "")

                For j = 0 To aryDocDetailData.Length - 1
                    productData = New ProductDetail_Data
                    If IsDBNull(aryDocDetailData(j).Item("MaterialCode")) Then aryDocDetailData(j).Item("MaterialCode") = ""
                    If IsDBNull(aryDocDetailData(j).Item("MaterialName")) Then aryDocDetailData(j).Item("MaterialName") = ""

                    ' Money columns rounded by Format_Price and written back into the caller's
                    ' rows.
                    aryDocDetailData(j).Item("ProductAmount") = Format(aryDocDetailData(j).Item("ProductAmount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductDiscount") = Format(aryDocDetailData(j).Item("ProductDiscount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductDiscountAmount") = Format(aryDocDetailData(j).Item("ProductDiscountAmount"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductTax") = Format(aryDocDetailData(j).Item("ProductTax"), clsVariable.ConfigData.Format_Price)
                    aryDocDetailData(j).Item("ProductNetPrice") = Format(aryDocDetailData(j).Item("ProductNetPrice"), clsVariable.ConfigData.Format_Price)

                    ' Discount is computed in the usual order but is not placed on stock-transfer
                    ' lines.
                    If aryDocDetailData(j).Item("ProductDiscount") <> 0 Then
                        discountAmount = CDec(Format(((aryDocDetailData(j).Item("ProductAmount") * aryDocDetailData(j).Item("ProductPricePerUnit")) * aryDocDetailData(j).Item("ProductDiscount")) / 100, clsVariable.ConfigData.Format_Price))
                    ElseIf aryDocDetailData(j).Item("ProductDiscountAmount") <> 0 Then
                        discountAmount = CDec(aryDocDetailData(j).Item("ProductDiscountAmount"))
                    Else
                        discountAmount = 0
                    End If

                    Select Case aryDocDetailData(j).Item("ProductTaxType")
                        Case 2
                            productPricePerUnit = CDec(aryDocDetailData(j).Item("ProductPricePerUnit"))
                            ' A zero VATPercent is set to 7 in the header row.
                            If dtDocument.Rows(i).Item("VATPercent") = 0 Then dtDocument.Rows(i).Item("VATPercent") = 7

                            productPricePerUnit = pRoMiSeUtil.CalculateProductPriceExcludeVAT(productPricePerUnit, CDec(dtDocument.Rows(i).Item("VATPercent")))
                        Case Else
                            productPricePerUnit = CDec(aryDocDetailData(j).Item("ProductPricePerUnit"))
                    End Select

                    productData.id = CStr(aryDocDetailData(j).Item("MaterialCode"))
                    productData.product = CStr(aryDocDetailData(j).Item("MaterialName"))
                    productData.quantity = CStr(aryDocDetailData(j).Item("ProductAmount"))
                    ' Amount is net plus tax, e.g. 120.00 and 8.40 give 128.40.
                    productData.amount = CDec(aryDocDetailData(j).Item("ProductNetPrice") + aryDocDetailData(j).Item("ProductTax"))
                    ' Each line gets the shifted date computed before the loop, so all lines of
                    ' one document share it.
                    productData.last_movement = GetDateStringForExportTRCloud(documentDate)

                    ' Lines are added to w3c, not to product as in the other exports.
                    transferData.w3c.Add(productData)

                    totalAmount += CDec(aryDocDetailData(j).Item("ProductAmount"))
                    totalDiscountAmount += discountAmount
                    totalNetPrice += CDec(aryDocDetailData(j).Item("ProductNetPrice"))
                    totalTaxAmount += CDec(aryDocDetailData(j).Item("ProductTax"))
                    totalGrandTotal += CDec(aryDocDetailData(j).Item("ProductNetPrice") + aryDocDetailData(j).Item("ProductTax"))
                Next
                detailText = "Amount = " & _
                                      Format(totalAmount, "0.##") & ", Discount = " & _
                                      Format(discountAmount, "0.00") & ", ProductNetPrice = " & _
                                      Format(totalNetPrice, "0.00") & ", Tax = " & _
                                      Format(totalTaxAmount, "0.00") & ", GrandTotal = " & _
                                      Format(totalGrandTotal, "0.00")
                WriteDataLogFile(clsVariable, detailText, "")

                ' Remark and InvoiceRef nulls are replaced in the caller's row; neither is sent in
                ' this payload.
                If IsDBNull(dtDocument.Rows(i).Item("Remark")) Then dtDocument.Rows(i).Item("Remark") = ""
                If IsDBNull(dtDocument.Rows(i).Item("InvoiceRef")) Then dtDocument.Rows(i).Item("InvoiceRef") = ""

                ' The payload date is the same shifted date as the lines' last_movement.
                transferData.date = GetDateStringForExportTRCloud(documentDate)
                ' calculation is always "manual".
                transferData.calculation = "manual"
                transferData.company_id = clsVariable.ConfigData.WS_CompanyID
                transferData.passkey = clsVariable.ConfigData.WS_PassKey

                ' Server time read once per document for the stamp and the log row.
                Dim currentDateTime As DateTime = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.POSDBUtil, clsVariable.POSConn)
                CreateSecureKeyAndTimeStamp(clsVariable, currentDateTime, transferData.securekey, transferData.timestamp)

                Dim formatCurrentDateTime As String = pRoMiSeUtil.FormatDateTimeForMySQL(currentDateTime)


                ' Serialized only after the key and timestamp are set.
                jsonData = serializer.Serialize(transferData)
                Dim exportResult As New TRCloudResult_Data
                ' isSendComplete is False only when the HTTP call throws.
                Dim isSendComplete As Boolean = SendExportDataListToTRCloudWebService(clsVariable, jsonData, clsVariable.ConfigData.WS_URL_TransferStock, exportResult, resultText)

                '-- after save -> insert log and update export success transaction
                detailText = "Insert DocumentLog"
                WriteDataLogFile(clsVariable, detailText, "")

                ' A log row for each attempt, with the reply's flag and message.
                ExportTRCloudSQL.InsertExportDocumentLog(clsVariable.POSDBUtil, _
                                                         clsVariable.POSConn, _
                                                         CInt(dtDocument.Rows(i).Item("DocumentID")), _
                                                         CInt(dtDocument.Rows(i).Item("ShopID")), _
                                                         formatCurrentDateTime, _
                                                         exportResult.success, _
                                                         exportResult.message)

                ' A success record only with a completed call and a reply success of 1.
                If exportResult.success = 1 And isSendComplete Then
                    ExportTRCloudSQL.InsertSuccessTransactionDocument(clsVariable.POSDBUtil, _
                                                                      clsVariable.POSConn, _
                                                                      CInt(dtDocument.Rows(i).Item("DocumentID")), _
                                                                      CInt(dtDocument.Rows(i).Item("ShopID")), _
                                                                      ExportSaleTypeForExportSuccessEnum.Document)
                End If
            Next

        Catch ex As Exception
            ' An exception ends the batch and is the only False return.
            resultText = ex.ToString
            WriteDataLogFile(clsVariable, "ExportTransferStockDataToTRCloudProcess Failded : " & ex.ToString, " ")
            Return False
        End Try

        '-- End of Process  --------------------------
        WriteDataLogFile(clsVariable, "ExportTransferStockDataToTRCloudProcess Success", " ")
        ' Cleared on normal completion.
        resultText = ""
        Return True

    End Function

    ''' <summary>
    ''' Loads every document of one type for a shop and date range and hands the tables to the
    ''' matching processor. The document type code comes from GetDocumentTypeForExport, the header
    ''' table is the query's return value and dtDocDetail is filled by reference. Its result and
    ''' resultText are whatever the chosen processor returns.
    ''' </summary>
    Friend Function ExportDocumentData_AllDay(ByVal clsVariable As ClassGlobalVariable,
                                              ByVal exportForDocType As Integer, _
                                              ByVal startDate As DateTime, _
                                              ByVal endDate As DateTime, _
                                              ByVal shopID As Integer, _
                                              ByRef resultText As String) As Boolean

        ' Both dates are formatted to date strings for the query; any time of day in them is not
        ' passed on.
        Dim formatStartDateString As String = pRoMiSeUtil.FormatDateForMySQL(startDate)
        Dim formatEndDateString As String = pRoMiSeUtil.FormatDateForMySQL(endDate)
        Dim docType As String = GetDocumentTypeForExport(clsVariable, exportForDocType)

        Dim dtDocument, dtDocDetail As DataTable
        ' A fresh table is passed for the query to fill; the processors later Select on its
        ' DocumentID and ShopID columns.
        dtDocDetail = New DataTable
        dtDocument = ExportTRCloudSQL.GetExportDocumentAndDetail(clsVariable.POSDBUtil, clsVariable.POSConn, shopID, formatStartDateString, formatEndDateString, docType, dtDocDetail)

        Select Case exportForDocType
            Case ExportDataDocumentTypeEnum.PO
                ' For purchase orders, ExportDataPOType decides between the order payload and the
                ' expense payload; both post to WS_URL_PO.
                If clsVariable.ConfigData.ExportDataPOType = ExportDataPOTypeEnum.PO Then
                    Return ExportPODataToTRCloudProcess(clsVariable, dtDocument, dtDocDetail, resultText)
                Else
                    Return ExportPOExpenseDataToTRCloudProcess(clsVariable, dtDocument, dtDocDetail, resultText)
                End If
            Case ExportDataDocumentTypeEnum.DRO
                Return ExportDRODataToTRCloudProcess(clsVariable, dtDocument, dtDocDetail, resultText)
            Case ExportDataDocumentTypeEnum.Transfer
                ' Transfer and ROTransfer share one processor, which picks settings and URL from
                ' the enum value passed here.
                Return ExportTransferOrROTransferDocumentDataToTRCloudProcess(clsVariable, dtDocument, dtDocDetail, ExportDataDocumentTypeEnum.Transfer, resultText)
            Case ExportDataDocumentTypeEnum.ROTransfer
                Return ExportTransferOrROTransferDocumentDataToTRCloudProcess(clsVariable, dtDocument, dtDocDetail, ExportDataDocumentTypeEnum.ROTransfer, resultText)
            Case ExportDataDocumentTypeEnum.TransferStock
                Return ExportTransferStockDocumentDataToTRCloudProcess(clsVariable, dtDocument, dtDocDetail, resultText)
            ' An unrecognised type falls back to the order payload, matching the fallback to the
            ' PO document type in GetDocumentTypeForExport.
            Case Else
                Return ExportPODataToTRCloudProcess(clsVariable, dtDocument, dtDocDetail, resultText)
        End Select


    End Function

    ''' <summary>
    ''' Exports one document identified by docID and docShopID through the same dispatch as the
    ''' all-day export. The document type still selects the query's type code and the processor, so
    ''' the caller must pass the type the document actually has.
    ''' </summary>
    Friend Function ExportDocumentData_OneDocument(ByVal clsVariable As ClassGlobalVariable, _
                                                   ByVal exportForDocType As Integer, _
                                                   ByVal docID As Integer, _
                                                   ByVal docShopID As Integer, _
                                                   ByRef resultText As String) As Boolean

        Dim docType As String = GetDocumentTypeForExport(clsVariable, exportForDocType)

        Dim dtDocument, dtDocDetail As DataTable
        dtDocDetail = New DataTable
        ' The single-document query fills dtDocDetail by reference and returns the header table;
        ' an empty result makes the processor loop zero times and return True.
        dtDocument = ExportTRCloudSQL.GetExportDocumentAndDetail_OneDocument(clsVariable.POSDBUtil, clsVariable.POSConn, docID, docShopID, docType, dtDocDetail)

        Select Case exportForDocType
            Case ExportDataDocumentTypeEnum.PO
                ' Same PO-or-expense choice as the all-day export, driven by ExportDataPOType.
                If clsVariable.ConfigData.ExportDataPOType = ExportDataPOTypeEnum.PO Then
                    Return ExportPODataToTRCloudProcess(clsVariable, dtDocument, dtDocDetail, resultText)
                Else
                    Return ExportPOExpenseDataToTRCloudProcess(clsVariable, dtDocument, dtDocDetail, resultText)
                End If
            Case ExportDataDocumentTypeEnum.DRO
                Return ExportDRODataToTRCloudProcess(clsVariable, dtDocument, dtDocDetail, resultText)
            Case ExportDataDocumentTypeEnum.Transfer
                Return ExportTransferOrROTransferDocumentDataToTRCloudProcess(clsVariable, dtDocument, dtDocDetail, ExportDataDocumentTypeEnum.Transfer, resultText)
            Case ExportDataDocumentTypeEnum.ROTransfer
                Return ExportTransferOrROTransferDocumentDataToTRCloudProcess(clsVariable, dtDocument, dtDocDetail, ExportDataDocumentTypeEnum.ROTransfer, resultText)
            Case ExportDataDocumentTypeEnum.TransferStock
                Return ExportTransferStockDocumentDataToTRCloudProcess(clsVariable, dtDocument, dtDocDetail, resultText)
            ' Unknown types fall back to the order payload.
            Case Else
                Return ExportPODataToTRCloudProcess(clsVariable, dtDocument, dtDocDetail, resultText)
        End Select


    End Function

    ''' <summary>
    ''' Re-sends documents of one type that have no success record, one document per call to
    ''' ExportDocumentData_OneDocument, so each document's header and detail are queried again. It
    ''' returns True only if every call returns True, and the processors return False only when an
    ''' exception escapes them.
    ''' </summary>
    Friend Function ExportDocumentData_NotSendDataToTRCloud(ByVal clsVariable As ClassGlobalVariable, _
                                                            ByVal exportForDocType As Integer, _
                                                            ByVal shopID As Integer, _
                                                            ByVal startSaleDate As DateTime, _
                                                            ByVal endSaleDate As DateTime, _
                                                            ByRef resultText As String) As Boolean
        '-- Export the documents that were not sent yet ------------------

        Dim formatStartDateString As String = pRoMiSeUtil.FormatDateForMySQL(startSaleDate)
        ' Date bounds are passed to the query as date strings.
        Dim formatEndDateString As String = pRoMiSeUtil.FormatDateForMySQL(endSaleDate)
        Dim docType As String = GetDocumentTypeForExport(clsVariable, exportForDocType)

        Dim dtDocNotSend As DataTable
        ' The shop id is passed as text to this query, unlike the integer used by the other
        ' queries.
        dtDocNotSend = ExportTRCloudSQL.GetDocumentNotSendToTRCloud(clsVariable.POSDBUtil, clsVariable.POSConn, CStr(shopID), formatStartDateString, formatEndDateString, docType, True)
        ' The count is logged only when there is something to send.
        If dtDocNotSend.Rows.Count > 0 Then
            WriteDataLogFile(clsVariable, "There is " & dtDocNotSend.Rows.Count & " document(s) wait for sending to TR Cloud.", "")
        End If

        Dim result As Boolean = True
        Dim i As Integer
        For i = 0 To dtDocNotSend.Rows.Count - 1
            ' ID and shop come from each pending row; resultText reflects only the most recent
            ' call, since every processor clears it on a normal finish.
            If ExportDocumentData_OneDocument(clsVariable, exportForDocType, CInt(dtDocNotSend.Rows(i).Item("DocumentID")), CInt(dtDocNotSend.Rows(i).Item("ShopID")), resultText) = False Then
                resultText = "CalculateDataForExportForDocumentNotSendToTRCloud Failed : " & resultText
                ' A failed document makes the whole call fail, even when a later one is sent.
                result = False
            End If
        Next
        Return result

    End Function

    ''' <summary>
    ''' Maps an export enum value to the document type code used by the queries. Four kinds read
    ''' configured codes, TransferStock uses a fixed code, and any other value falls back to the PO
    ''' setting.
    ''' </summary>
    Private Function GetDocumentTypeForExport(ByVal clsVariable As ClassGlobalVariable, ByVal exportForDocType As Integer) As String
        Dim docType As String
        Select Case exportForDocType
            Case ExportDataDocumentTypeEnum.PO
                docType = clsVariable.ConfigData.DocumentTypeForExportToPO
            Case ExportDataDocumentTypeEnum.DRO
                docType = clsVariable.ConfigData.DocumentTypeForExportToDRO
            Case ExportDataDocumentTypeEnum.Transfer
                docType = clsVariable.ConfigData.DocumentTypeForExportToTransfer
            Case ExportDataDocumentTypeEnum.ROTransfer
                docType = clsVariable.ConfigData.DocumentTypeForExportToROTransfer
            Case ExportDataDocumentTypeEnum.TransferStock
                ' A constant in the code rather than a configuration value, unlike the other
                ' branches.
                docType = "10" 'Transfer Stock
            Case Else
                ' The fallback matches the dispatchers, which also send unknown types through the
                ' order export.
                docType = clsVariable.ConfigData.DocumentTypeForExportToPO
        End Select

        Return docType
    End Function

    ''' <summary>
    ''' Exports one sale transaction. It first recalculates that transaction's export data, then
    ''' queries the transaction with its order, payment, other-product and department-grouping
    ''' tables, optionally reloads product costs, and hands everything to
    ''' ExportTransactionDataToTRCloudProcess. A failed recalculation returns False with a prefixed
    ''' message and sends nothing.
    ''' </summary>
    Friend Function ExportTransactionSaleData_SpecificTransactionProcess(ByVal clsVariable As ClassGlobalVariable, ByVal transID As Integer, ByVal transComID As Integer, ByVal dtProductCost As DataTable, ByVal isReCalculateCost As Boolean, ByRef resultText As String) As Boolean

        '-- calculate data for export -----------------------
        If POSCalculateDataForExport.CalculateDataForExportForOneTransaction(clsVariable.POSDBUtil, clsVariable.POSConn, transID, transComID, False, resultText) = False Then
            resultText = "CalculateDataForExportForOneTransaction Failed : " & resultText
            Return False
        End If

        ' Empty tables that the query fills by reference; ExportTransactionDataToTRCloudProcess
        ' filters each of them by the same transaction or day keys.
        Dim dtOrderData, dtPayDetail, dtOtherProduct, dtOrderByDeptGrouping As DataTable
        dtOrderData = New DataTable
        dtPayDetail = New DataTable
        dtOtherProduct = New DataTable
        dtOrderByDeptGrouping = New DataTable
        Dim dtTransData As DataTable
        ' Sale_GroupProductBy is passed so the order rows come back grouped the way the
        ' configuration asks.
        dtTransData = ExportTRCloudSQL.GetExportTransctionAndOrderDetailAndPaymentData_OneTransaction(clsVariable.POSDBUtil, _
                                                                                                      clsVariable.POSConn, _
                                                                                                      transID, _
                                                                                                      transComID, _
                                                                                                      clsVariable.ConfigData.Sale_GroupProductBy, _
                                                                                                      dtOrderData, _
                                                                                                      dtPayDetail, _
                                                                                                      dtOtherProduct, _
                                                                                                      dtOrderByDeptGrouping)

        Dim shopID As Integer
        Dim saleDate As DateTime
        Dim strStartDate, strEndDate As String
        Dim nMonth, nYear As Integer
        ' The first transaction row supplies the shop, which is used for the shop configuration
        ' and the cost query.
        If dtTransData.Rows.Count > 0 Then
            shopID = CInt(dtTransData.Rows(0).Item("ShopID"))

            ' Costs are reloaded only when isReCalculateCost is True: FIFO/LIFO cost type queries
            ' them, any other type gets an empty table. When isReCalculateCost is False, the
            ' caller's dtProductCost is used as passed.
            If isReCalculateCost = True Then
                If clsVariable.ConfigData.Sale_ExportProductCost = ExportProductCostTypeEnum.ProductCostTypeFIFOLIFO Then
                    saleDate = CDate(dtTransData.Rows(0).Item("SaleDate"))
                    strStartDate = pRoMiSeUtil.FormatDateForMySQL(saleDate)
                    ' The cost window runs from the sale date to the next day, with month and year
                    ' from the sale date; e.g. a sale on the 30th uses the 30th to the 31st.
                    strEndDate = pRoMiSeUtil.FormatDateForMySQL(saleDate.AddDays(1))
                    nMonth = saleDate.Month
                    nYear = saleDate.Year

                    dtProductCost = ExportTRCloudSQL.GetProductCost(clsVariable.POSDBUtil, clsVariable.POSConn, shopID, nMonth, nYear, strStartDate, strEndDate)
                Else
                    dtProductCost = New DataTable
                End If
            End If
        Else
            ' No transaction row means shop 0 and an empty cost table; the process loop then has
            ' no rows, sends nothing and returns True.
            shopID = 0
            dtProductCost = New DataTable
        End If

        '-- export data to tr cloud ----------------------------
        Return ExportTransactionDataToTRCloudProcess(clsVariable, shopID, dtTransData, dtOrderData, dtPayDetail, dtOtherProduct, dtOrderByDeptGrouping, dtProductCost, resultText)

    End Function

    ''' <summary>
    ''' Builds one sale payload per row of dtTransData and posts it to WS_URL_Sale. A row is one
    ''' receipt, or one day when Sale_Export1TransactionPerDay is 1. Lines come from the order table
    ''' and then the other-product table, with an optional service-charge line. Payments supply the
    ''' account formula, the invoice note and amounts in the c slots, while other products,
    ''' rounding, customer counts and department VAT fill further c and u slots. Unlike the document
    ''' exports, the first rejected or failed reply stops the loop and returns False, leaving later
    ''' rows unsent.
    ''' </summary>
    Friend Function ExportTransactionDataToTRCloudProcess(ByVal clsVariable As ClassGlobalVariable, ByVal shopID As Integer, ByVal dtTransData As DataTable, ByVal dtOrderData As DataTable, ByVal dtPayDetail As DataTable, ByVal dtOtherProduct As DataTable, ByVal dtOrderByDeptGrouping As DataTable, ByVal dtProductCost As DataTable, ByRef resultText As String) As Boolean
        WriteDataLogFile(clsVariable, "ExportTransactionDataToTRCloudProcess Start", "")

        Dim i, j, paytypeC As Integer
        Dim productPricePerUnit As Decimal
        Dim totalAmount, totalPrice, totalServiceCharge, totalServiceChargeVAT, totalVAT, totalGrand, totalNet As Decimal
        Dim saleDate As DateTime
        Dim invoiceNumber As String
        Dim vatAmount As Decimal
        Dim discountAmount, salePriceBeforeVat, serviceChargeBeforeVAT, serviceChargeVAT, saleAmountVAT As Decimal
        Dim sumPaymentAmount, roundingAmount As Decimal
        ' Set when any department grouping row maps sale VAT into a c slot; it then blocks the
        ' payment VAT mapping for that sale.
        Dim isUseUValue As Boolean = False
        ' U slot number for the customer count; 0 turns that mapping off.
        Dim noCustomerUValue As Integer

        Dim ciCulture As CultureInfo = CultureInfo.InvariantCulture

        Dim dtMappingPayment As DataTable
        ' Payment mapping keyed by PayTypeID; the loop reads AccountFormula, MappingToCValue,
        ' MappingPaymentVATToCValue and CalculateVATWhenPaymentNoVAT from it.
        dtMappingPayment = ExportTRCloudSQL.GetPaymentMappingAccountFormula(clsVariable.POSDBUtil, clsVariable.POSConn)

        Dim dtShopConfig As DataTable
        dtShopConfig = ExportTRCloudSQL.GetTRCloudShopConfig(clsVariable.POSDBUtil, clsVariable.POSConn, shopID)

        Dim departmentCode As String = ""
        Dim departmentCodeFrom As Integer
        Dim otherProductCValue As Integer

        ' Without a shop configuration row, department comes from the receipt header and both the
        ' other-product and customer-count mappings are off.
        If dtShopConfig.Rows.Count = 0 Then
            departmentCodeFrom = TRCloudConfig_Data.SALE_DEPARTMENTCODE_FROMRECEIPTHEADER
            noCustomerUValue = 0
            otherProductCValue = 0
        Else
            ' These reads run before the Try block, so an exception here reaches the caller
            ' instead of being logged and returned as False.
            departmentCodeFrom = CInt(dtShopConfig.Rows(0).Item("ExportSale_DepartmentCodeFrom"))
            ' Only the FromShopConfig source reads a department code; any other value leaves
            ' departmentCode empty and the department later copies company_format.
            Select Case departmentCodeFrom
                Case ExportSaleDepartmentFromEnum.FromShopConfig
                    If IsDBNull(dtShopConfig.Rows(0).Item("ExportSale_DepartmentCode")) Then dtShopConfig.Rows(0).Item("ExportSale_DepartmentCode") = ""
                    departmentCode = CStr(dtShopConfig.Rows(0).Item("ExportSale_DepartmentCode"))
            End Select
            otherProductCValue = CInt(dtShopConfig.Rows(0).Item("OtherProductToCValue"))
            noCustomerUValue = CInt(dtShopConfig.Rows(0).Item("NoCustomerToUValue"))
        End If

        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim jsonData, taxOption As String
        Dim saleData As TRCloudSale_Data
        Dim productData As ProductDetail_Data
        Dim aryDocDetailOrderData, aryDocDetailData As DataRow()
        Dim detailText As String
        Dim exportResult As TRCloudResult_Data
        Dim paymentNames As String
        Dim isSendComplete As Boolean

        ' Tax option "ex" is sent on every sale payload.
        taxOption = "ex"

        Try
            aryDocDetailData = Nothing
            For i = 0 To dtTransData.Rows.Count - 1

                '-- set Date and Invoice number----------------------------
                If clsVariable.ConfigData.Sale_Export1TransactionPerDay = 1 Then 'Group By All Day
                    invoiceNumber = "invoice" & GetDateStringForExportTRCloud(CDate(dtTransData.Rows(i).Item("SaleDate")))
                Else 'One Transaction is 1 PST
                    If IsDBNull(dtTransData.Rows(i).Item("DocumentTypeHeader")) Then dtTransData.Rows(i).Item("DocumentTypeHeader") = ""
                    ' In receipt mode this header-prefixed number is used in the log line; the
                    ' payload's invoice_no is rebuilt with an empty header argument.
                    invoiceNumber = pRoMiSeUtil.GetReceiptHeader(CStr(dtTransData.Rows(i).Item("DocumentTypeHeader")), CInt(dtTransData.Rows(i).Item("ReceiptYear")), CInt(dtTransData.Rows(i).Item("ReceiptMonth")), CStr(dtTransData.Rows(i).Item("ReceiptID")))
                End If

                '--Set Header Data ------------------------------------------
                saleData = New TRCloudSale_Data
                If clsVariable.ConfigData.Sale_Export1TransactionPerDay = 1 Then 'Group By All Day
                    saleDate = CDate(dtTransData.Rows(i).Item("SaleDate"))
                    ' Day mode logs the shop and sale date as dd/MM/yyyy in the invariant culture;
                    ' receipt mode logs the transaction, computer and receipt number.
                    detailText = "Create Data For ShopID = " & shopID & ", SaleDate = " & saleDate.ToString("dd/MM/yyyy", ciCulture)
                Else 'One Transaction is 1 PST
                    detailText = "Create Data For TransactionID = " & dtTransData.Rows(i).Item("TransactionID") & ", ComputerID = " & dtTransData.Rows(i).Item("ComputerID") & ", ReceiptNo = " & invoiceNumber
                End If
                WriteDataLogFile(clsVariable, detailText, "")

                ' A day payload has no single member, so title and name are empty; a receipt
                ' payload uses the member code and name.
                If clsVariable.ConfigData.Sale_Export1TransactionPerDay = 1 Then 'Group By All Day
                    saleData.customer.title = ""
                    saleData.customer.name = ""
                Else 'One Transaction is 1 PST
                    ' Member nulls are replaced in the caller's row before the CStr and
                    ' concatenation below.
                    If IsDBNull(dtTransData.Rows(i).Item("MemberCode")) Then dtTransData.Rows(i).Item("MemberCode") = ""
                    If IsDBNull(dtTransData.Rows(i).Item("MemberFirstName")) Then dtTransData.Rows(i).Item("MemberFirstName") = ""
                    If IsDBNull(dtTransData.Rows(i).Item("MemberLastName")) Then dtTransData.Rows(i).Item("MemberLastName") = ""
                    saleData.customer.title = CStr(dtTransData.Rows(i).Item("MemberCode"))
                    ' Two spaces join the names and Trim removes only outer spaces, so a first
                    ' name with an empty last name gives just the first name.
                    saleData.customer.name = Trim(dtTransData.Rows(i).Item("MemberFirstName") & "  " & dtTransData.Rows(i).Item("MemberLastName"))
                End If
                saleData.customer.organization = ""
                saleData.customer.branch = ""
                saleData.customer.email = ""
                saleData.customer.telephone = ""
                saleData.customer.address = ""
                saleData.customer.tax_id = ""
                ' Every sale payload uses identifier "normal", add_contact True, update_contact
                ' False and contact_id "0".
                saleData.customer.identifier = "normal"
                saleData.customer.add_contact = True
                saleData.customer.update_contact = False
                saleData.customer.contact_id = "0"

                ' All per-sale accumulators are reset because they are declared outside the loop.
                totalAmount = 0 : discountAmount = 0 : salePriceBeforeVat = 0 : serviceChargeBeforeVAT = 0 : serviceChargeVAT = 0 : saleAmountVAT = 0
                totalPrice = 0 : totalNet = 0 : totalServiceCharge = 0 : totalServiceChargeVAT = 0 : totalVAT = 0 : totalGrand = 0

                '-- Add order data to product detail --------------------------
                For j = 0 To 1
                    ' The filter is rebuilt on each pass because the previous pass overwrote
                    ' detailText with a log message; e.g. "TransactionID = 120 AND ComputerID =
                    ' 3", or SaleYear, SaleMonth and SaleDay in day mode.
                    If clsVariable.ConfigData.Sale_Export1TransactionPerDay = 1 Then 'Group By All Day
                        detailText = "SaleYear = " & dtTransData.Rows(i).Item("SaleYear") & " AND SaleMonth = " & dtTransData.Rows(i).Item("SaleMonth") & " AND SaleDay = " & dtTransData.Rows(i).Item("SaleDay")
                    Else 'One Transaction is 1 PST
                        detailText = "TransactionID = " & dtTransData.Rows(i).Item("TransactionID") & " AND ComputerID = " & dtTransData.Rows(i).Item("ComputerID")
                    End If

                    If j = 0 Then
                        aryDocDetailOrderData = dtOrderData.Select(detailText)
                        detailText = "OrderData = " & aryDocDetailOrderData.Count
                        WriteDataLogFile(clsVariable, detailText, "")
                    Else
                        aryDocDetailOrderData = dtOtherProduct.Select(detailText)
                        detailText = "OrderData (Other Product) = " & aryDocDetailOrderData.Count
                        WriteDataLogFile(clsVariable, detailText, "")
                    End If

                    For Each row As DataRow In aryDocDetailOrderData
                        productData = New ProductDetail_Data
                        If IsDBNull(row.Item("ProductCode")) Then row.Item("ProductCode") = ""
                        If IsDBNull(row.Item("ProductName")) Then row.Item("ProductName") = ""

                        ' Money columns are rounded by Format_Price and written back into the
                        ' caller's rows before being read below.
                        row.Item("Amount") = Format(row.Item("Amount"), clsVariable.ConfigData.Format_Price)
                        row.Item("TotalRetailPriceBeforeVAT") = Format(row.Item("TotalRetailPriceBeforeVAT"), clsVariable.ConfigData.Format_Price)
                        row.Item("TotalRetailPriceVAT") = Format(row.Item("TotalRetailPriceVAT"), clsVariable.ConfigData.Format_Price)
                        row.Item("DiscountPriceBeforeVAT") = Format(row.Item("DiscountPriceBeforeVAT"), clsVariable.ConfigData.Format_Price)
                        row.Item("DiscountPriceVAT") = Format(row.Item("DiscountPriceVAT"), clsVariable.ConfigData.Format_Price)
                        row.Item("ServiceChargeBeforeVAT") = Format(row.Item("ServiceChargeBeforeVAT"), clsVariable.ConfigData.Format_Price)
                        row.Item("ServiceChargeVAT") = Format(row.Item("ServiceChargeVAT"), clsVariable.ConfigData.Format_Price)
                        row.Item("SalePriceBeforeVAT") = Format(row.Item("SalePriceBeforeVAT"), clsVariable.ConfigData.Format_Price)
                        row.Item("SalePriceVAT") = Format(row.Item("SalePriceVAT"), clsVariable.ConfigData.Format_Price)

                        productData.id = CStr(row.Item("ProductCode"))
                        productData.product = CStr(row.Item("ProductName"))
                        ' A zero amount gives a unit price of 0 and avoids a division by zero.
                        If row.Item("Amount") = 0 Then
                            productPricePerUnit = 0
                        Else
                            ' Unit price is the before-VAT retail total over the amount, made
                            ' positive: 250.00 over 2 gives 125.00, and -250.00 over -2 also gives
                            ' 125.00.
                            productPricePerUnit = CDec(Math.Abs(row.Item("TotalRetailPriceBeforeVAT") / row.Item("Amount")))
                        End If
                        productData.price = CDec(Format(productPricePerUnit, clsVariable.ConfigData.Format_Price))
                        productData.quantity = CStr(row.Item("Amount"))
                        ' With NotExportDiscount, lines carry retail totals with no discount and
                        ' the summed discount goes on the header; otherwise lines carry the
                        ' discounted sale price and their own discount, and the header discount is
                        ' "0".
                        If clsVariable.ConfigData.Sale_ExportDiscountToEachProduct = ExportDiscountToEachProductEnum.NotExportDiscount Then
                            productData.discount = "0"
                            productData.vat = CStr(row.Item("TotalRetailPriceVAT"))
                            productData.before = CDec(row.Item("TotalRetailPriceBeforeVAT"))
                            productData.amount = CDec(row.Item("TotalRetailPriceBeforeVAT") + row.Item("TotalRetailPriceVAT"))
                        Else
                            productData.discount = CStr(row.Item("DiscountPriceBeforeVAT"))
                            productData.vat = CStr(row.Item("SalePriceVAT"))
                            productData.before = CDec(row.Item("SalePriceBeforeVAT"))
                            productData.amount = CDec(row.Item("SalePriceBeforeVAT") + row.Item("SalePriceVAT"))
                        End If

                        ' FIFO/LIFO cost type looks up the line's ProductID in dtProductCost and
                        ' sends the first match's TotalProductCost, or "0" when the table is empty
                        ' or has no match; other types send the fixed Sale_ExportProductCostText.
                        If clsVariable.ConfigData.Sale_ExportProductCost = ExportProductCostTypeEnum.ProductCostTypeFIFOLIFO Then
                            If dtProductCost.Rows.Count = 0 Then
                                productData.cost = "0"
                            Else
                                ' aryDocDetailData is reused as scratch here; it is reassigned to
                                ' the payment rows further down before its next use.
                                aryDocDetailData = dtProductCost.Select("ProductID = " & row.Item("ProductID"))
                                If aryDocDetailData.Length = 0 Then
                                    productData.cost = "0"
                                Else
                                    ' A null cost is set to 0 in the cost table itself, so later
                                    ' lookups of the same product also see 0.
                                    If IsDBNull(aryDocDetailData(0).Item("TotalProductCost")) Then aryDocDetailData(0).Item("TotalProductCost") = 0
                                    productData.cost = CStr(aryDocDetailData(0).Item("TotalProductCost"))
                                End If
                            End If
                        Else
                            productData.cost = clsVariable.ConfigData.Sale_ExportProductCostText
                        End If
                        productData.acc_code = ""

                        saleData.product.Add(productData)

                        ' discountAmount sums before-VAT discounts, salePriceBeforeVat the
                        ' before-VAT sale prices, saleAmountVAT the sale VAT plus service VAT, and
                        ' totalNet everything; e.g. 100.00 + 7.00 VAT + 10.00 service + 0.70
                        ' service VAT gives totalNet 117.70 and saleAmountVAT 7.70.
                        totalAmount = totalAmount + row.Item("Amount")
                        discountAmount = discountAmount + CDec(row.Item("DiscountPriceBeforeVAT"))
                        salePriceBeforeVat = salePriceBeforeVat + CDec(row.Item("SalePriceBeforeVAT"))
                        serviceChargeBeforeVAT = serviceChargeBeforeVAT + CDec(row.Item("ServiceChargeBeforeVAT"))
                        serviceChargeVAT = serviceChargeVAT + CDec(row.Item("ServiceChargeVAT"))
                        saleAmountVAT = saleAmountVAT + CDec(row.Item("SalePriceVAT") + row.Item("ServiceChargeVAT"))
                        totalNet = totalNet + (CDec(row.Item("SalePriceBeforeVAT") + row.Item("SalePriceVAT") + row.Item("ServiceChargeBeforeVAT") + row.Item("ServiceChargeVAT")))
                    Next
                Next

                ' With service charge as a product, one extra line of quantity 1 carries the
                ' summed before-VAT service charge as price and before, its VAT as vat, and both
                ' as amount.
                If clsVariable.ConfigData.ServiceChargeAsProduct = ExportServiceChargeAsProductEnum.ServiceChargeAsProduct Then
                    productData = New ProductDetail_Data
                    productData.id = clsVariable.ConfigData.ServiceChargeProductCode
                    productData.product = clsVariable.ConfigData.ServiceChargeProductName
                    productData.price = CDec(Format(serviceChargeBeforeVAT, clsVariable.ConfigData.Format_Price))
                    ' Quantity and discount are formatted strings of 1 and 0 at the price format.
                    productData.quantity = Format(1, clsVariable.ConfigData.Format_Price)
                    productData.discount = Format(0, clsVariable.ConfigData.Format_Price)
                    productData.vat = Format(serviceChargeVAT, clsVariable.ConfigData.Format_Price)
                    productData.before = CDec(Format(serviceChargeBeforeVAT, clsVariable.ConfigData.Format_Price))
                    productData.amount = CDec(Format(serviceChargeBeforeVAT + serviceChargeVAT, clsVariable.ConfigData.Format_Price))
                    productData.acc_code = ""

                    saleData.product.Add(productData)
                End If

                detailText = "Amount = " & _
                                      Format(totalAmount, "0.##") & ", Discount = " & _
                                      Format(discountAmount, "0.00") & ", SalePrice = " & _
                                      Format(salePriceBeforeVat, "0.00") & ", ServiceCharge = " & _
                                      Format(serviceChargeBeforeVAT, "0.00") & ", VAT = " & _
                                      Format(saleAmountVAT, "0.00") & ", GrandTotal = " & _
                                      Format(totalNet, "0.00")
                ' The log line notes when the service charge was sent as a line.
                If clsVariable.ConfigData.ServiceChargeAsProduct = ExportServiceChargeAsProductEnum.ServiceChargeAsProduct Then detailText &= ", ServiceCharge as Product "


                WriteDataLogFile(clsVariable, detailText, "")

                ' An empty list makes the serializer emit an empty array for dropbox.
                saleData.dropbox = New List(Of String)

                ' This filter string stays in detailText until the other-product select
                ' further down, which reuses it. Assigning anything else to the variable in
                ' between would change that select.
                If clsVariable.ConfigData.Sale_Export1TransactionPerDay = 1 Then 'Group By All Day
                    detailText = "SaleYear = " & dtTransData.Rows(i).Item("SaleYear") & " AND SaleMonth = " & dtTransData.Rows(i).Item("SaleMonth") & " AND SaleDay = " & dtTransData.Rows(i).Item("SaleDay")
                Else 'One Transaction is 1 PST
                    detailText = "TransactionID = " & dtTransData.Rows(i).Item("TransactionID") & " AND ComputerID = " & dtTransData.Rows(i).Item("ComputerID")
                End If
                ' The sale's type is the AccountFormula mapped to the first payment row's
                ' PayTypeID; no payment or no mapping gives an empty type.
                aryDocDetailData = dtPayDetail.Select(detailText) 'select for get account formula
                If aryDocDetailData.Length = 0 Then
                    saleData.type = ""
                Else
                    aryDocDetailOrderData = dtMappingPayment.Select("PayTypeID = " & aryDocDetailData(0).Item("PayTypeID"))
                    If aryDocDetailOrderData.Length = 0 Then
                        saleData.type = ""
                    Else
                        ' A null formula is replaced in the mapping table itself, so later sales
                        ' using the same pay type read an empty string.
                        If IsDBNull(aryDocDetailOrderData(0).Item("AccountFormula")) Then aryDocDetailOrderData(0).Item("AccountFormula") = ""
                        saleData.type = CStr(aryDocDetailOrderData(0).Item("AccountFormula"))
                    End If
                End If

                ' Issue and due dates are both the sale date as yyyy-MM-dd.
                saleData.issue_date = GetDateStringForExportTRCloud(CDate(dtTransData.Rows(i).Item("SaleDate")))
                saleData.due_date = GetDateStringForExportTRCloud(CDate(dtTransData.Rows(i).Item("SaleDate")))

                If clsVariable.ConfigData.Sale_Export1TransactionPerDay = 1 Then 'Group By All Day
                    ' Day payloads use company_format "invoice" and an invoice_no of the date
                    ' string, an underscore and ProductLevelCode.
                    saleData.company_format = "invoice"

                    invoiceNumber = GetDateStringForExportTRCloud(CDate(dtTransData.Rows(i).Item("SaleDate")))
                    saleData.invoice_no = invoiceNumber & "_" & dtTransData.Rows(i).Item("ProductLevelCode")
                Else 'One Transaction is 1 PST
                    ' Receipt payloads put the header text in company_format and the plain receipt
                    ' number in invoice_no.
                    saleData.company_format = CStr(dtTransData.Rows(i).Item("DocumentTypeHeader"))
                    invoiceNumber = pRoMiSeUtil.GetReceiptHeader("", CInt(dtTransData.Rows(i).Item("ReceiptYear")), CInt(dtTransData.Rows(i).Item("ReceiptMonth")), CStr(dtTransData.Rows(i).Item("ReceiptID")))
                    saleData.invoice_no = invoiceNumber
                End If

                saleData.reference = ""
                saleData.invoice_note = ""
                ' The header discount is the summed discount only when lines carry retail totals;
                ' otherwise it is "0" because each line carries its own discount.
                If clsVariable.ConfigData.Sale_ExportDiscountToEachProduct = ExportDiscountToEachProductEnum.NotExportDiscount Then
                    saleData.discount = Format(discountAmount, clsVariable.ConfigData.Format_Price)
                Else
                    saleData.discount = "0"
                End If
                ' tax includes service-charge VAT, total adds before-VAT sale and service charge,
                ' and grand_total is the full totalNet, e.g. 110.00 total, 7.70 tax and 117.70
                ' grand total for the example above.
                saleData.tax = Format(saleAmountVAT, clsVariable.ConfigData.Format_Price)
                saleData.total = CDec(Format(salePriceBeforeVat + serviceChargeBeforeVAT, clsVariable.ConfigData.Format_Price))
                saleData.grand_total = CDec(Format(totalNet, clsVariable.ConfigData.Format_Price))
                saleData.tax_option = taxOption
                saleData.url = ""
                saleData.status = clsVariable.ConfigData.ExportTextStatus_Sale
                saleData.salesman = ""

                ' Department is the shop's configured code only for the FromShopConfig source;
                ' otherwise it copies company_format.
                Select Case departmentCodeFrom
                    Case ExportSaleDepartmentFromEnum.FromShopConfig
                        saleData.department = departmentCode
                    Case Else
                        saleData.department = saleData.company_format
                End Select
                saleData.project = ""
                saleData.quotation = ""
                saleData.bill = ""
                saleData.bill_note = ""
                saleData.receipt = ""
                saleData.documenttype = ""

                ' When the service charge is not a line, its before-VAT amount is assigned to c1;
                ' this runs before any slot update of the sale, so later additions to c1 add onto
                ' it.
                If serviceChargeBeforeVAT <> 0 Then
                    If clsVariable.ConfigData.ServiceChargeAsProduct = ExportServiceChargeAsProductEnum.NotExportServiceChargeAsProduct Then saleData.c1 = serviceChargeBeforeVAT
                End If

                '-- Add sum payment amount to payment detail ------------------
                sumPaymentAmount = 0 : paymentNames = ""

                ' Walks every payment row: sums Amount, maps the pay type to a c slot and builds
                ' the comma-separated payment names.
                For j = 0 To aryDocDetailData.Length - 1
                    sumPaymentAmount = sumPaymentAmount + CDec(aryDocDetailData(j).Item("Amount"))

                    ' MappingToCValue picks the c slot; a pay type with no mapping row gives 0 and
                    ' is not added to any slot.
                    aryDocDetailOrderData = dtMappingPayment.Select("PayTypeID = " & aryDocDetailData(j).Item("PayTypeID"))
                    If aryDocDetailOrderData.Length = 0 Then
                        paytypeC = 0
                    Else
                        paytypeC = CInt(aryDocDetailOrderData(0).Item("MappingToCValue"))
                    End If

                    '-- Update Payment To CValue
                    If paytypeC >= ExportPaymentChannelToCValueEnum.PaymentTypeToC2 Then
                        UpdateValueToCValue(clsVariable, paytypeC, CDec(aryDocDetailData(j).Item("Amount")), saleData)
                    End If

                    ' A null PaidByName is replaced in the row; the value is not read afterwards
                    ' in this loop.
                    If IsDBNull(aryDocDetailData(j).Item("PaidByName")) Then aryDocDetailData(j).Item("PaidByName") = ""

                    ' A comma goes before every name except the first, e.g. cash then a card named
                    ' Visa give "Cash,Visa".
                    If paymentNames <> "" Then paymentNames &= ","
                    ' Credit-card payments use their card type name, or "Other Credit Card" when
                    ' none is stored; every other pay type uses its PayType name.
                    Select Case aryDocDetailData(j).Item("PayTypeID")
                        Case POSMySQL.PayTypeEnum.PayTypeCreditCard 'Other Credit Card
                            If IsDBNull(aryDocDetailData(j).Item("CCTypeName")) Then
                                paymentNames &= "Other Credit Card"
                            Else
                                paymentNames &= aryDocDetailData(j).Item("CCTypeName")
                            End If

                        Case Else
                            If IsDBNull(aryDocDetailData(j).Item("PayType")) Then aryDocDetailData(j).Item("PayType") = ""
                            paymentNames &= aryDocDetailData(j).Item("PayType")
                    End Select
                Next

                ' The payment names replace the empty invoice_note set earlier.
                saleData.invoice_note = paymentNames

                '-- Save Other Product Data
                If otherProductCValue <> 0 Then
                    ' Reuses the payment filter still held in detailText. The
                    ' other-product rows are keyed on the same columns.
                    aryDocDetailOrderData = dtOtherProduct.Select(detailText)
                    If aryDocDetailOrderData.Length <> 0 Then
                        For j = 0 To aryDocDetailOrderData.Length - 1
                            Dim otherProductValue As Decimal = 0

                            ' Null price and service columns are set to 0 in the caller's
                            ' other-product rows so the additions below cannot fail on DBNull.
                            If IsDBNull(aryDocDetailOrderData(j).Item("SalePriceBeforeVAT")) Then aryDocDetailOrderData(j).Item("SalePriceBeforeVAT") = 0
                            If IsDBNull(aryDocDetailOrderData(j).Item("SalePriceVAT")) Then aryDocDetailOrderData(j).Item("SalePriceVAT") = 0
                            If IsDBNull(aryDocDetailOrderData(j).Item("ServiceChargeBeforeVAT")) Then aryDocDetailOrderData(j).Item("ServiceChargeBeforeVAT") = 0
                            If IsDBNull(aryDocDetailOrderData(j).Item("ServiceChargeVAT")) Then aryDocDetailOrderData(j).Item("ServiceChargeVAT") = 0

                            otherProductValue = CDec(aryDocDetailOrderData(j).Item("SalePriceBeforeVAT") + aryDocDetailOrderData(j).Item("SalePriceVAT") + aryDocDetailOrderData(j).Item("ServiceChargeBeforeVAT") + aryDocDetailOrderData(j).Item("ServiceChargeVAT"))
                            otherProductValue = CDec(aryDocDetailOrderData(j).Item("SalePriceBeforeVAT"))

                            ' Each other-product row's SalePriceBeforeVAT is added into the c slot
                            ' chosen by OtherProductToCValue in the shop configuration.
                            UpdateValueToCValue(clsVariable, otherProductCValue, otherProductValue, saleData)

                        Next
                    End If
                End If

                ' The difference between grand_total and the summed payments goes into c9, e.g.
                ' 150.00 total and 150.25 paid put -0.25 there; equal amounts add nothing.
                roundingAmount = saleData.grand_total - sumPaymentAmount
                If roundingAmount <> 0 Then
                    UpdateValueToCValue(clsVariable, ExportPaymentChannelToCValueEnum.PaymentTypeToC9, roundingAmount, saleData)
                End If

                ' The transaction's NoCustomer count is added into the configured u slot when that
                ' mapping is on.
                If noCustomerUValue <> 0 Then
                    UpdateValueToUValue(clsVariable, noCustomerUValue, CDec(dtTransData.Rows(i).Item("NoCustomer")), saleData)
                End If

                '-- Update Other Channel ---------------------
                isUseUValue = False
                ' In TotalSaleAmount rows, MappingAmountToUValue selects a C slot, and the value
                ' added is SalePriceVAT plus ServiceChargeVAT. Any such row sets isUseUValue,
                ' which turns off the payment VAT mapping below.
                ' Only the department rows of this receipt or day, by the same filter as the payments.
                aryDocDetailOrderData = dtOrderByDeptGrouping.Select(detailText)
                For j = 0 To aryDocDetailOrderData.Length - 1
                    Select Case aryDocDetailOrderData(j).Item("MappingAmountType")
                        ' NoOfCustomer rows add their Amount into the u slot numbered by
                        ' MappingAmountToUValue; rows of any other MappingAmountType are skipped.
                        Case ExportSaleTotalProductAmountTypeEnum.NoOfCustomer
                            UpdateValueToUValue(clsVariable, CInt(aryDocDetailOrderData(j).Item("MappingAmountToUValue")), CDec(aryDocDetailOrderData(j).Item("Amount")), saleData)

                        Case ExportSaleTotalProductAmountTypeEnum.TotalSaleAmount
                            vatAmount = CDec(aryDocDetailOrderData(j).Item("SalePriceVAT") + aryDocDetailOrderData(j).Item("ServiceChargeVAT"))
                            UpdateValueToCValue(clsVariable, CInt(aryDocDetailOrderData(j).Item("MappingAmountToUValue")), vatAmount, saleData)

                            isUseUValue = True
                    End Select
                Next

                '-- update payment for C Value Mapping and Not Config Department ---------------------------------
                If isUseUValue = False Then
                    ' Payment VAT is mapped only when no department row claimed the sale VAT, so
                    ' the VAT is placed in c slots by one route or the other for a given sale.
                    For j = 0 To aryDocDetailData.Length - 1
                        aryDocDetailOrderData = dtMappingPayment.Select("PayTypeID = " & aryDocDetailData(j).Item("PayTypeID"))
                        If aryDocDetailOrderData.Length = 0 Then
                            paytypeC = 0
                        Else
                            ' MappingPaymentVATToCValue picks the slot for this payment's VAT; no
                            ' mapping row gives 0 and the payment is skipped.
                            paytypeC = CInt(aryDocDetailOrderData(0).Item("MappingPaymentVATToCValue"))


                            ' When the payment row is marked as not calculating VAT and the
                            ' mapping's CalculateVATWhenPaymentNoVAT is 1, VAT is worked out from
                            ' the payment Amount and the transaction's VATPercent and written into
                            ' the row's PayPriceVAT, which is read just below.
                            If aryDocDetailData(j).Item("IsCalculateVAT") = SalePayDetailCalculateVATEnum.NoCalculateVAT And aryDocDetailOrderData(0).Item("CalculateVATWhenPaymentNoVAT") = 1 Then
                                vatAmount = pRoMiSeUtil.CalculateVATFor4Digit(CDec(aryDocDetailData(j).Item("Amount")), CDec(dtTransData.Rows(i).Item("VATPercent")), 4)
                                aryDocDetailData(j).Item("PayPriceVAT") = vatAmount
                            End If
                        End If

                        '-- Update Payment VAT To CValue
                        If paytypeC >= ExportPaymentChannelToCValueEnum.PaymentTypeToC2 Then
                            ' Adds the payment row's PayPriceVAT, either as stored or as computed
                            ' just above, into the chosen slot.
                            UpdateValueToCValue(clsVariable, paytypeC, CDec(aryDocDetailData(j).Item("PayPriceVAT")), saleData)
                        End If
                    Next
                End If


                ' Credentials are filled for every sale, including free bills that are skipped
                ' next.
                saleData.company_id = clsVariable.ConfigData.WS_CompanyID
                saleData.passkey = clsVariable.ConfigData.WS_PassKey

                ' With NotSendDataForFreeBill on, a receipt with zero pay price is skipped before
                ' the server time, send and log, so it gets no log row and no success record. Both
                ' sides are evaluated, so ReceiptPayPrice is read for every row.
                If clsVariable.ConfigData.NotSendDataForFreeBill = True And dtTransData.Rows(i).Item("ReceiptPayPrice") = 0 Then
                    detailText = "Skip Send Data For Transaction Is Free Bill."
                    WriteDataLogFile(clsVariable, detailText, "")
                    Continue For
                End If

                ' One server-clock reading feeds the payload stamp and the log row's time.
                Dim currentDateTime As DateTime = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.POSDBUtil, clsVariable.POSConn)
                CreateSecureKeyAndTimeStamp(clsVariable, currentDateTime, saleData.securekey, saleData.timestamp)

                Dim formatCurrentDateTime As String = pRoMiSeUtil.FormatDateTimeForMySQL(currentDateTime)

                ' Serialized after every field, including the slot values and the key, is set.
                jsonData = serializer.Serialize(saleData)
                exportResult = New TRCloudResult_Data
                ' isSendComplete is False only when the HTTP call throws.
                isSendComplete = SendExportDataListToTRCloudWebService(clsVariable, jsonData, clsVariable.ConfigData.WS_URL_Sale, exportResult, resultText)

                ' Only receipt mode writes a transaction log row; day payloads leave no log row
                ' and no success record.
                If clsVariable.ConfigData.Sale_Export1TransactionPerDay = 0 Then 'Not Group By All Day
                    '-- after save -> insert log and update export success transaction
                    detailText = "Insert TransactionLog"
                    WriteDataLogFile(clsVariable, detailText, "")

                    ExportTRCloudSQL.InsertExportTransactionLog(clsVariable.POSDBUtil, _
                                                                clsVariable.POSConn, _
                                                                CInt(dtTransData.Rows(i).Item("TransactionID")), _
                                                                CInt(dtTransData.Rows(i).Item("ComputerID")), _
                                                                formatCurrentDateTime, _
                                                                exportResult.success, _
                                                                exportResult.message)
                End If

                ' A success record is written only in receipt mode, with a completed call and a
                ' reply success of 1.
                If exportResult.success = 1 And isSendComplete Then
                    If clsVariable.ConfigData.Sale_Export1TransactionPerDay = 0 Then 'Not Group By All Day
                        ExportTRCloudSQL.InsertSuccessTransactionDocument(clsVariable.POSDBUtil, _
                                                                          clsVariable.POSConn, _
                                                                          CInt(dtTransData.Rows(i).Item("TransactionID")), _
                                                                          CInt(dtTransData.Rows(i).Item("ComputerID")), _
                                                                          ExportSaleTypeForExportSuccessEnum.Sale)
                    End If
                Else
                    ' A rejected or failed send stops the loop: resultText becomes the message
                    ' plus " : " and the problem when there is one, e.g. "X : Y", and later rows
                    ' are not sent.
                    resultText = exportResult.message
                    If exportResult.problem <> "" Then resultText &= " : " & exportResult.problem
                    Return False
                End If
            Next

        Catch ex As Exception
            ' An exception also stops the loop; rows already sent keep their log and success rows.
            resultText = ex.ToString
            WriteDataLogFile(clsVariable, "ExportTransactionDataToTRCloudProcess Failded : " & ex.ToString, " ")
            Return False
        End Try

        '-- End of Process  --------------------------
        WriteDataLogFile(clsVariable, "ExportTransactionDataToTRCloudProcess Success", " ")
        ' Reached only when every row was sent successfully or skipped as a free bill.
        resultText = ""
        Return True

    End Function

    ''' <summary>
    ''' Sends each prepaid refund as a credit note to WS_URL_PrepaidRefund. Each payload has one
    ''' "REFUND" line whose VAT is split out of the refund amount, type "cn", company_format "CN"
    ''' and the original receipt number. Each attempt is logged with a "PrepaidRefund : " prefix,
    ''' and the first rejected or failed reply stops the loop and returns False.
    ''' </summary>
    Friend Function ExportPrepaidRefundDataToTRCloudProcess(ByVal clsVariable As ClassGlobalVariable, ByVal shopID As Integer, ByVal dtRefundData As DataTable, ByRef resultText As String) As Boolean
        WriteDataLogFile(clsVariable, "ExportPrepaidRefundDataToTRCloudProcess Start", "")

        Dim i As Integer
        Dim productPricePerUnit, totalPrice, totalAmount, refundAmount, totalNet, grandTotal, totalVat, totalNetPrice, taxAmount As Decimal
        Dim invoiceNumber, originalInvoiceNumber As String
        Dim isUseUValue As Boolean = False

        Dim dtMappingPayment As DataTable
        dtMappingPayment = ExportTRCloudSQL.GetPaymentMappingAccountFormula(clsVariable.POSDBUtil, clsVariable.POSConn)

        Dim dtShopConfig As DataTable
        dtShopConfig = ExportTRCloudSQL.GetTRCloudShopConfig(clsVariable.POSDBUtil, clsVariable.POSConn, shopID)

        Dim departmentCode As String = ""
        Dim departmentCodeFrom As Integer
        Dim otherProductCValue, noCustomerUValue As Integer

        ' Without a shop configuration row the department comes from company_format; with one,
        ' FromShopConfig reads the configured code.
        If dtShopConfig.Rows.Count = 0 Then
            departmentCodeFrom = TRCloudConfig_Data.SALE_DEPARTMENTCODE_FROMRECEIPTHEADER
            noCustomerUValue = 0
            otherProductCValue = 0
        Else
            departmentCodeFrom = CInt(dtShopConfig.Rows(0).Item("ExportSale_DepartmentCodeFrom"))
            Select Case departmentCodeFrom
                Case ExportSaleDepartmentFromEnum.FromShopConfig
                    If IsDBNull(dtShopConfig.Rows(0).Item("ExportSale_DepartmentCode")) Then dtShopConfig.Rows(0).Item("ExportSale_DepartmentCode") = ""
                    departmentCode = CStr(dtShopConfig.Rows(0).Item("ExportSale_DepartmentCode"))
            End Select
            ' These CInt reads run before the Try block, so an exception here reaches the caller
            ' rather than being returned as False.
            otherProductCValue = CInt(dtShopConfig.Rows(0).Item("OtherProductToCValue"))
            noCustomerUValue = CInt(dtShopConfig.Rows(0).Item("NoCustomerToUValue"))
        End If

        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim jsonData, taxOption As String
        Dim saleData As TRCloudSale_Data
        Dim productData As ProductDetail_Data
        Dim detailText As String
        Dim exportResult As TRCloudResult_Data

        taxOption = "ex"

        Try
            For i = 0 To dtRefundData.Rows.Count - 1
                '-- set Date and Invoice number----------------------------
                If IsDBNull(dtRefundData.Rows(i).Item("DocumentTypeHeader")) Then dtRefundData.Rows(i).Item("DocumentTypeHeader") = ""
                ' Header-prefixed numbers for the log line; the payload uses plain numbers built
                ' further down.
                invoiceNumber = pRoMiSeUtil.GetReceiptHeader(CStr(dtRefundData.Rows(i).Item("DocumentTypeHeader")), CInt(dtRefundData.Rows(i).Item("ReceiptYear")), CInt(dtRefundData.Rows(i).Item("ReceiptMonth")), CStr(dtRefundData.Rows(i).Item("ReceiptID")))
                If IsDBNull(dtRefundData.Rows(i).Item("refDocumentTypeHeader")) Then dtRefundData.Rows(i).Item("refDocumentTypeHeader") = ""
                ' The original receipt is built from the Ref columns, with its own header null
                ' replaced in the caller's row.
                originalInvoiceNumber = pRoMiSeUtil.GetReceiptHeader(CStr(dtRefundData.Rows(i).Item("refDocumentTypeHeader")), CInt(dtRefundData.Rows(i).Item("RefReceiptYear")), CInt(dtRefundData.Rows(i).Item("RefReceiptMonth")), CStr(dtRefundData.Rows(i).Item("RefReceiptID")))

                '--Set Header Data ------------------------------------------
                saleData = New TRCloudSale_Data
                detailText = "Create Data For RefundID = " & dtRefundData.Rows(i).Item("RefundID") & ", RefundComputerID = " & dtRefundData.Rows(i).Item("RefundComputerID") & ", ReceiptNo = " & invoiceNumber & ", OriginalReceiptNo = " & originalInvoiceNumber
                WriteDataLogFile(clsVariable, detailText, "")

                ' Member nulls are replaced in the caller's row before the code and name are read.
                If IsDBNull(dtRefundData.Rows(i).Item("MemberCode")) Then dtRefundData.Rows(i).Item("MemberCode") = ""
                If IsDBNull(dtRefundData.Rows(i).Item("MemberFirstName")) Then dtRefundData.Rows(i).Item("MemberFirstName") = ""
                If IsDBNull(dtRefundData.Rows(i).Item("MemberLastName")) Then dtRefundData.Rows(i).Item("MemberLastName") = ""
                saleData.customer.title = CStr(dtRefundData.Rows(i).Item("MemberCode"))
                ' Two spaces join first and last name and Trim removes outer spaces only.
                saleData.customer.name = Trim(dtRefundData.Rows(i).Item("MemberFirstName") & "  " & dtRefundData.Rows(i).Item("MemberLastName"))
                saleData.customer.organization = ""
                saleData.customer.branch = ""
                saleData.customer.email = ""
                saleData.customer.telephone = ""
                saleData.customer.address = ""
                saleData.customer.tax_id = ""
                saleData.customer.identifier = "normal"
                saleData.customer.add_contact = True
                saleData.customer.update_contact = False
                saleData.customer.contact_id = "0"

                ' Accumulators are reset per refund; each payload has a single line, so the totals
                ' equal that line's values.
                totalPrice = 0 : productPricePerUnit = 0 : totalAmount = 0 : totalVat = 0 : grandTotal = 0 : totalNetPrice = 0 : taxAmount = 0

                productData = New ProductDetail_Data
                ' Every refund is sent as a line with id "REFUND" and name "Refund".
                productData.id = "REFUND"
                productData.product = "Refund"

                refundAmount = CDec(dtRefundData.Rows(i).Item("RefundAmount"))

                ' The before-VAT amount comes from the helper at four decimal positions and is
                ' then rounded by Format_Price; tax is the remainder, so before plus vat always
                ' equals the refund amount, e.g. if the helper gives 100.00 for 107.00 then tax is
                ' 7.00.
                totalNet = pRoMiSeUtil.CalculateProductPriceExcludeVATWithDecimalPosition(refundAmount, CDec(dtRefundData.Rows(i).Item("VATPercent")), 4)
                totalNet = CDec(Format(totalNet, clsVariable.ConfigData.Format_Price))
                taxAmount = refundAmount - totalNet

                productPricePerUnit = totalNet

                productData.price = CDec(Format(productPricePerUnit, clsVariable.ConfigData.Format_Price))
                ' Quantity is "1" and discount "0", so price and before are the same before-VAT
                ' amount.
                productData.quantity = "1"
                productData.discount = "0"
                ' VAT is sent as the plain CStr of the remainder, not through Format_Price.
                productData.vat = CStr(taxAmount)
                productData.before = totalNet
                productData.amount = refundAmount
                productData.acc_code = ""
                ' return is set to "n" on the refund line.
                productData.[return] = "n"

                saleData.product.Add(productData)

                totalPrice = totalPrice + 1
                totalAmount = totalAmount + 0
                totalNetPrice = totalNetPrice + totalNet
                totalVat = totalVat + taxAmount
                ' grandTotal equals totalNet plus taxAmount, which is refundAmount.
                grandTotal = grandTotal + (totalNet + taxAmount)

                detailText = "Refund AmountBeforeVAT = " & _
                                      Format(totalNetPrice, "0.##") & ", VAT = " & _
                                      Format(totalVat, "0.00") & ", RefundAmount = " & _
                                      Format(grandTotal, "0.00")
                WriteDataLogFile(clsVariable, detailText, "")

                saleData.dropbox = New List(Of String)
                ' Type "cn" is fixed here rather than taken from a payment mapping.
                saleData.type = "cn"

                saleData.issue_date = GetDateStringForExportTRCloud(CDate(dtRefundData.Rows(i).Item("RefundDate")))
                saleData.due_date = GetDateStringForExportTRCloud(CDate(dtRefundData.Rows(i).Item("RefundDate")))
                ' Issue, due and tax dates are all the refund date as yyyy-MM-dd.
                saleData.tax_date = GetDateStringForExportTRCloud(CDate(dtRefundData.Rows(i).Item("RefundDate")))

                saleData.company_format = "CN"
                ' Plain refund receipt number in invoice_no, plain original receipt number in
                ' original_invoice.
                invoiceNumber = pRoMiSeUtil.GetReceiptHeader("", CInt(dtRefundData.Rows(i).Item("ReceiptYear")), CInt(dtRefundData.Rows(i).Item("ReceiptMonth")), CStr(dtRefundData.Rows(i).Item("ReceiptID")))
                saleData.invoice_no = invoiceNumber
                originalInvoiceNumber = pRoMiSeUtil.GetReceiptHeader("", CInt(dtRefundData.Rows(i).Item("RefReceiptYear")), CInt(dtRefundData.Rows(i).Item("RefReceiptMonth")), CStr(dtRefundData.Rows(i).Item("RefReceiptID")))
                saleData.original_invoice = originalInvoiceNumber
                saleData.reference = ""
                saleData.invoice_note = ""
                saleData.discount = "0"
                ' Header tax, total and grand total are the single line's VAT, before-VAT amount
                ' and refund amount, rounded by Format_Price.
                saleData.tax = Format(totalVat, clsVariable.ConfigData.Format_Price)
                saleData.total = CDec(Format(totalNetPrice, clsVariable.ConfigData.Format_Price))
                saleData.grand_total = CDec(Format(grandTotal, clsVariable.ConfigData.Format_Price))
                saleData.tax_option = taxOption
                saleData.url = ""
                ' Status is always "New" for refunds, not a configured text.
                saleData.status = "New"
                saleData.salesman = ""

                ' Department follows the shop configuration only for the FromShopConfig source.
                Select Case departmentCodeFrom
                    Case ExportSaleDepartmentFromEnum.FromShopConfig
                        saleData.department = departmentCode
                    Case Else
                        saleData.department = saleData.company_format
                End Select
                saleData.project = ""
                saleData.quotation = ""
                saleData.bill = ""
                saleData.bill_note = ""
                saleData.receipt = ""
                saleData.documenttype = ""

                saleData.company_id = clsVariable.ConfigData.WS_CompanyID
                saleData.passkey = clsVariable.ConfigData.WS_PassKey

                Dim currentDateTime As DateTime
                Dim formatCurrentDateTime As String

                ' One server-clock reading feeds the stamp and the log row's time.
                currentDateTime = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.POSDBUtil, clsVariable.POSConn)
                CreateSecureKeyAndTimeStamp(clsVariable, currentDateTime, saleData.securekey, saleData.timestamp)

                formatCurrentDateTime = pRoMiSeUtil.FormatDateTimeForMySQL(currentDateTime)

                jsonData = serializer.Serialize(saleData)
                ' The JSON is logged with the passkey masked;
                ' SendExportDataListToTRCloudWebService logs it again, also masked.
                WriteDataLogFile(clsVariable, Replace(jsonData, clsVariable.ConfigData.WS_PassKey, "********"), "")

                exportResult = New TRCloudResult_Data
                Dim isSendComplete As Boolean = SendExportDataListToTRCloudWebService(clsVariable, jsonData, clsVariable.ConfigData.WS_URL_PrepaidRefund, exportResult, resultText)

                '-- after save -> insert log and update export success transaction
                detailText = "Insert TransactionLog"
                WriteDataLogFile(clsVariable, detailText, "")

                ' The refund's ID and computer ID fill the transaction log's key columns, and the
                ' message is prefixed "PrepaidRefund : ".
                ExportTRCloudSQL.InsertExportTransactionLog(clsVariable.POSDBUtil, _
                                                            clsVariable.POSConn, _
                                                            CInt(dtRefundData.Rows(i).Item("RefundID")), _
                                                            CInt(dtRefundData.Rows(i).Item("RefundComputerID")), _
                                                            formatCurrentDateTime, _
                                                            exportResult.success, _
                                                            "PrepaidRefund : " & exportResult.message)

                If exportResult.success = 1 And isSendComplete Then
                    ' The success record uses the PrepaidRefund type, keyed on the refund's IDs.
                    ExportTRCloudSQL.InsertSuccessTransactionDocument(clsVariable.POSDBUtil, _
                                                                      clsVariable.POSConn, _
                                                                      CInt(dtRefundData.Rows(i).Item("RefundID")), _
                                                                      CInt(dtRefundData.Rows(i).Item("RefundComputerID")), _
                                                                      ExportSaleTypeForExportSuccessEnum.PrepaidRefund)


                Else
                    ' A rejected or failed send stops the loop with the message and problem in
                    ' resultText; later refunds are not sent.
                    resultText = exportResult.message
                    If exportResult.problem <> "" Then resultText &= " : " & exportResult.problem
                    Return False
                End If
            Next


        Catch ex As Exception
            ' An exception ends the loop; refunds already sent keep their log and success rows.
            resultText = ex.ToString
            WriteDataLogFile(clsVariable, "ExportPrepaidRefundDataToTRCloudProcess Failded : " & ex.ToString, " ")
            Return False
        End Try

        '-- End of Process  --------------------------
        WriteDataLogFile(clsVariable, "ExportPrepaidRefundDataToTRCloudProcess Success", " ")
        ' Reached only when every refund was sent with success 1.
        resultText = ""
        Return True

    End Function

    ''' <summary>
    ''' Writes two outputs by reference into the payload: timeStamp, the whole seconds of
    ''' currentTime from the fixed origin, and secureKey, the lowercase hex MD5 of WS_EncryptHead,
    ''' "t" and that timestamp. The caller must call it after its last change to the time and before
    ''' serializing.
    ''' </summary>
    Friend Sub CreateSecureKeyAndTimeStamp(ByVal clsVariable As ClassGlobalVariable, ByVal currentTime As DateTime, ByRef secureKey As String, ByRef timeStamp As String)
        Dim currentUnixTime As Double = GetUnixTimestamp(currentTime)
        ' Format with "0" rounds to whole seconds, e.g. 90.6 seconds becomes "91".
        timeStamp = Format(currentUnixTime, "0")

        ' The hash input is the configured head, the letter t and the timestamp text, e.g. a
        ' timestamp of 90 gives head & "t90".
        Dim headName As String = clsVariable.ConfigData.WS_EncryptHead & "t" & timeStamp

        Dim md5 As MD5 = MD5.Create()
        ' The string is hashed as UTF-8 bytes, so non-ASCII text in the head changes the bytes
        ' hashed.
        Dim hashNameByte() As Byte = md5.ComputeHash(Encoding.UTF8.GetBytes(headName))

        ' The variable is reused as the output accumulator.
        headName = ""
        Dim i As Integer
        For i = 0 To hashNameByte.Length - 1
            ' Each byte becomes two lowercase hex digits, e.g. 10 becomes "0a" and 255 "ff", so
            ' the 16-byte digest yields a 32-character key.
            headName &= hashNameByte(i).ToString("x2")
        Next

        secureKey = headName
    End Sub

    Friend Function GetUnixTimestamp(ByVal dDateTime As DateTime) As Double
        ' Plain subtraction with no time zone conversion, so the clock reading is measured as
        ' given; a time 90 seconds after the origin gives 90.0, and an earlier time a negative
        ' value.
        Return (dDateTime - New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds
    End Function

    ''' <summary>
    ''' Adds a value, first rounded by Format_Price, into the u field chosen by uValue. Repeated
    ''' calls with the same slot accumulate, and a uValue matching none of the twenty enum cases
    ''' leaves the payload unchanged.
    ''' </summary>
    Friend Sub UpdateValueToUValue(ByVal clsVariable As ClassGlobalVariable, ByVal uValue As Integer, ByVal updateValue As Decimal, ByRef tData As TRCloudSale_Data)

        ' The value is rounded before adding, so every amount accumulates at the price format's
        ' precision.
        updateValue = CDec(Format(updateValue, clsVariable.ConfigData.Format_Price))
        Select Case uValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue1
                tData.u1 = tData.u1 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue2
                tData.u2 = tData.u2 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue3
                tData.u3 = tData.u3 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue4
                tData.u4 = tData.u4 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue5
                tData.u5 = tData.u5 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue6
                tData.u6 = tData.u6 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue7
                tData.u7 = tData.u7 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue8
                tData.u8 = tData.u8 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue9
                tData.u9 = tData.u9 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue10
                tData.u10 = tData.u10 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue11
                tData.u11 = tData.u11 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue12
                tData.u12 = tData.u12 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue13
                tData.u13 = tData.u13 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue14
                tData.u14 = tData.u14 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue15
                tData.u15 = tData.u15 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue16
                tData.u16 = tData.u16 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue17
                tData.u17 = tData.u17 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue18
                tData.u18 = tData.u18 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue19
                tData.u19 = tData.u19 + updateValue
            Case ExportPaymentChannelToUValueEnum.PayTypeToUValue20
                tData.u20 = tData.u20 + updateValue
        End Select

    End Sub

    ''' <summary>
    ''' Adds a value, first rounded by Format_Price, into the c field chosen by cValue. Payments,
    ''' other products, rounding and VAT all accumulate through it, and a cValue outside the twenty
    ''' enum cases changes nothing.
    ''' </summary>
    Friend Sub UpdateValueToCValue(ByVal clsVariable As ClassGlobalVariable, ByVal cValue As Integer, ByVal updateValue As Decimal, ByRef tData As TRCloudSale_Data)

        ' Rounding before the addition keeps each c slot a sum of already-rounded parts, e.g.
        ' -0.25 rounding and 12.50 of payments add to 12.25.
        updateValue = CDec(Format(updateValue, clsVariable.ConfigData.Format_Price))
        Select Case cValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC1
                tData.c1 = tData.c1 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC2
                tData.c2 = tData.c2 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC3
                tData.c3 = tData.c3 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC4
                tData.c4 = tData.c4 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC5
                tData.c5 = tData.c5 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC6
                tData.c6 = tData.c6 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC7
                tData.c7 = tData.c7 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC8
                tData.c8 = tData.c8 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC9
                tData.c9 = tData.c9 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC10
                tData.c10 = tData.c10 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC11
                tData.c11 = tData.c11 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC12
                tData.c12 = tData.c12 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC13
                tData.c13 = tData.c13 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC14
                tData.c14 = tData.c14 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC15
                tData.c15 = tData.c15 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC16
                tData.c16 = tData.c16 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC17
                tData.c17 = tData.c17 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC18
                tData.c18 = tData.c18 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC19
                tData.c19 = tData.c19 + updateValue
            Case ExportPaymentChannelToCValueEnum.PaymentTypeToC20
                tData.c20 = tData.c20 + updateValue
        End Select

    End Sub

    ''' <summary>
    ''' Formats only the date part as yyyy-MM-dd with the invariant culture, so the machine's
    ''' calendar and culture settings do not change the digits.
    ''' </summary>
    Friend Function GetDateStringForExportTRCloud(ByVal dDate As DateTime) As String
        Dim ciCulture As CultureInfo = CultureInfo.InvariantCulture
        Return dDate.ToString("yyyy-MM-dd", ciCulture)
    End Function

    ''' <summary>
    ''' Posts one JSON payload and parses the reply into trResult. It returns False only when the
    ''' HTTP call itself throws. Any reply, even one that is not JSON, returns True, so callers must
    ''' also check trResult.success = 1 before marking a record as sent. resultText is cleared on the
    ''' True path; on the False path it and trResult.message hold the error's message.
    ''' </summary>
    Friend Function SendExportDataListToTRCloudWebService(ByVal clsVariable As ClassGlobalVariable, _
                                                          ByVal jSonStringData As String, _
                                                          ByVal trCloudURL As String, _
                                                          ByRef trResult As TRCloudResult_Data, _
                                                          ByRef resultText As String) As Boolean
        ' The caller's result object is replaced at once, so a throw in the HTTP call still leaves
        ' a fresh object carrying the error message.
        trResult = New TRCloudResult_Data

        ' The body is sent form-encoded with the configured Origin header, and UTF-8 is used to
        ' encode it.
        Dim client As WebClient = New WebClient
        client.Headers("Content-type") = "application/x-www-form-urlencoded"
        client.Headers("Origin") = clsVariable.ConfigData.WS_Origin
        client.Encoding = Encoding.UTF8

        Dim strData, logText, result As String
        logText = "TRCloudURL : " & trCloudURL
        WriteDataLogFile(clsVariable, logText, "")

        ' Only the logged copy has the passkey masked; the request body carries the real value.
        logText = "JSonString : " & Replace(jSonStringData, clsVariable.ConfigData.WS_PassKey, "********")
        WriteDataLogFile(clsVariable, logText, "")

        ' The whole value is form-encoded, so an ampersand, plus or percent sign in a name or remark
        ' reaches the service unchanged.
        strData = "json=" & WebUtility.UrlEncode(jSonStringData)

        Try
            ' WebClient throws for network failures and for error HTTP status codes, and both take
            ' the False path here.
            result = client.UploadString(trCloudURL, "POST", strData)
        Catch ex As Exception
            result = ex.ToString
            WriteDataLogFile(clsVariable, result, "")
            ' Both the result and resultText get the short message; the full exception text goes
            ' only to the data log.
            trResult.message = ex.Message
            resultText = ex.Message
            Return False
        End Try


        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
        Try
            ' A reply that does not parse as the result type becomes success "0" with the raw
            ' reply as the message, so callers treat it as a rejection.
            trResult = serializer.Deserialize(Of TRCloudResult_Data)(result)
        Catch ex As Exception
            trResult = New TRCloudResult_Data
            trResult.success = "0"
            trResult.message = result
        End Try

        ' The problem text is appended to the log line only when the reply has one.
        logText = "Success : " & trResult.success & ", " & "Message : " & trResult.message
        If trResult.problem <> "" Then logText &= ", Problem : " & trResult.problem
        WriteDataLogFile(clsVariable, logText, "")
        ' Cleared because the call completed; whether the service accepted the payload is read
        ' from trResult.success by the caller.
        resultText = ""
        Return True

    End Function

End Module
