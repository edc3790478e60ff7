Imports System.IO
Public Class SaleTests
    ''' <summary>
    ''' JavaScriptSerializer turns the JSON product array into an ArrayList of dictionaries, so it
    ''' is cast back to typed rows for the asserts.
    ''' </summary>
    Private Shared Function Products(sale As Dictionary(Of String, Object)) As List(Of Dictionary(Of String, Object))
        Return CType(sale("product"), ArrayList).Cast(Of Dictionary(Of String, Object)).ToList()
    End Function

    <Fact>
    Public Sub OneReceiptArrivesWithVATPartsThatAddUpToThePayment()
        Using conn = OpenDb()
            AddSale(conn, 1, Day1, 160.5D)
            AddOrder(conn, 1, 1, 100, 1, 107)
            AddOrder(conn, 1, 2, 101, 1, 53.5D)
            AddPay(conn, 1, 1, 1, 160.5D)
            Dim sale = SendSale(conn)
            ' The invoice number is the receipt's two-digit year and month, a slash, and the
            ' receipt number padded to six digits; the customer title carries the member code, and
            ' invoice_note carries the pay type name.
            Assert.Equal({"2603/000001", "RC", "M001", "Ann  Lee", "Cash"}, {sale("invoice_no"), sale("company_format"), sale("customer")("title"), sale("customer")("name"), sale("invoice_note")})
            ' Both lines include 7% VAT: 107 + 53.5 = 160.5 splits into 150 and 10.5, and with the
            ' payment equal to the total nothing is left for c9.
            Assert.Equal({150D, 10.5D, 160.5D, 0D}, {CDec(sale("total")), CDec(sale("tax")), CDec(sale("grand_total")), CDec(sale("c9"))})
            ' Lines arrive under department codes here; with ExportSale_GroupProductBy set to 3,
            ' as further down, a line carries the product code instead.
            Assert.Equal({"D10", "D11"}, Products(sale).Select(Function(p) CStr(p("id"))))
            Assert.Equal(1, Count(conn, "ExportDataToTRCloud_SuccessTransactionDocument"))
            Assert.Equal("1", Exec(conn, "SELECT ExportStatus FROM ExportDataToTRCloud_ExportTransactionLog").Rows(0)(0).ToString())
        End Using
    End Sub

    <Fact>
    Public Sub ReceiptsOfARangeOrAListAreSentAndUnsentOnesOnlyOnce()
        Using conn = OpenDb()
            For t As Integer = 1 To 3
                AddCashSale(conn, t, Day1)
            Next
            AddCashSale(conn, 4, Day1.AddDays(1))
            Dim exporter = NewExporter(conn)
            Dim resultText As String = ""
            ' Receipts 1 and 2 go by id list with a matching array of computer ids; the not-sent
            ' run then sends only receipt 3, the repeat finds nothing, and the next day's range
            ' sends receipt 4.
            Assert.True(exporter.ExportTransactionSaleData_MultipleTransactionInShop(Shop, {1, 2}, {1, 1}, Day1, Day1, resultText), resultText)
            Assert.True(exporter.ExportTransactionSaleData_NotSendDataToTRCloud(Shop, Day1, Day1, resultText), resultText)
            Assert.True(exporter.ExportTransactionSaleData_NotSendDataToTRCloud(Shop, Day1, Day1, resultText), resultText)
            Assert.True(exporter.ExportTransactionSaleData_AllDay(Day1.AddDays(1), Day1.AddDays(1), Shop, resultText), resultText)
            Assert.Equal({"2603/000001", "2603/000002", "2603/000003", "2603/000004"}, Payloads("sale").Select(Function(s) CStr(s("invoice_no"))))
            Assert.Equal(4, Count(conn, "ExportDataToTRCloud_SuccessTransactionDocument"))
        End Using
    End Sub

    <Fact>
    Public Sub OneBillPerDaySendsEachUnsentDayOfTheShop()
        Using conn = OpenDb()
            ' With one bill per day, receipts 1 and 2 share a day and go as one bill of 214; the
            ' day of receipt 4 is skipped because that receipt is already marked sent.
            Setting(conn, "ExportSaleOneTransactionPerDay", 1)
            AddCashSale(conn, 1, Day1)
            AddCashSale(conn, 2, Day1)
            AddCashSale(conn, 3, Day1.AddDays(1))
            AddCashSale(conn, 4, Day1.AddDays(2))
            AddCashSale(conn, 5, Day1.AddDays(3))
            ' The day between two runs was sent already, so the days around it are sent as two runs.
            Exec(conn, "INSERT INTO ExportDataToTRCloud_SuccessTransactionDocument VALUES (4, 1, 1)")
            Dim resultText As String = ""
            Assert.True(NewExporter(conn).ExportTransactionSaleData_NotSendDataToTRCloud_1BillFor1Day(Shop, Day1, Day1.AddDays(3), resultText), resultText)
            Dim days = Payloads("sale")
            ' A day bill is numbered by its sale day and the shop code and carries no customer
            ' name.
            Assert.Equal({"2026-03-05_S01", "2026-03-06_S01", "2026-03-08_S01"}, days.Select(Function(s) CStr(s("invoice_no"))))
            Assert.Equal({214D, 107D, 107D}, days.Select(Function(s) CDec(s("grand_total"))))
            Assert.Equal({"invoice", "", "Cash"}, {days(0)("company_format"), days(0)("customer")("name"), days(0)("invoice_note")})
        End Using
    End Sub

    <Fact>
    Public Sub ProductCostGoesWithEachProductOrAsTheFixedText()
        Using conn = OpenDb()
            ' Grouping mode 3 gives one line per product, and the cost of 60 is the 30 stored for
            ' product 100 times the 2 sold.
            Setting(conn, "ExportSale_GroupProductBy", 3)
            Setting(conn, "ExportSaleIncludeProductCost", 1)
            AddSale(conn, 1, Day1, 214)
            AddOrder(conn, 1, 1, 100, 2, 214)
            AddPay(conn, 1, 1, 1, 214)
            Dim exporter = NewExporter(conn)
            Dim resultText As String = ""
            Assert.True(exporter.ExportTransactionSaleData_AllDay(Day1, Day1, Shop, resultText), resultText)
            Dim product = Products(Payloads("sale").Single()).Single()
            Assert.Equal("P100", product("id"))
            Assert.Equal(60D, CDec(product("cost")))
            ' Count accepts a WHERE clause after the table name; this checks that the cost lookup
            ' leaves no ProductCostForTRCloud table behind.
            Assert.Equal(0, Count(conn, "information_schema.TABLES WHERE TABLE_NAME = 'ProductCostForTRCloud'"))
            Assert.True(exporter.ExportTransactionSaleData_MultipleTransactionInShop(Shop, {1}, {1}, Day1, Day1, resultText), resultText)
            Assert.Equal(60D, CDec(Products(Payloads("sale").Last()).Single()("cost")))

            Setting(conn, "ExportSaleIncludeProductCost", 0)
            Setting(conn, "ExportSaleProductCostText", "N/A")
            ' The exporter is reused, so it must reload settings before the cost turns into the
            ' fixed text.
            exporter.RefreshTRCloudConfigData()
            Assert.True(exporter.ExportTransactionSaleData_AllDay(Day1, Day1, Shop, resultText), resultText)
            Assert.Equal("N/A", Products(Payloads("sale").Last()).Single()("cost"))
        End Using
    End Sub

    <Fact>
    Public Sub DiscountGoesOnEachLineOrOnTheHeader()
        Using conn = OpenDb()
            AddSale(conn, 1, Day1, 192.6D)
            ' The 21.4 discount includes VAT: on the line it is sent as 20, leaving 180 before VAT
            ' and 12.6 VAT on the 192.6 paid.
            AddOrder(conn, 1, 1, 100, 2, 214, discount:=21.4D)
            AddPay(conn, 1, 1, 1, 192.6D)
            Dim sale = SendSale(conn)
            Dim line = Products(sale).Single()
            Assert.Equal({"20", "12.6", "180", "0"}, {line("discount"), line("vat"), CDec(line("before")).ToString(), sale("discount")})
            Setting(conn, "ExportDiscountToEachItem", 0)
            sale = SendSale(conn)
            line = Products(sale).Single()
            ' With ExportDiscountToEachItem 0, the line keeps its full 200 and 14 VAT and the
            ' header takes the 20 discount, yet the header totals stay 180, 12.6 and 192.6.
            Assert.Equal({"0", "14", "200", "20"}, {line("discount"), line("vat"), CDec(line("before")).ToString(), sale("discount")})
            Assert.Equal({180D, 12.6D, 192.6D}, {CDec(sale("total")), CDec(sale("tax")), CDec(sale("grand_total"))})
        End Using
    End Sub

    <Fact>
    Public Sub ServiceChargeGoesToC1OrToAProductLine()
        Using conn = OpenDb()
            AddSale(conn, 1, Day1, 117.7D)
            AddOrder(conn, 1, 1, 100, 1, 107, serviceCharge:=10.7D)
            AddPay(conn, 1, 1, 1, 117.7D)
            Dim sale = SendSale(conn)
            ' The 10.7 service charge goes to c1 as 10 without VAT; its 0.7 VAT is inside the 7.7
            ' tax and it adds to the 110 total.
            Assert.Equal({10D, 110D, 7.7D, 117.7D}, {CDec(sale("c1")), CDec(sale("total")), CDec(sale("tax")), CDec(sale("grand_total"))})
            Assert.Single(Products(sale))
            Setting(conn, "ConvertServiceChargeToProduct", 1)
            Setting(conn, "ServiceChargeProductCode", "SC")
            ' SendSale builds a new exporter, so both settings apply without a refresh; the charge
            ' becomes a second line coded SC, c1 drops to 0, and the grand total is unchanged.
            sale = SendSale(conn)
            Dim line = Products(sale)(1)
            Assert.Equal({"SC", "0.7", "10", "10.7"}, {line("id"), line("vat"), CDec(line("before")).ToString(), CDec(line("amount")).ToString()})
            Assert.Equal({0D, 117.7D}, {CDec(sale("c1")), CDec(sale("grand_total"))})
        End Using
    End Sub

    <Fact>
    Public Sub PaymentsGoToTheirCValuesWithTheirVATAndTheRestToC9()
        Using conn = OpenDb()
            Dim accountID = ExportTRCloudSQL.InsertAccountFormula(DB, conn, Nothing, "CASHSALE", "Cash sale")
            ' Pay type 1 goes to c3 with its VAT in c4, and pay type 3 goes to c5 with c6; pay
            ' type 2, the card, is left unmapped.
            ExportTRCloudSQL.InsertMappingAccountFormula(DB, conn, Nothing, 1, accountID, 3, 4, 0)
            ExportTRCloudSQL.InsertMappingAccountFormula(DB, conn, Nothing, 3, accountID, 5, 6, 1)
            AddSale(conn, 1, Day1, 107.25D)
            AddOrder(conn, 1, 1, 100, 1, 107)
            AddPay(conn, 1, 1, 1, 50)
            AddPay(conn, 1, 2, 2, 50)
            AddPay(conn, 1, 3, 3, 7.25D, isCalculateVAT:=0)
            Dim sale = SendSale(conn)
            Assert.Equal({"CASHSALE", "Cash,VISA,Voucher"}, {sale("type"), sale("invoice_note")})
            ' The sale type is the mapped formula code, and the card is named by its card type,
            ' VISA. c4 is the 3.27 VAT inside 50, c6 the 0.47 inside 7.25, and c9 is -0.25: 107
            ' ordered less 107.25 paid.
            Assert.Equal({50D, 3.27D, 7.25D, 0.47D, -0.25D, 0D}, {"c3", "c4", "c5", "c6", "c9", "c2"}.Select(Function(c) CDec(sale(c))))
        End Using
    End Sub

    <Fact>
    Public Sub FreeBillIsNotSentWhenTheSettingSaysSo()
        Using conn = OpenDb()
            Setting(conn, "NotSendDataForFreeBill", 1)
            AddSale(conn, 1, Day1, 0)
            AddOrder(conn, 1, 1, 100, 1, 0)
            Dim resultText As String = ""
            ' The call still reports success, but the zero-priced receipt is neither sent, logged
            ' nor marked.
            Assert.True(NewExporter(conn).ExportTransactionSaleData_OneTransaction(1, 1, resultText), resultText)
            Assert.Empty(Payloads("sale"))
            Assert.Equal(0, Count(conn, "ExportDataToTRCloud_ExportTransactionLog"))
            Assert.Equal(0, Count(conn, "ExportDataToTRCloud_SuccessTransactionDocument"))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedOrUnsentPayloadIsLoggedAndNotMarked()
        Using conn = OpenDb()
            Setting(conn, "WebService_PassKey", "wrong")
            AddCashSale(conn, 1, Day1)
            AddDocument(conn, 1, 1, Day1, New Decimal() {500, 1, 100, 100, 7})
            Dim exporter = NewExporter(conn)
            Dim resultText As String = ""
            ' A refused passkey makes the call return False with the service's message and logs
            ' status 0 with the note.
            Assert.False(exporter.ExportTransactionSaleData_OneTransaction(1, 1, resultText))
            Assert.Equal("Access denied : passkey does not match", resultText)
            Assert.Equal({"0", "Access denied"}, Exec(conn, "SELECT ExportStatus, ExportNote FROM ExportDataToTRCloud_ExportTransactionLog").Rows(0).ItemArray.Select(Function(v) v.ToString()))

            Setting(conn, "WebService_PassKey", PassKey)
            Setting(conn, "WebService_EncryptHead", "other")
            exporter.RefreshTRCloudConfigData()
            ' For purchase orders a refusal still returns True; only the document log row with
            ' status 0 shows it.
            Assert.True(exporter.ExportPOData_AllDay(Day1, Day1, Shop, resultText))
            Assert.Equal({"0", "Access denied"}, Exec(conn, "SELECT ExportStatus, ExportNote FROM ExportDataToTRCloud_ExportDocumentLog").Rows(0).ItemArray.Select(Function(v) v.ToString()))

            Setting(conn, "WebService_URL_Sale", "http://127.0.0.1:9/sale")
            exporter.RefreshTRCloudConfigData()
            ' When the service cannot be reached nothing is marked sent, and the empty folder
            ' shows that none of the refused calls above stored a payload either.
            Assert.False(exporter.ExportTransactionSaleData_OneTransaction(1, 1, resultText))
            Assert.Equal(0, Count(conn, "ExportDataToTRCloud_SuccessTransactionDocument"))
            Assert.Empty(Directory.GetFiles(PayloadFolder))
        End Using
    End Sub
End Class
