''' <summary>
''' Values that the export code compares with. TRCloudConfig_Data and POSExportDataToTRCloud hold
''' the same values as constants.
''' </summary>
Public Enum ExportDataDocumentTypeEnum
    PO = 1
    DRO = 2
    Transfer = 3
    ROTransfer = 4
    TransferStock = 5
End Enum

''' <summary>
''' The IsTransaction value of ExportDataToTRCloud_SuccessTransactionDocument.
''' </summary>
Public Enum ExportSaleTypeForExportSuccessEnum
    Document = 0
    Sale = 1
    PrepaidRefund = 2
End Enum

Public Enum ExportDataPOTypeEnum
    PO = 0
End Enum

Public Enum ExportSaleDepartmentFromEnum
    FromShopConfig = 0
End Enum

Public Enum ExportSaleTotalProductAmountTypeEnum
    NoOfCustomer = 0
    TotalSaleAmount = 1
End Enum

Public Enum ExportProductCostTypeEnum
    ProductCostTypeFIFOLIFO = 1
End Enum

''' <summary>
''' The ExportDiscountToEachItem column. Its default 1 puts the discount on each item.
''' </summary>
Public Enum ExportDiscountToEachProductEnum
    NotExportDiscount = 0
End Enum

''' <summary>
''' The ConvertServiceChargeToProduct column.
''' </summary>
Public Enum ExportServiceChargeAsProductEnum
    NotExportServiceChargeAsProduct = 0
    ServiceChargeAsProduct = 1
End Enum

''' <summary>
''' The C value slot that a mapping sends an amount to. 0 means not mapped.
''' </summary>
Public Enum ExportPaymentChannelToCValueEnum
    PaymentTypeToC1 = 1
    PaymentTypeToC2 = 2
    PaymentTypeToC3 = 3
    PaymentTypeToC4 = 4
    PaymentTypeToC5 = 5
    PaymentTypeToC6 = 6
    PaymentTypeToC7 = 7
    PaymentTypeToC8 = 8
    PaymentTypeToC9 = 9
    PaymentTypeToC10 = 10
    PaymentTypeToC11 = 11
    PaymentTypeToC12 = 12
    PaymentTypeToC13 = 13
    PaymentTypeToC14 = 14
    PaymentTypeToC15 = 15
    PaymentTypeToC16 = 16
    PaymentTypeToC17 = 17
    PaymentTypeToC18 = 18
    PaymentTypeToC19 = 19
    PaymentTypeToC20 = 20
End Enum

''' <summary>
''' The U value slot that a mapping sends an amount to. 0 means not mapped.
''' </summary>
Public Enum ExportPaymentChannelToUValueEnum
    PayTypeToUValue1 = 1
    PayTypeToUValue2 = 2
    PayTypeToUValue3 = 3
    PayTypeToUValue4 = 4
    PayTypeToUValue5 = 5
    PayTypeToUValue6 = 6
    PayTypeToUValue7 = 7
    PayTypeToUValue8 = 8
    PayTypeToUValue9 = 9
    PayTypeToUValue10 = 10
    PayTypeToUValue11 = 11
    PayTypeToUValue12 = 12
    PayTypeToUValue13 = 13
    PayTypeToUValue14 = 14
    PayTypeToUValue15 = 15
    PayTypeToUValue16 = 16
    PayTypeToUValue17 = 17
    PayTypeToUValue18 = 18
    PayTypeToUValue19 = 19
    PayTypeToUValue20 = 20
End Enum
