' Shared set-up: a cleared database with a few shops, products, pay types and document types, the
' web-service stand-in on 127.0.0.1, and helpers that add documents and sales.
Imports System.IO
Imports System.Web.Script.Serialization

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' All tests share one database and one local service, and OpenDb truncates every table, so the
''' assembly attribute above runs tests one at a time; otherwise one test would clear another's rows
''' mid-run.
''' </summary>
Public Module TestSupport
    Public Const CompanyID As String = "C001"
    Public Const PassKey As String = "pass-key"
    Public Const EncryptHead As String = "head"
    ''' <summary>
    ''' Shop 2 is the S01 level that every helper writes its rows for.
    ''' </summary>
    Public Const Shop As Integer = 2
    ''' <summary>
    ''' Receipt invoice numbers in the tests start with this day's two-digit year and month.
    ''' </summary>
    Public ReadOnly Day1 As Date = #3/5/2026#
    ''' <summary>
    ''' The port must match the 18931 passed to TRCloudService.Program.Start in OpenDb.
    ''' </summary>
    Public ReadOnly Service As String = "http://127.0.0.1:18931/"
    Public ReadOnly PayloadFolder As String = Path.Combine(Path.GetTempPath(), "trcloud-test-payloads")
    Public ReadOnly LogFolder As String = Path.Combine(Path.GetTempPath(), "trcloud-test-log")
    Public ReadOnly DB As New CDBUtil
    ''' <summary>
    ''' Kept for the whole process, so the service is started only once across all tests.
    ''' </summary>
    Private listener As Net.HttpListener

    ''' <summary>
    ''' Every table a test writes to must be listed here, or rows from an earlier test leak into the
    ''' next one.
    ''' </summary>
    Private ReadOnly Tables() As String = {"Property", "ProductLevel", "ProductGroup", "ProductDept", "Products", "Members", "DocumentType",
        "Vendors", "Document", "Materials", "DocDetail", "OrderTransaction", "OrderDetail", "PayType", "CreditCardType", "PayDetail",
        "Export_Sale_OrderDetail", "Export_Sale_PaymentDetail", "PrepaidCardInfo", "PrepaidCardRefundDetail",
        "ExportDataToTRCloud_ConfigSetting", "ExportDataToTRCloud_AccountFormula", "ExportDataToTRCloud_MappingPaymentForAccountFormula",
        "ExportDataToTRCloud_MappingProductDeptForAccountFormula", "ExportDataToTRCloud_ExportTransactionLog",
        "ExportDataToTRCloud_ExportDocumentLog", "ExportDataToTRCloud_SuccessTransactionDocument", "ExportDataToTRCloud_ConfigShopSetting"}

    ''' <summary>Opens the test database with every table cleared and the base rows and settings in place.</summary>
    Public Function OpenDb(Optional withSettings As Boolean = True) As MySqlConnection
        If listener Is Nothing Then listener = TRCloudService.Program.Start(18931, CompanyID, PassKey, EncryptHead, PayloadFolder)
        ' Files left by an earlier test are deleted, so Payloads and the empty-folder check see
        ' only this test's posts.
        For Each f As String In Directory.GetFiles(PayloadFolder)
            File.Delete(f)
        Next
        ' The connection string comes from the TRCLOUD_TEST_DB environment variable; the caller
        ' owns the open connection and closes it with Using.
        Dim conn As New MySqlConnection(Environment.GetEnvironmentVariable("TRCLOUD_TEST_DB"))
        conn.Open()
        ' TRUNCATE also restarts auto-increment counters, which lets tests expect new ids such as
        ' 1 and 2.
        For Each t As String In Tables
            Exec(conn, "TRUNCATE TABLE " & t)
        Next
        Exec(conn, "INSERT INTO Property VALUES (1)")
        ' S02 links to the MS menu level through MasterShopLink 5, which is how shop 3 lists
        ' department D20 of group 2.
        Exec(conn, "INSERT INTO ProductLevel(ProductLevelID, ProductLevelCode, ProductLevelName, IsShop, MasterShop, MasterShopLink) VALUES " &
                   "(1, 'HQ', 'Head office', 0, 0, 0), (2, 'S01', 'Shop One', 1, 0, 0), (3, 'S02', 'Shop Two', 1, 0, 5), (5, 'MS', 'Menu', 0, 5, 0)")
        Exec(conn, "INSERT INTO ProductGroup VALUES (1, 2, 'G1', 'Food', 0), (2, 5, 'G2', 'Menu food', 0)")
        Exec(conn, "INSERT INTO ProductDept VALUES (10, 1, 'D10', 'Noodles', 0), (11, 1, 'D11', 'Drinks', 0), (20, 2, 'D20', 'Menu noodles', 0)")
        Exec(conn, "INSERT INTO Products VALUES (100, 10, 'P100', 'Noodle soup', 30), (101, 11, 'P101', 'Tea', 12)")
        Exec(conn, "INSERT INTO Members VALUES (1, 'M001', 'Ann', 'Lee')")
        ' RC (8) heads sale receipts and RF (9) heads prepaid refunds, as the not-sent lists and
        ' payloads show.
        Exec(conn, "INSERT INTO DocumentType VALUES (1, 2, 0, 1, 'PO'), (2, 2, 0, 1, 'DR'), (3, 2, 0, 1, 'TR'), (4, 2, 0, 1, 'RO'), " &
                   "(10, 2, 0, 1, 'TS'), (8, 0, 1, 1, 'RC'), (9, 2, 0, 1, 'RF')")
        Exec(conn, "INSERT INTO Vendors VALUES (1, 'V001', 'Vendor & Co', 'v@example.com', '0200')")
        Exec(conn, "INSERT INTO Materials VALUES (500, 'MAT500', 'Flour'), (501, 'MAT501', 'Sugar')")
        Exec(conn, "INSERT INTO PayType VALUES (1, 'CASH', 'Cash', 'Cash', 0), (2, 'CC', 'Credit Card', 'Card', 0), (3, 'VC', 'Voucher', 'Voucher', 0)")
        Exec(conn, "INSERT INTO CreditCardType VALUES (1, 'VISA')")
        If withSettings Then
            ' Each URL is Service plus one path name, and Payloads filters stored posts by that
            ' same name.
            Exec(conn, "INSERT INTO ExportDataToTRCloud_ConfigSetting(ID, WebService_CompanyID, WebService_PassKey, WebService_EncryptHead, " &
                       "WebService_URL_PO, WebService_URL_Sale, WebService_URL_DRO, WebService_URL_Transfer, WebService_URL_ROTransfer, " &
                       "WebService_URL_TransferStock, WebService_URL_PrepaidRefund, DocumentTypeForExportToPO, DocumentTypeForExportToDRO, " &
                       "DocumentTypeForExportToTransfer, DocumentTypeForExportToROTransfer) VALUES (1, @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, '1', '2', '3', '4')",
                       CompanyID, PassKey, EncryptHead, Service & "po", Service & "sale", Service & "dro", Service & "transfer",
                       Service & "rotransfer", Service & "transferstock", Service & "refund")
        End If
        Return conn
    End Function

    Public Function NewExporter(conn As MySqlConnection) As POSExportDataToTRCloud.POSExportDataToTRCloud
        ' Each call builds a new exporter, so it reads the settings as they are now; a reused
        ' exporter needs RefreshTRCloudConfigData.
        Return New POSExportDataToTRCloud.POSExportDataToTRCloud(DB, conn, LogFolder)
    End Function

    Public Function Exec(conn As MySqlConnection, sql As String, ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Using cmd As New MySqlCommand(sql, conn)
            ' Values bind by position to @p0, @p1 and so on; a statement with no result set yields
            ' an empty table.
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Using adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Sets one column of the settings row.</summary>
    Public Sub Setting(conn As MySqlConnection, column As String, value As Object)
        ' The column name goes into the SQL text and the value is bound; with no WHERE every row
        ' is updated, which is the single row with ID 1, or none when OpenDb ran without settings.
        Exec(conn, "UPDATE ExportDataToTRCloud_ConfigSetting SET " & column & " = @p0", value)
    End Sub

    ''' <summary>The payloads that the service stand-in accepted at one path, oldest first.</summary>
    Public Function Payloads(pathName As String) As List(Of Dictionary(Of String, Object))
        Dim result As New List(Of Dictionary(Of String, Object))
        For Each f As String In Directory.GetFiles(PayloadFolder).OrderBy(Function(n) n)
            ' A stored file holds the request path on its first line and the JSON body after the
            ' first line feed; the split stops at two parts so the body stays whole.
            Dim lines() As String = File.ReadAllText(f).Split({vbLf}, 2, StringSplitOptions.None)
            If lines(0) = "/" & pathName Then result.Add(New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(lines(1)))
        Next
        Return result
    End Function

    ''' <summary>A document of shop 2 with one line per material: (materialID, amount, pricePerUnit, netPrice, tax).</summary>
    Public Sub AddDocument(conn As MySqlConnection, docID As Integer, docType As Integer, docDate As Date, ParamArray lines()() As Decimal)
        ' The document number equals docID, and shop, level and vendor are fixed at 2, 2 and 1.
        Exec(conn, "INSERT INTO Document(DocumentID, ShopID, ProductLevelID, DocumentTypeID, DocumentYear, DocumentMonth, DocumentNumber, " &
                   "DocumentDate, VendorID, Remark, InvoiceRef) VALUES (@p0, 2, 2, @p1, @p2, @p3, @p0, @p4, 1, 'remark', 'INV-1')",
                   docID, docType, docDate.Year, docDate.Month, docDate)
        For i As Integer = 0 To lines.Length - 1
            ' Detail ids restart at 1 for each document.
            Exec(conn, "INSERT INTO DocDetail(DocDetailID, DocumentID, ShopID, ProductID, ProductAmount, ProductPricePerUnit, ProductNetPrice, ProductTax) " &
                       "VALUES (@p0, @p1, 2, @p2, @p3, @p4, @p5, @p6)", i + 1, docID, lines(i)(0), lines(i)(1), lines(i)(2), lines(i)(3), lines(i)(4))
        Next
    End Sub

    ''' <summary>A closed sale of shop 2 on computer 1, receipt number transID, that was paid payPrice.</summary>
    Public Sub AddSale(conn As MySqlConnection, transID As Integer, saleDate As Date, payPrice As Decimal)
        ' The receipt number equals transID; member 1 is attached, and NoCustomer is 2, which the
        ' shop-slot test reads back in u3.
        Exec(conn, "INSERT INTO OrderTransaction(TransactionID, ComputerID, CloseComputerID, ShopID, SaleDate, ReceiptYear, ReceiptMonth, " &
                   "ReceiptID, MemberDiscountID, ReceiptPayPrice, NoCustomer) VALUES (@p0, 1, 1, 2, @p1, @p2, @p3, @p0, 1, @p4, 2)",
                   transID, saleDate, saleDate.Year, saleDate.Month, payPrice)
    End Sub

    ''' <summary>An order line with VAT-inclusive prices.</summary>
    Public Sub AddOrder(conn As MySqlConnection, transID As Integer, lineID As Integer, productID As Integer, amount As Decimal, retailPrice As Decimal, Optional discount As Decimal = 0, Optional serviceCharge As Decimal = 0)
        ' retailPrice is the line total, not a unit price: two soups are written as amount 2 and
        ' 214.
        Exec(conn, "INSERT INTO OrderDetail VALUES (@p0, @p1, 1, @p2, 2, @p3, @p4, @p5, @p6)", lineID, transID, productID, amount, retailPrice, discount, serviceCharge)
    End Sub

    Public Sub AddPay(conn As MySqlConnection, transID As Integer, payID As Integer, payTypeID As Integer, amount As Decimal, Optional isCalculateVAT As Integer = 1)
        ' Every payment carries card type 1, VISA, which shows in invoice_note only for the card
        ' pay type.
        Exec(conn, "INSERT INTO PayDetail(PayDetailID, TransactionID, ComputerID, PayTypeID, Amount, IsCalculateVAT, CreditCardType) VALUES (@p0, @p1, 1, @p2, @p3, @p4, 1)",
             payID, transID, payTypeID, amount, isCalculateVAT)
    End Sub

    ''' <summary>A sale of one 107 noodle soup paid in cash.</summary>
    Public Sub AddCashSale(conn As MySqlConnection, transID As Integer, saleDate As Date)
        ' 107 at 7% VAT is 100 before VAT and 7 tax.
        AddSale(conn, transID, saleDate, 107)
        AddOrder(conn, transID, 1, 100, 1, 107)
        AddPay(conn, transID, 1, 1, 107)
    End Sub

    ''' <summary>Sends sale 1 with ExportTransactionSaleData_OneTransaction and returns the payload that arrived.</summary>
    Public Function SendSale(conn As MySqlConnection) As Dictionary(Of String, Object)
        Dim resultText As String = ""
        Assert.True(NewExporter(conn).ExportTransactionSaleData_OneTransaction(1, 1, resultText), resultText)
        ' Payloads pile up during a test, so the last sale payload is the one just sent.
        Return Payloads("sale").Last()
    End Function

    Public Function Count(conn As MySqlConnection, table As String) As Integer
        ' The table argument is pasted after FROM, so a caller may append a WHERE clause.
        Return CInt(Exec(conn, "SELECT COUNT(*) FROM " & table).Rows(0)(0))
    End Function
End Module
