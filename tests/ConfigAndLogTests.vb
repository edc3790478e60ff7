Imports System.IO

Public Class ConfigAndLogTests
    <Fact>
    Public Sub SettingsKeepTheirDefaultsWhenTheTableIsEmptyOrColumnsAreAbsentAndNullsBecomeEmpty()
        Using conn = OpenDb(withSettings:=False)
            ' With no settings, the asserts expect the built-in defaults, such as ten days for
            ' automatic export and the format "0.##", which shows at most two decimals.
            Dim defaults = NewExporter(conn).GetTRCloudConfigData()
            Assert.Equal({"0.##", "0.##", "Cash", "yes"}, {defaults.Format_Price, defaults.Format_Qty, defaults.ExportTextStatus_Sale, defaults.ApproveStatus_DRO})
            Assert.Equal({10, 2, 1}, {defaults.NoDayForAutoExport, defaults.Sale_GroupProductBy, defaults.Sale_ExportDiscountToEachProduct})
        End Using

        ' A hand-made table with some of the columns and one row: every text value is Nothing,
        ' which the row stores as DBNull, and NoDayForAutoExport is 3.
        Dim dt As New DataTable
        For Each name In {"WebService_WebOrigin", "WebService_CompanyID", "WebService_PassKey", "WebService_EncryptHead", "WebService_URL_PO",
                          "WebService_URL_Sale", "DocumentTypeForExportToPO", "AmountFormat", "PriceFormat", "ExportTextStatus_PO", "ExportTextStatus_Sale"}
            dt.Columns.Add(name, GetType(String))
        Next
        dt.Columns.Add("NoDayForAutoExport", GetType(Integer))
        dt.Rows.Add(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 3)
        Dim c = TRCloudConfig_Data.NewExportConfigFromDataTable(dt)
        ' Present columns holding null read as empty text. Columns absent from the table, such as
        ' ApproveStatus_DRO, GL_Entry_Transfer and ExportTextStatus_DRO, keep their defaults
        ' "yes", "yes" and "New".
        Assert.Equal({"", "", "", "0.##", "yes", "yes", "New"}, {c.WS_EncryptHead, c.ExportTextStatus_PO, c.ExportTextStatus_Sale, c.Format_Price, c.ApproveStatus_DRO, c.GL_Entry_Transfer, c.ExportTextStatus_DRO})
        Assert.Equal({3, 2, 0, 1, 0}, {c.NoDayForAutoExport, c.Sale_GroupProductBy, c.ExportDataPOType, c.Sale_ExportDiscountToEachProduct, c.ServiceChargeAsProduct})

        ' Columns added to a table that already has a row hold DBNull in that row, so the three
        ' approve statuses become empty text instead of a default such as the "yes" seen for DRO
        ' above.
        For Each name In {"ApproveStatus_DRO", "ApproveStatus_Transfer", "ApproveStatus_ROTransfer"}
            dt.Columns.Add(name, GetType(String))
        Next
        c = TRCloudConfig_Data.NewExportConfigFromDataTable(dt)
        Assert.Equal({"", "", ""}, {c.ApproveStatus_DRO, c.ApproveStatus_Transfer, c.ApproveStatus_ROTransfer})
    End Sub

    <Fact>
    Public Sub LogFileOfTheDayTakesTheCallersEntriesAndTheExports()
        Using conn = OpenDb()
            ' The library's daily log sits in the Log folder under LogFolder, and its name runs
            ' the day, month and four-digit year together.
            Dim logFile = Path.Combine(LogFolder, "Log", "ExportToTRCloud_Log_" & Now.ToString("ddMMyyyy", Globalization.CultureInfo.InvariantCulture) & ".txt")
            ' Deleted first so that the caller's entry lands on the first lines of the file.
            If File.Exists(logFile) Then File.Delete(logFile)
            Dim exporter = NewExporter(conn)
            Assert.True(exporter.WriteExportDataToTRCloudLogFile("Caller header", "Caller detail"))
            AddDocument(conn, 1, 1, Day1, New Decimal() {500, 1, 100, 100, 7})
            Assert.True(exporter.ExportPOData_AllDay(Day1, Day1, Shop, ""))
            Dim lines = File.ReadAllLines(logFile)
            ' The caller's header gets a prefix ending in " : ", its detail follows on a line of
            ' its own, and a dashed separator comes after.
            Assert.EndsWith(" : Caller header", lines(0))
            Assert.Equal("Caller detail", lines(1))
            Assert.StartsWith("-----", lines(2))
            Assert.Contains(lines, Function(l) l.EndsWith(" : ExportPODataToTRCloudProcess Start"))
            ' The logged payload shows the passkey as eight asterisks, not its value.
            Assert.Contains(lines, Function(l) l.Contains("JSonString : ") AndAlso l.Contains("""passkey"":""********"""))
        End Using
    End Sub
End Class
