' Exposes the POS export entry points for TR Cloud, all of them working through one
' ClassGlobalVariable built in the constructor from the caller's database helper, connection and
' log folder. The five document kinds only forward to shared helpers with their
' ExportDataDocumentTypeEnum value. Sale transactions and prepaid refunds are read here into
' DataTables and then handed to their export process functions. Each kind can be exported for a
' date range, for single records, or for records still waiting to be sent. Every export entry
' point reports through a Boolean plus a ByRef resultText.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient

Public Class POSExportDataToTRCloud


    ''' <summary>
    ''' Created once per instance, so the connection, log path and cached settings are shared by
    ''' every call on this object.
    ''' </summary>
    Private clsVariable As ClassGlobalVariable

    ''' <summary>
    ''' ClassGlobalVariable runs the property and settings queries straight away, so the connection
    ''' must be usable when this object is built.
    ''' </summary>
    Public Sub New(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, logPath As String)
        clsVariable = New ClassGlobalVariable(dbUtil, conn, logPath)
    End Sub

#Region "Prepare Data for Export Process"

    ''' <summary>
    ''' The fifteen wrappers in this region differ only in the document type they pass. The AllDay
    ''' forms take the dates before the shop, while the NotSendDataToTRCloud forms take the shop
    ''' first, so check the argument order when calling them.
    ''' </summary>
    Public Function ExportPOData_AllDay(ByVal startDate As Date, ByVal endDate As Date, ByVal shopID As Integer, ByRef resultText As String) As Boolean
        Return ExportDocumentData_AllDay(clsVariable, ExportDataDocumentTypeEnum.PO, startDate, endDate, shopID, resultText)
    End Function
    Public Function ExportPOData_OneDocument(ByVal docID As Integer, ByVal docShopID As Integer, ByRef resultText As String) As Boolean
        Return ExportDocumentData_OneDocument(clsVariable, ExportDataDocumentTypeEnum.PO, docID, docShopID, resultText)
    End Function
    Public Function ExportPOData_NotSendDataToTRCloud(ByVal shopID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByRef resultText As String) As Boolean
        Return ExportDocumentData_NotSendDataToTRCloud(clsVariable, ExportDataDocumentTypeEnum.PO, shopID, startDate, endDate, resultText)
    End Function


    Public Function ExportDROData_AllDay(ByVal startDate As Date, ByVal endDate As Date, ByVal shopID As Integer, ByRef resultText As String) As Boolean
        Return ExportDocumentData_AllDay(clsVariable, ExportDataDocumentTypeEnum.DRO, startDate, endDate, shopID, resultText)
    End Function
    Public Function ExportDROData_OneDocument(ByVal docID As Integer, ByVal docShopID As Integer, ByRef resultText As String) As Boolean
        Return ExportDocumentData_OneDocument(clsVariable, ExportDataDocumentTypeEnum.DRO, docID, docShopID, resultText)
    End Function
    Public Function ExportDROData_NotSendDataToTRCloud(ByVal shopID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByRef resultText As String) As Boolean
        Return ExportDocumentData_NotSendDataToTRCloud(clsVariable, ExportDataDocumentTypeEnum.DRO, shopID, startDate, endDate, resultText)
    End Function


    Public Function ExportTransferData_AllDay(ByVal startDate As Date, ByVal endDate As Date, ByVal shopID As Integer, ByRef resultText As String) As Boolean
        Return ExportDocumentData_AllDay(clsVariable, ExportDataDocumentTypeEnum.Transfer, startDate, endDate, shopID, resultText)
    End Function
    Public Function ExportTransferData_OneDocument(ByVal docID As Integer, ByVal docShopID As Integer, ByRef resultText As String) As Boolean
        Return ExportDocumentData_OneDocument(clsVariable, ExportDataDocumentTypeEnum.Transfer, docID, docShopID, resultText)
    End Function
    Public Function ExportTransferData_NotSendDataToTRCloud(ByVal shopID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByRef resultText As String) As Boolean
        Return ExportDocumentData_NotSendDataToTRCloud(clsVariable, ExportDataDocumentTypeEnum.Transfer, shopID, startDate, endDate, resultText)
    End Function

    Public Function ExportROTransferData_AllDay(ByVal startDate As Date, ByVal endDate As Date, ByVal shopID As Integer, ByRef resultText As String) As Boolean
        Return ExportDocumentData_AllDay(clsVariable, ExportDataDocumentTypeEnum.ROTransfer, startDate, endDate, shopID, resultText)
    End Function
    Public Function ExportROTransferData_OneDocument(ByVal docID As Integer, ByVal docShopID As Integer, ByRef resultText As String) As Boolean
        Return ExportDocumentData_OneDocument(clsVariable, ExportDataDocumentTypeEnum.ROTransfer, docID, docShopID, resultText)
    End Function
    Public Function ExportROTransferData_NotSendDataToTRCloud(ByVal shopID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByRef resultText As String) As Boolean
        Return ExportDocumentData_NotSendDataToTRCloud(clsVariable, ExportDataDocumentTypeEnum.ROTransfer, shopID, startDate, endDate, resultText)
    End Function

    Public Function ExportTransferStockData_AllDay(ByVal startDate As Date, ByVal endDate As Date, ByVal shopID As Integer, ByRef resultText As String) As Boolean
        Return ExportDocumentData_AllDay(clsVariable, ExportDataDocumentTypeEnum.TransferStock, startDate, endDate, shopID, resultText)
    End Function
    Public Function ExportTransferStockData_OneDocument(ByVal docID As Integer, ByVal docShopID As Integer, ByRef resultText As String) As Boolean
        Return ExportDocumentData_OneDocument(clsVariable, ExportDataDocumentTypeEnum.TransferStock, docID, docShopID, resultText)
    End Function
    Public Function ExportTransferStockData_NotSendDataToTRCloud(ByVal shopID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByRef resultText As String) As Boolean
        Return ExportDocumentData_NotSendDataToTRCloud(clsVariable, ExportDataDocumentTypeEnum.TransferStock, shopID, startDate, endDate, resultText)
    End Function
#End Region

#Region "Sale Transaction Data Export"
    ''' <summary>
    ''' Prepares the summary data for the shop and range, reads the sale, order, payment,
    ''' other-product and department-mapping data, adds product cost when the settings ask for it,
    ''' and exports everything in one call to the export process.
    ''' </summary>
    Public Function ExportTransactionSaleData_AllDay(ByVal startDate As Date, ByVal endDate As Date, ByVal shopID As Integer, ByRef resultText As String) As Boolean
        Dim startDate_MySQL As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDate)
        Dim endDate_MySQL As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDate)

        Dim saleReportTypeID As String = "19"
        PreGenDataSQL.PreGenSQL.PrepareSummaryDataForCreateSaleReport(clsVariable.POSDBUtil, clsVariable.POSConn, 2, saleReportTypeID, shopID, startDate_MySQL, endDate_MySQL)

        Dim dtOrderData As New DataTable
        Dim dtPaymentData As New DataTable
        Dim dtOtherProductData As New DataTable
        Dim dtProductCost As DataTable
        Dim dtOrderByDeptMapping As New DataTable

        Dim dtSaleSummary As DataTable
        ' The four empty tables are passed into the query and then on to the export process.
        ' DataTable is a reference type, so any rows the query adds to them reach that process.
        ' Product grouping and the one-transaction-per-day choice come from the settings cached at
        ' construction or at the last refresh.
        dtSaleSummary = ExportTRCloudSQL.GetExportTransctionAndOrderDetailAndPaymentData(clsVariable.POSDBUtil, clsVariable.POSConn, shopID, startDate_MySQL, endDate_MySQL, clsVariable.ConfigData.Sale_GroupProductBy, clsVariable.ConfigData.Sale_Export1TransactionPerDay, dtOrderData, dtPaymentData, dtOtherProductData, dtOrderByDeptMapping)

        ' Product cost is only queried for the FIFO/LIFO setting. Any other setting passes an
        ' empty table.
        If clsVariable.ConfigData.Sale_ExportProductCost = ExportProductCostTypeEnum.ProductCostTypeFIFOLIFO Then
            Dim selectedMonth As Integer = endDate.Month
            Dim selectedYear As Integer = endDate.Year
            ' The upper bound is the day after endDate, while month and year still come from
            ' endDate itself. For example, an end date on the 31st gives a check date on the 1st
            ' of the next month, but selectedMonth stays the earlier month.
            Dim checkDate_MySQL As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDate.AddDays(1))

            dtProductCost = ExportTRCloudSQL.GetProductCost(clsVariable.POSDBUtil, clsVariable.POSConn, shopID, selectedMonth, selectedYear, startDate_MySQL, checkDate_MySQL)
        Else
            dtProductCost = New DataTable
        End If

        Return ExportTransactionDataToTRCloudProcess(clsVariable, shopID, dtSaleSummary, dtOrderData, dtPaymentData, dtOtherProductData, dtOrderByDeptMapping, dtProductCost, resultText)

    End Function
    ''' <summary>
    ''' Unlike the loop in ExportTransactionSaleData_MultipleTransactionInShop, this passes True as
    ''' the flag and always uses an empty cost table, whatever the cost setting is.
    ''' </summary>
    Public Function ExportTransactionSaleData_OneTransaction(ByVal transID As Integer, ByVal transComID As Integer, ByRef resultText As String) As Boolean
        Dim dtProductCost As New DataTable

        Return ExportTransactionSaleData_SpecificTransactionProcess(clsVariable, transID, transComID, dtProductCost, True, resultText)
    End Function
    ''' <summary>
    ''' transID and transComID are parallel arrays, and transComID must be at least as long as
    ''' transID. Product cost is loaded once for the whole range, up to the day after toSaleDate, so
    ''' the whole of toSaleDate is covered.
    ''' </summary>
    Public Function ExportTransactionSaleData_MultipleTransactionInShop(ByVal shopID As Integer, transID() As Integer, ByVal transComID() As Integer, ByVal fromSaleDate As Date, ByVal toSaleDate As Date, ByRef resultText As String) As Boolean
        Dim dtProductCost As DataTable
        If clsVariable.ConfigData.Sale_ExportProductCost = ExportProductCostTypeEnum.ProductCostTypeFIFOLIFO Then
            Dim selectedMonth As Integer = toSaleDate.Month
            Dim selectedYear As Integer = toSaleDate.Year

            dtProductCost = ExportTRCloudSQL.GetProductCost(clsVariable.POSDBUtil, clsVariable.POSConn, shopID, selectedMonth, selectedYear, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(fromSaleDate), pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(toSaleDate.AddDays(1)))
        Else
            dtProductCost = New DataTable
        End If

        ' Because resultText is cleared first, an empty transID array returns True with empty
        ' text. The loop stops at the first failure and prefixes that pair of ids to the message,
        ' and transactions earlier in the array stay exported.
        resultText = ""
        For i As Integer = 0 To transID.Length - 1
            If ExportTransactionSaleData_SpecificTransactionProcess(clsVariable, transID(i), transComID(i), dtProductCost, False, resultText) = False Then
                resultText = "TransactionID = " & transID(i) & ", ComputerID = " & transComID(i) & " : " & resultText
                Return False
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Handles each unsent transaction on its own: it recalculates the transaction's export data,
    ''' reads it back, loads product cost for its sale dates and exports it. A failure sets result
    ''' to False but the loop carries on, and the export step still runs after a failed
    ''' recalculation.
    ''' </summary>
    Public Function ExportTransactionSaleData_NotSendDataToTRCloud(ByVal shopID As Integer, ByVal startSaleDate As Date, ByVal endSaleDate As Date, ByRef resultText As String) As Boolean
        Dim startSaleDate_MySQL As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startSaleDate)
        Dim endSaleDate_MySQL As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endSaleDate)

        Dim result As Boolean = True

        Dim dtTrans As DataTable = ExportTRCloudSQL.GetTransactionNotSendToTRCloud(clsVariable.POSDBUtil, clsVariable.POSConn, shopID, startSaleDate_MySQL, endSaleDate_MySQL, clsVariable.ConfigData.NotSendDataForFreeBill, True)

        If dtTrans.Rows.Count > 0 Then
            ' The detail is empty, so WriteDataLogFile writes only the header line, with no
            ' separator.
            WriteDataLogFile(clsVariable, "There is " & dtTrans.Rows.Count & " transaction(s) wait for sending to TR Cloud.", "")
        End If

        For i As Integer = 0 To dtTrans.Rows.Count - 1
            ' resultText is shared by every step and every transaction, so a later call can
            ' overwrite an earlier failure message. Only result keeps the fact that something
            ' failed.
            If POSCalculateDataForExport.POSCalculateDataForExport.CalculateDataForExportForOneTransaction(clsVariable.POSDBUtil, clsVariable.POSConn, CInt(dtTrans.Rows(i)("TransactionID")), CInt(dtTrans.Rows(i)("ComputerID")), False, resultText) = False Then
                resultText = "CalculateDataForExportForTransactioNotSendToTRCloud Failed : " & resultText
                result = False
            End If


            ' These tables are created fresh on each pass so that rows from the previous
            ' transaction are not carried into this one.
            Dim dtOrderData As New DataTable
            Dim dtPaymentData As New DataTable
            Dim dtOtherProductData As New DataTable
            Dim dtProductCost As DataTable
            Dim dtOrderByDeptMapping As New DataTable

            Dim dtSaleSummary As DataTable = ExportTRCloudSQL.GetExportTransctionAndOrderDetailAndPaymentData_OneTransaction(clsVariable.POSDBUtil, clsVariable.POSConn, CInt(dtTrans.Rows(i)("TransactionID")), CInt(dtTrans.Rows(i)("ComputerID")), clsVariable.ConfigData.Sale_GroupProductBy, dtOrderData, dtPaymentData, dtOtherProductData, dtOrderByDeptMapping)

            If clsVariable.ConfigData.Sale_ExportProductCost = ExportProductCostTypeEnum.ProductCostTypeFIFOLIFO Then
                'extract sale summary per day for condition on dtProductCost
                If dtSaleSummary.Rows.Count > 0 Then
                    ' The cost range runs from the first row's SaleDate to the day after the last
                    ' row's SaleDate, and month and year come from the last row. When the
                    ' transaction has a single sale date, both ends use that date.
                    Dim fromDate As Date = CDate(dtSaleSummary.Rows(0)("SaleDate"))
                    Dim toDate As Date = CDate(dtSaleSummary.Rows(dtSaleSummary.Rows.Count - 1)("SaleDate"))

                    Dim selectedMonth As Integer = toDate.Month
                    Dim selectedYear As Integer = toDate.Year

                    dtProductCost = ExportTRCloudSQL.GetProductCost(clsVariable.POSDBUtil, clsVariable.POSConn, shopID, selectedMonth, selectedYear, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(fromDate), pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(toDate.AddDays(1)))
                Else
                    ' A transaction that returns no summary rows gets an empty cost table and is
                    ' still passed to the export step.
                    dtProductCost = New DataTable
                End If
            Else
                dtProductCost = New DataTable
            End If

            ' The shopID argument, not a shop read from the transaction row, is used for the cost
            ' lookup and the export of every transaction.
            If ExportTransactionDataToTRCloudProcess(clsVariable, shopID, dtSaleSummary, dtOrderData, dtPaymentData, dtOtherProductData, dtOrderByDeptMapping, dtProductCost, resultText) = False Then
                resultText = "CalculateDataForExportForTransactionNotSendToTRCloud Failed : " & resultText
                result = False
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Splits the unsent sale dates into runs of consecutive days for one shop, and exports each
    ''' run through ExportTransactionSaleData_AllDay. A failed run sets result to False, but the
    ''' later runs are still exported.
    ''' </summary>
    Public Function ExportTransactionSaleData_NotSendDataToTRCloud_1BillFor1Day(ByVal shopID As Integer, ByVal startSaleDate As Date, ByVal endSaleDate As Date, ByRef resultText As String) As Boolean
        Dim result As Boolean = True

        Dim startSaleDate_MySQL As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startSaleDate)
        Dim endSaleDate_MySQL As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endSaleDate)

        Dim dtTrans As DataTable = ExportTRCloudSQL.GetSaleDateForTransactionNotSendToTRCloud(clsVariable.POSDBUtil, clsVariable.POSConn, shopID, startSaleDate_MySQL, endSaleDate_MySQL, clsVariable.ConfigData.NotSendDataForFreeBill)

        If dtTrans.Rows.Count > 0 Then
            Dim runSaleDate As Date = CDate(dtTrans.Rows(0)("SaleDate"))
            Dim fromSaleDate As Date = runSaleDate
            Dim runShopID As Integer = dtTrans.Rows(0)("ShopID")
            Dim toSaleDate As Date

            Dim newGroup As Boolean
            ' The loop runs one step past the last row so that the final pass can export the group
            ' still open. At i = 0 no group is flushed, so toSaleDate is always set before it is
            ' used.
            For i As Integer = 0 To dtTrans.Rows.Count
                If i = 0 Then
                    newGroup = False
                ElseIf i = dtTrans.Rows.Count Then
                    newGroup = True
                ElseIf runShopID <> dtTrans.Rows(i)("ShopID") Then
                    newGroup = True
                ElseIf runSaleDate <> dtTrans.Rows(i)("SaleDate") Then
                    newGroup = True
                Else
                    newGroup = False
                End If

                If newGroup = True Then
                    If ExportTransactionSaleData_AllDay(fromSaleDate, toSaleDate, runShopID, resultText) = False Then
                        resultText = "CalculateDataForExportForTransactionNotSendToTRCloud Failed : " & resultText
                        result = False
                    End If
                End If

                ' The extra pass stops here, before any row is read at an index equal to
                ' Rows.Count.
                If i = dtTrans.Rows.Count Then Exit For

                If newGroup = True Then
                    fromSaleDate = CDate(dtTrans.Rows(i)("SaleDate"))
                    runSaleDate = fromSaleDate
                End If

                runShopID = dtTrans.Rows(i)("ShopID")
                toSaleDate = CDate(dtTrans.Rows(i)("SaleDate"))

                ' Rows are joined to a run only when they are adjacent in the returned order and
                ' each is exactly one day after the one before. A repeated date for the same shop
                ' therefore starts a new run.
                runSaleDate = runSaleDate.AddDays(1)
            Next
        End If

        Return result
    End Function
