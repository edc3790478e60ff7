' Builds and holds the settings used to send purchase, sale, transfer and refund data to a TRCloud
' web service. Every setting comes from the first row of a configuration DataTable through the
' shared factory, and each field keeps its declared default until the factory overwrites it.
' Before it reads a nullable text column, the factory writes an empty string back into that row in
' place of DBNull, so the caller's table is changed as a side effect. Newer column groups are read
' only when one marker column is present, so older tables still work and keep the defaults. The
' constants give names to the integer codes held in some of these fields.
Imports System.Data

Public Class TRCloudConfig_Data
    Public WS_Origin As String = ""
    Public WS_CompanyID As String = ""
    Public WS_PassKey As String = ""
    ''' <summary>
    ''' Has no initializer, so it stays Nothing on an instance built directly. The factory sets it
    ''' whenever the table has at least one row.
    ''' </summary>
    Public WS_EncryptHead As String
    Public WS_URL_PO As String = ""
    Public WS_URL_Sale As String = ""
    Public WS_URL_DRO As String = ""
    Public WS_URL_Transfer As String = ""
    Public WS_URL_ROTransfer As String = ""
    Public WS_URL_TransferStock As String = ""
    Public WS_URL_PrepaidRefund As String = ""
    
    Public DocumentTypeForExportToPO As String = ""
    Public DocumentTypeForExportToDRO As String = ""
    Public DocumentTypeForExportToTransfer As String = ""
    Public DocumentTypeForExportToROTransfer As String = ""
    Public AccountFormula_PO As String = ""
    Public AccountFormula_DRO As String = ""
    Public AccountFormula_Transfer As String = ""
    Public AccountFormula_ROTransfer As String = ""

    ''' <summary>
    ''' These "yes" defaults are kept only when the ApproveStatus_DRO column is absent. If the
    ''' column is present and holds DBNull, the field becomes "" and not "yes".
    ''' </summary>
    Public ApproveStatus_DRO As String = "yes"
    Public ApproveStatus_Transfer As String = "yes"
    Public ApproveStatus_ROTransfer As String = "yes"

    ''' <summary>
    ''' PO and Sale are overwritten whenever the table has a row, and DBNull becomes "". Their
    ''' defaults therefore survive only for an empty table. The DRO, Transfer and TransferStock
    ''' defaults survive whenever the WebService_URL_DRO column is absent.
    ''' </summary>
    Public ExportTextStatus_PO As String = "New"
    Public ExportTextStatus_Sale As String = "Cash"
    Public ExportTextStatus_DRO As String = "New"
    Public ExportTextStatus_Transfer As String = "New"
    Public ExportTextStatus_ROTransfer As String = "New"
    Public ExportTextStatus_TransferStock As String = "New"

    ''' <summary>
    ''' GL_Entry_DRO defaults to "" while the Transfer and ROTransfer entries default to "yes". All
    ''' three are replaced together once the GLEntry_DRO column exists.
    ''' </summary>
    Public GL_Entry_DRO As String = ""
    Public GL_Entry_Transfer As String = "yes"
    Public GL_Entry_ROTransfer As String = "yes"


    ''' <summary>
    ''' Holds one of the EXPORTPOTYPE_ codes. It is read from the table only inside the ROTransfer
    ''' column group.
    ''' </summary>
    Public ExportDataPOType As Integer = 0
    ''' <summary>
    ''' Read on every non-empty table with no DBNull guard, so a null value there fails the
    ''' conversion to Integer.
    ''' </summary>
    Public NoDayForAutoExport As Integer = 10
    Public Sale_Export1TransactionPerDay As Integer = 0

    ''' <summary>
    ''' Defaults to 1 and is replaced only when the ExportDiscountToEachItem column exists.
    ''' </summary>
    Public Sale_ExportDiscountToEachProduct As Integer = 1
    ''' <summary>
    ''' Default 2 equals EXPORTSALE_GROUPPRODUCT_BYPRODUCTDEPT.
    ''' </summary>
    Public Sale_GroupProductBy As Integer = 2
    Public Sale_ExportProductCost As Integer = 0
    Public Sale_ExportProductCostText As String = ""

    ''' <summary>
    ''' Compared with 1 by the factory. The product code and name are copied only in that case,
    ''' otherwise they stay "".
    ''' </summary>
    Public ServiceChargeAsProduct As Integer = 0
    Public ServiceChargeProductCode As String = ""
    Public ServiceChargeProductName As String = ""
    ''' <summary>
    ''' Set to True only when the source column holds exactly 1. Any other value leaves it False.
    ''' </summary>
    Public NotSendDataForFreeBill As Boolean = False

    ''' <summary>
    ''' These are the values that Sale_GroupProductBy can hold.
    ''' </summary>
    Public Const EXPORTSALE_GROUPPRODUCT_BYPRODUCTGROUP = 1
    Public Const EXPORTSALE_GROUPPRODUCT_BYPRODUCTDEPT = 2
    Public Const EXPORTSALE_GROUPPRODUCT_BYPRODUCTS = 3

    ''' <summary>
    ''' Name the two sources a sale's department code can come from, the shop or the receipt header.
    ''' </summary>
    Public Const SALE_DEPARTMENTCODE_FROMSHOP As Integer = 0
    Public Const SALE_DEPARTMENTCODE_FROMRECEIPTHEADER As Integer = 1

    ''' <summary>
    ''' Both formats are given "0.##" by the factory when they are still empty, even for an empty
    ''' table.
    ''' </summary>
    Public Format_Price As String
    Public Format_Qty As String

    ''' <summary>
    ''' Codes that tell the five document exports apart; they match the per-document URL, status and
    ''' formula fields above.
    ''' </summary>
    Public Const EXPORTDOCUMENT_PO = 1
    Public Const EXPORTDOCUMENT_DRO = 2
    Public Const EXPORTDOCUMENT_TRANSFER = 3
    Public Const EXPORTDOCUMENT_ROTRANSFER = 4
    Public Const EXPORTDOCUMENT_TRANSFERSTOCK = 5

    ''' <summary>
    ''' Codes for the kind of payload sent: a document, a sale transaction or a prepaid refund.
    ''' </summary>
    Public Const SENDTOTRCLOUD_DOCUMENT As Integer = 0
    Public Const SENDTOTRCLOUD_TRANSACTION As Integer = 1
    Public Const SENDTOTRCLOUD_PREPAIDREFUND As Integer = 2

    ''' <summary>
    ''' Values for ExportDataPOType, which sends purchase data either as a PO or as an expense.
    ''' </summary>
    Public Const EXPORTPOTYPE_TOPO As Integer = 0
    Public Const EXPORTPOTYPE_TOEXPENSE As Integer = 1

    ''' <summary>
    ''' Reads only Rows(0); any further rows are ignored. Conversions from the Object cells rely on
    ''' late binding, so a cell of an unconvertible type throws instead of being skipped.
    ''' </summary>
    Public Shared Function NewExportConfigFromDataTable(dtConfigSetting As DataTable) As TRCloudConfig_Data
        Dim tmpData As New TRCloudConfig_Data

        ' With an empty table every field keeps its default, and only the two number formats below
        ' are filled in.
        If dtConfigSetting.Rows.Count <> 0 Then
            ' Writing "" into the source row first means the assignment that follows never
            ' converts DBNull. The same two-step pattern repeats for every nullable text column
            ' below.
            If IsDBNull(dtConfigSetting.Rows(0)("WebService_WebOrigin")) Then dtConfigSetting.Rows(0)("WebService_WebOrigin") = ""
            tmpData.WS_Origin = dtConfigSetting.Rows(0)("WebService_WebOrigin")
            If IsDBNull(dtConfigSetting.Rows(0)("WebService_CompanyID")) Then dtConfigSetting.Rows(0)("WebService_CompanyID") = ""
            tmpData.WS_CompanyID = dtConfigSetting.Rows(0)("WebService_CompanyID")
            If IsDBNull(dtConfigSetting.Rows(0)("WebService_PassKey")) Then dtConfigSetting.Rows(0)("WebService_PassKey") = ""
            tmpData.WS_PassKey = dtConfigSetting.Rows(0)("WebService_PassKey")
            If IsDBNull(dtConfigSetting.Rows(0)("WebService_EncryptHead")) Then dtConfigSetting.Rows(0)("WebService_EncryptHead") = ""
            tmpData.WS_EncryptHead = dtConfigSetting.Rows(0)("WebService_EncryptHead")
            If IsDBNull(dtConfigSetting.Rows(0)("WebService_URL_PO")) Then dtConfigSetting.Rows(0)("WebService_URL_PO") = ""
            tmpData.WS_URL_PO = dtConfigSetting.Rows(0)("WebService_URL_PO")
            If IsDBNull(dtConfigSetting.Rows(0)("WebService_URL_Sale")) Then dtConfigSetting.Rows(0)("WebService_URL_Sale") = ""
            tmpData.WS_URL_Sale = dtConfigSetting.Rows(0)("WebService_URL_Sale")

            If IsDBNull(dtConfigSetting.Rows(0)("DocumentTypeForExportToPO")) Then dtConfigSetting.Rows(0)("DocumentTypeForExportToPO") = ""
            tmpData.DocumentTypeForExportToPO = dtConfigSetting.Rows(0)("DocumentTypeForExportToPO")

            ' The AmountFormat column feeds Format_Qty and PriceFormat feeds Format_Price.
            If IsDBNull(dtConfigSetting.Rows(0)("AmountFormat")) Then dtConfigSetting.Rows(0)("AmountFormat") = ""
            tmpData.Format_Qty = dtConfigSetting.Rows(0)("AmountFormat")
            If IsDBNull(dtConfigSetting.Rows(0)("PriceFormat")) Then dtConfigSetting.Rows(0)("PriceFormat") = ""
            tmpData.Format_Price = dtConfigSetting.Rows(0)("PriceFormat")

            If IsDBNull(dtConfigSetting.Rows(0)("ExportTextStatus_PO")) Then dtConfigSetting.Rows(0)("ExportTextStatus_PO") = ""
            tmpData.ExportTextStatus_PO = dtConfigSetting.Rows(0)("ExportTextStatus_PO")
            If IsDBNull(dtConfigSetting.Rows(0)("ExportTextStatus_Sale")) Then dtConfigSetting.Rows(0)("ExportTextStatus_Sale") = ""
            tmpData.ExportTextStatus_Sale = dtConfigSetting.Rows(0)("ExportTextStatus_Sale")

            ' No DBNull check here, unlike the text columns around it.
            tmpData.NoDayForAutoExport = dtConfigSetting.Rows(0)("NoDayForAutoExport")


            ' Copied without a DBNull check when the column exists.
            If dtConfigSetting.Columns.Contains("ExportSale_GroupProductBy") Then tmpData.Sale_GroupProductBy = dtConfigSetting.Rows(0)("ExportSale_GroupProductBy")

            ' Only ConvertServiceChargeToProduct is tested for, but the ServiceChargeProductCode
            ' and ServiceChargeProductName columns are then read as well and must exist too.
            If dtConfigSetting.Columns.Contains("ConvertServiceChargeToProduct") Then
                If IsDBNull(dtConfigSetting.Rows(0)("ServiceChargeProductCode")) Then dtConfigSetting.Rows(0)("ServiceChargeProductCode") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("ServiceChargeProductName")) Then dtConfigSetting.Rows(0)("ServiceChargeProductName") = ""

                tmpData.ServiceChargeAsProduct = dtConfigSetting.Rows(0)("ConvertServiceChargeToProduct")
                ' For example, a value of 0 still nulls-out the DBNull code and name in the row,
                ' but leaves both fields as "".
                If tmpData.ServiceChargeAsProduct = 1 Then
                    tmpData.ServiceChargeProductCode = dtConfigSetting.Rows(0)("ServiceChargeProductCode")
                    tmpData.ServiceChargeProductName = dtConfigSetting.Rows(0)("ServiceChargeProductName")

                End If
            End If

            If dtConfigSetting.Columns.Contains("NotSendDataForFreeBill") Then
                ' A cell value of 2 or 0 leaves the flag False, because only exactly 1 switches it
                ' on.
                If dtConfigSetting.Rows(0)("NotSendDataForFreeBill") = 1 Then tmpData.NotSendDataForFreeBill = True
            End If

            ' WebService_URL_DRO acts as the marker for eight columns: the DRO, Transfer and
            ' TransferStock URLs, document types and statuses. A table that has the marker must
            ' carry all of them.
            If dtConfigSetting.Columns.Contains("WebService_URL_DRO") Then
                If IsDBNull(dtConfigSetting.Rows(0)("WebService_URL_DRO")) Then dtConfigSetting.Rows(0)("WebService_URL_DRO") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("WebService_URL_Transfer")) Then dtConfigSetting.Rows(0)("WebService_URL_Transfer") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("WebService_URL_TransferStock")) Then dtConfigSetting.Rows(0)("WebService_URL_TransferStock") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("DocumentTypeForExportToDRO")) Then dtConfigSetting.Rows(0)("DocumentTypeForExportToDRO") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("DocumentTypeForExportToTransfer")) Then dtConfigSetting.Rows(0)("DocumentTypeForExportToTransfer") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("ExportTextStatus_DRO")) Then dtConfigSetting.Rows(0)("ExportTextStatus_DRO") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("ExportTextStatus_Transfer")) Then dtConfigSetting.Rows(0)("ExportTextStatus_Transfer") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("ExportTextStatus_TransferStock")) Then dtConfigSetting.Rows(0)("ExportTextStatus_TransferStock") = ""

                tmpData.WS_URL_DRO = dtConfigSetting.Rows(0)("WebService_URL_DRO")
                tmpData.WS_URL_Transfer = dtConfigSetting.Rows(0)("WebService_URL_Transfer")
                tmpData.WS_URL_TransferStock = dtConfigSetting.Rows(0)("WebService_URL_TransferStock")

                tmpData.DocumentTypeForExportToDRO = dtConfigSetting.Rows(0)("DocumentTypeForExportToDRO")
                tmpData.DocumentTypeForExportToTransfer = dtConfigSetting.Rows(0)("DocumentTypeForExportToTransfer")
                tmpData.ExportTextStatus_DRO = dtConfigSetting.Rows(0)("ExportTextStatus_DRO")
                tmpData.ExportTextStatus_Transfer = dtConfigSetting.Rows(0)("ExportTextStatus_Transfer")
                tmpData.ExportTextStatus_TransferStock = dtConfigSetting.Rows(0)("ExportTextStatus_TransferStock")

            End If

            ' Copied without a DBNull check when the column exists.
            If dtConfigSetting.Columns.Contains("ExportSaleOneTransactionPerDay") Then tmpData.Sale_Export1TransactionPerDay = dtConfigSetting.Rows(0)("ExportSaleOneTransactionPerDay")

            ' The prepaid refund URL is a group of its own, so it loads independently of the DRO
            ' group.
            If dtConfigSetting.Columns.Contains("WebService_URL_PrepaidRefund") Then
                If IsDBNull(dtConfigSetting.Rows(0)("WebService_URL_PrepaidRefund")) Then dtConfigSetting.Rows(0)("WebService_URL_PrepaidRefund") = ""
                tmpData.WS_URL_PrepaidRefund = dtConfigSetting.Rows(0)("WebService_URL_PrepaidRefund")
            End If
            
            ' The ROTransfer marker also brings in ExportDataPOType. That column is read without a
            ' DBNull guard and must exist whenever the marker does.
            If dtConfigSetting.Columns.Contains("WebService_URL_ROTransfer") Then
                If IsDBNull(dtConfigSetting.Rows(0)("WebService_URL_ROTransfer")) Then dtConfigSetting.Rows(0)("WebService_URL_ROTransfer") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("DocumentTypeForExportToROTransfer")) Then dtConfigSetting.Rows(0)("DocumentTypeForExportToROTransfer") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("ExportTextStatus_ROTransfer")) Then dtConfigSetting.Rows(0)("ExportTextStatus_ROTransfer") = ""
                tmpData.WS_URL_ROTransfer = dtConfigSetting.Rows(0)("WebService_URL_ROTransfer")
                tmpData.DocumentTypeForExportToROTransfer = dtConfigSetting.Rows(0)("DocumentTypeForExportToROTransfer")
                tmpData.ExportTextStatus_ROTransfer = dtConfigSetting.Rows(0)("ExportTextStatus_ROTransfer")
                tmpData.ExportDataPOType = dtConfigSetting.Rows(0)("ExportDataPOType")

            End If

            ' AccountFormula_PO is the marker for all four formula columns, which are loaded
            ' together or not at all.
            If dtConfigSetting.Columns.Contains("AccountFormula_PO") Then
                If IsDBNull(dtConfigSetting.Rows(0)("AccountFormula_PO")) Then dtConfigSetting.Rows(0)("AccountFormula_PO") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("AccountFormula_DRO")) Then dtConfigSetting.Rows(0)("AccountFormula_DRO") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("AccountFormula_Transfer")) Then dtConfigSetting.Rows(0)("AccountFormula_Transfer") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("AccountFormula_ROTransfer")) Then dtConfigSetting.Rows(0)("AccountFormula_ROTransfer") = ""


                tmpData.AccountFormula_PO = dtConfigSetting.Rows(0)("AccountFormula_PO")
                tmpData.AccountFormula_DRO = dtConfigSetting.Rows(0)("AccountFormula_DRO")
                tmpData.AccountFormula_Transfer = dtConfigSetting.Rows(0)("AccountFormula_Transfer")
                tmpData.AccountFormula_ROTransfer = dtConfigSetting.Rows(0)("AccountFormula_ROTransfer")

            End If


            ' When present, these replace the "yes" defaults. A null cell becomes "", which
            ' differs from the default.
            If dtConfigSetting.Columns.Contains("ApproveStatus_DRO") Then
                If IsDBNull(dtConfigSetting.Rows(0)("ApproveStatus_DRO")) Then dtConfigSetting.Rows(0)("ApproveStatus_DRO") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("ApproveStatus_Transfer")) Then dtConfigSetting.Rows(0)("ApproveStatus_Transfer") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("ApproveStatus_ROTransfer")) Then dtConfigSetting.Rows(0)("ApproveStatus_ROTransfer") = ""


                tmpData.ApproveStatus_DRO = dtConfigSetting.Rows(0)("ApproveStatus_DRO")
                tmpData.ApproveStatus_Transfer = dtConfigSetting.Rows(0)("ApproveStatus_Transfer")
                tmpData.ApproveStatus_ROTransfer = dtConfigSetting.Rows(0)("ApproveStatus_ROTransfer")
            End If

            ' The table columns are named GLEntry_*, without the underscore used in the field
            ' names.
            If dtConfigSetting.Columns.Contains("GLEntry_DRO") Then
                If IsDBNull(dtConfigSetting.Rows(0)("GLEntry_DRO")) Then dtConfigSetting.Rows(0)("GLEntry_DRO") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("GLEntry_Transfer")) Then dtConfigSetting.Rows(0)("GLEntry_Transfer") = ""
                If IsDBNull(dtConfigSetting.Rows(0)("GLEntry_ROTransfer")) Then dtConfigSetting.Rows(0)("GLEntry_ROTransfer") = ""
                tmpData.GL_Entry_DRO = dtConfigSetting.Rows(0)("GLEntry_DRO")
                tmpData.GL_Entry_Transfer = dtConfigSetting.Rows(0)("GLEntry_Transfer")
                tmpData.GL_Entry_ROTransfer = dtConfigSetting.Rows(0)("GLEntry_ROTransfer")
            End If

            ' The cost flag and its text come from separate columns, so either one can load
            ' without the other.
            If dtConfigSetting.Columns.Contains("ExportSaleIncludeProductCost") Then tmpData.Sale_ExportProductCost = dtConfigSetting.Rows(0)("ExportSaleIncludeProductCost")
            If dtConfigSetting.Columns.Contains("ExportSaleProductCostText") Then
                If IsDBNull(dtConfigSetting.Rows(0)("ExportSaleProductCostText")) Then dtConfigSetting.Rows(0)("ExportSaleProductCostText") = ""
                tmpData.Sale_ExportProductCostText = dtConfigSetting.Rows(0)("ExportSaleProductCostText")
            End If

            ' When this column is absent, the default of 1 is kept.
            If dtConfigSetting.Columns.Contains("ExportDiscountToEachItem") Then tmpData.Sale_ExportDiscountToEachProduct = dtConfigSetting.Rows(0)("ExportDiscountToEachItem")
        End If

        ' Nothing = "" is True in Visual Basic, so the fallback also covers an empty table. With
        ' "0.##", a value of 2.5 prints as "2.5", 3 prints as "3" and 1.256 prints as "1.26".
        If tmpData.Format_Qty = "" Then tmpData.Format_Qty = "0.##"
        If tmpData.Format_Price = "" Then tmpData.Format_Price = "0.##"

        Return tmpData
    End Function


End Class
