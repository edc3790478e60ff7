' Holds the database helper, connection, log folder and cached TR Cloud export settings that the
' export code shares. Construction reads the year setting, keeping 1 when the property query
' returns no rows, and then loads the settings; RefreshTRCloudSetting can reload them later.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Class ClassGlobalVariable
    Public POSConn As MySqlConnection
    Public POSDBUtil As CDBUtil
    Public WriteLogPath As String

    Public ConfigData As TRCloudConfig_Data
    Public POSDisplayYear As Integer = 1

    Public Sub New(dbUtil As CDBUtil, conn As MySqlConnection, logPath As String)
        POSDBUtil = dbUtil
        POSConn = conn

        WriteLogPath = logPath

        Dim dt As DataTable = ExportTRCloudSQL.GetProperty(dbUtil, conn)
        If dt.Rows.Count <> 0 Then
            POSDisplayYear = dt.Rows(0).Item("YearSetting")
        End If


        RefreshTRCloudSetting()
    End Sub

    Public Sub RefreshTRCloudSetting()
        Dim dt As DataTable = ExportTRCloudSQL.GetExportTRCloudSetting(POSDBUtil, POSConn)
        ' Assigns a new reference to ConfigData, so anything that reads the field after this call
        ' sees the reloaded settings.
        ConfigData = TRCloudConfig_Data.NewExportConfigFromDataTable(dt)
    End Sub

    Public Const EXPORT_STATUS_SUCCESS As Integer = 2
    Public Const EXPORT_STATUS_FAILED As Integer = 99
End Class