#End Region

#Region "Prepaid Refund Data Export"
    ''' <summary>
    ''' Reads every refund with its reference detail for the shop and range, then exports them in a
    ''' single call.
    ''' </summary>
    Public Function ExportPrepaidRefundData_AllDay(ByVal startDate As Date, ByVal endDate As Date, ByVal shopID As Integer, ByRef resultText As String) As Boolean
        Dim startDate_MySQL As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDate)
        Dim endDate_MySQL As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDate)
        Dim dtRefund As DataTable = ExportTRCloudSQL.GetExportPrepaidRefundAndReferenceDetail(clsVariable.POSDBUtil, clsVariable.POSConn, shopID, startDate_MySQL, endDate_MySQL)

        Return ExportPrepaidRefundDataToTRCloudProcess(clsVariable, shopID, dtRefund, resultText)
    End Function
    ''' <summary>
    ''' The shop comes from the first returned row. When no row is found, shop 0 and the empty table
    ''' are still passed to the export process.
    ''' </summary>
    Public Function ExportPrepaidRefundData_OneTransaction(ByVal refundID As Integer, ByVal refundComID As Integer, ByRef resultText As String) As Boolean
        Dim dtRefund As DataTable = ExportTRCloudSQL.GetExportPrepaidRefundAndReferenceDetail_OneTransaction(clsVariable.POSDBUtil, clsVariable.POSConn, refundID, refundComID)
        Dim shopID As Integer
        If dtRefund.Rows.Count > 0 Then
            shopID = CInt(dtRefund.Rows(0)("ShopID"))
        Else
            shopID = 0
        End If
        Return ExportPrepaidRefundDataToTRCloudProcess(clsVariable, shopID, dtRefund, resultText)
    End Function

    ''' <summary>
    ''' Reads each unsent refund on its own by its refund and computer ids, then exports it with the
    ''' shopID argument. A failure sets result to False, but the remaining refunds are still
    ''' exported.
    ''' </summary>
    Public Function ExportPrepaidRefundData_NotSendDataToTRCloud(ByVal shopID As Integer, ByVal startSaleDate As Date, ByVal endSaleDate As Date, ByRef resultText As String) As Boolean
        Dim result As Boolean = True

        Dim startSaleDate_MySQL As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startSaleDate)
        Dim endSaleDate_MySQL As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endSaleDate)

        Dim dtTrans As DataTable = ExportTRCloudSQL.GetPrepaidRefundNotSendToTRCloud(clsVariable.POSDBUtil, clsVariable.POSConn, shopID, startSaleDate_MySQL, endSaleDate_MySQL, True)

        If dtTrans.Rows.Count > 0 Then
            ' With an empty detail, only the header line is written to the log.
            WriteDataLogFile(clsVariable, "There is " & dtTrans.Rows.Count & " refund transaction(s) wait for sending to TR Cloud.", "")
        End If

        For i As Integer = 0 To dtTrans.Rows.Count - 1
            Dim dtRefund As DataTable = ExportTRCloudSQL.GetExportPrepaidRefundAndReferenceDetail_OneTransaction(clsVariable.POSDBUtil, clsVariable.POSConn, CInt(dtTrans.Rows(i)("RefundID")), CInt(dtTrans.Rows(i)("RefundComputerID")))
            If ExportPrepaidRefundDataToTRCloudProcess(clsVariable, shopID, dtRefund, resultText) = False Then
                resultText = "ExportPrepaidRefundDataNotSendToTRCloud Failed : " & resultText
                result = False
            End If
        Next

        Return result
    End Function
#End Region

    ''' <summary>
    ''' The sale exports read the cached settings each time they are called, so the next call after
    ''' this one uses the reloaded values.
    ''' </summary>
    Public Sub RefreshTRCloudConfigData()
        clsVariable.RefreshTRCloudSetting()
    End Sub
    ''' <summary>
    ''' Returns the settings object currently held, as last loaded by the constructor or by a
    ''' refresh.
    ''' </summary>
    Public Function GetTRCloudConfigData() As TRCloudConfig_Data
        Return clsVariable.ConfigData
    End Function

    Public Const DEPTMAPPINGAMOUNTTYPE_UVALUE As Integer = 0
    Public Const DEPTMAPPINGAMOUNTTYPE_CVALUEFORVAT As Integer = 1


    ''' <summary>
    ''' Returns False when the log file cannot be opened or written. An error while creating the Log
    ''' folder is thrown to the caller instead.
    ''' </summary>
    Public Function WriteExportDataToTRCloudLogFile(ByVal logHeader As String, ByVal logDetail As String) As Boolean
        Return WriteDataLogFile(clsVariable, logHeader, logDetail)
    End Function


End Class
