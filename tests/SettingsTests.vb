''' <summary>
''' Saves every export setting with UpdateExportConfigSetting, reloads them with
''' RefreshTRCloudConfigData, and checks that GetTRCloudConfigData returns each value in the
''' matching field. The asserts list fields in the same order as the arguments, so a shifted
''' parameter shows up as a mismatch.
''' </summary>
Public Class SettingsTests
    <Fact>
    Public Sub SavedSettingsAreReloaded()
        ' No settings row is seeded here, so the update call has to create the row itself.
        Using conn = OpenDb(withSettings:=False)
            Dim exporter = NewExporter(conn)
            ' The passkey holds a single quote, which must survive the save and reload unchanged.
            ExportTRCloudSQL.UpdateExportConfigSetting(DB, conn, Nothing, "origin", "C9", "key'9", "h9", "u-po", "u-sale", "u-dro", "u-tr",
                "u-ro", "u-ts", "u-rf", "1", "2", "3", "4", "0.000", "0.0", "Open", "Paid", "s-dro", "s-tr", "s-ro", "s-ts", 1, "f-po", "f-dro",
                "f-tr", "f-ro", "a-dro", "a-tr", "a-ro", "g-dro", "g-tr", "g-ro", 7, 3, 1, "SC", "Service", 1, 1, 0, 1, "cost")
            exporter.RefreshTRCloudConfigData()
            Dim c = exporter.GetTRCloudConfigData()
            Assert.Equal({"origin", "C9", "key'9", "h9", "u-po", "u-sale", "u-dro", "u-tr", "u-ro", "u-ts", "u-rf"},
                         {c.WS_Origin, c.WS_CompanyID, c.WS_PassKey, c.WS_EncryptHead, c.WS_URL_PO, c.WS_URL_Sale, c.WS_URL_DRO,
                          c.WS_URL_Transfer, c.WS_URL_ROTransfer, c.WS_URL_TransferStock, c.WS_URL_PrepaidRefund})
            Assert.Equal({"1", "2", "3", "4", "0.000", "0.0", "Open", "Paid", "s-dro", "s-tr", "s-ro", "s-ts"},
                         {c.DocumentTypeForExportToPO, c.DocumentTypeForExportToDRO, c.DocumentTypeForExportToTransfer,
                          c.DocumentTypeForExportToROTransfer, c.Format_Qty, c.Format_Price, c.ExportTextStatus_PO, c.ExportTextStatus_Sale,
                          c.ExportTextStatus_DRO, c.ExportTextStatus_Transfer, c.ExportTextStatus_ROTransfer, c.ExportTextStatus_TransferStock})
            Assert.Equal({"f-po", "f-dro", "f-tr", "f-ro", "a-dro", "a-tr", "a-ro", "g-dro", "g-tr", "g-ro", "SC", "Service", "cost"},
                         {c.AccountFormula_PO, c.AccountFormula_DRO, c.AccountFormula_Transfer, c.AccountFormula_ROTransfer, c.ApproveStatus_DRO,
                          c.ApproveStatus_Transfer, c.ApproveStatus_ROTransfer, c.GL_Entry_DRO, c.GL_Entry_Transfer, c.GL_Entry_ROTransfer,
                          c.ServiceChargeProductCode, c.ServiceChargeProductName, c.Sale_ExportProductCostText})
            Assert.Equal({1, 7, 3, 1, 1, 0, 1}, {c.ExportDataPOType, c.NoDayForAutoExport, c.Sale_GroupProductBy, c.ServiceChargeAsProduct,
                                                  c.Sale_Export1TransactionPerDay, c.Sale_ExportDiscountToEachProduct, c.Sale_ExportProductCost})
            ' The free-bill setting is saved as an integer and comes back as a Boolean.
            Assert.True(c.NotSendDataForFreeBill)
        End Using
    End Sub
End Class
