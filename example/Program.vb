' The calling program's part: for one shop, sends everything not yet sent in the last
' NoDayForAutoExport days. Usage: Example.exe connectionString logPath shopID
Module Program
    ''' <summary>
    ''' Shaped like each exporter method in the list below, so all seven can share one list and one
    ''' loop; resultText comes back ByRef with the method's message.
    ''' </summary>
    Delegate Function SendCall(shopID As Integer, startDate As Date, endDate As Date, ByRef resultText As String) As Boolean

    Sub Main(ByVal args() As String)
        Using conn As New MySqlConnection(args(0))
            conn.Open()
            Dim exporter As New POSExportDataToTRCloud.POSExportDataToTRCloud(New CDBUtil, conn, args(1))
            Dim shopID As Integer = CInt(args(2))
            Dim endDate As Date = Date.Today
            ' The range reaches back NoDayForAutoExport days from today; with the default 10 that
            ' the tests expect on an empty settings table, a run covers ten days before today up
            ' to today.
            Dim startDate As Date = endDate.AddDays(-exporter.GetTRCloudConfigData().NoDayForAutoExport)
            ' The calls run in this list order, and each one runs whatever the earlier ones
            ' returned, because the loop never stops early.
            Dim calls As New List(Of KeyValuePair(Of String, SendCall)) From {
                New KeyValuePair(Of String, SendCall)("ExportPOData_NotSendDataToTRCloud", AddressOf exporter.ExportPOData_NotSendDataToTRCloud),
                New KeyValuePair(Of String, SendCall)("ExportDROData_NotSendDataToTRCloud", AddressOf exporter.ExportDROData_NotSendDataToTRCloud),
                New KeyValuePair(Of String, SendCall)("ExportTransferData_NotSendDataToTRCloud", AddressOf exporter.ExportTransferData_NotSendDataToTRCloud),
                New KeyValuePair(Of String, SendCall)("ExportROTransferData_NotSendDataToTRCloud", AddressOf exporter.ExportROTransferData_NotSendDataToTRCloud),
                New KeyValuePair(Of String, SendCall)("ExportTransferStockData_NotSendDataToTRCloud", AddressOf exporter.ExportTransferStockData_NotSendDataToTRCloud),
                New KeyValuePair(Of String, SendCall)("ExportTransactionSaleData_NotSendDataToTRCloud", AddressOf exporter.ExportTransactionSaleData_NotSendDataToTRCloud),
                New KeyValuePair(Of String, SendCall)("ExportPrepaidRefundData_NotSendDataToTRCloud", AddressOf exporter.ExportPrepaidRefundData_NotSendDataToTRCloud)}
            For Each c In calls
                ' Reset for every call so that a message left by an earlier call is never printed
                ' under a later key.
                Dim resultText As String = ""
                Dim result As Boolean = c.Value(shopID, startDate, endDate, resultText)
                ' Prints, for example, "ExportPOData_NotSendDataToTRCloud: True", and adds the
                ' message in parentheses only when it is not empty.
                Console.WriteLine(c.Key & ": " & result & If(resultText <> "", " (" & resultText & ")", ""))
            Next
        End Using
    End Sub
End Module
