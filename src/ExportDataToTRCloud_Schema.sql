-- The library's own tables, in the point-of-sale database (MariaDB/MySQL).
CREATE TABLE IF NOT EXISTS ExportDataToTRCloud_ConfigSetting (
  ID INT NOT NULL PRIMARY KEY,
  WebService_WebOrigin VARCHAR(255) NOT NULL DEFAULT '',
  WebService_CompanyID VARCHAR(100) NOT NULL DEFAULT '',
  WebService_PassKey VARCHAR(255) NOT NULL DEFAULT '',
  WebService_EncryptHead VARCHAR(255) NOT NULL DEFAULT '',
  WebService_URL_PO VARCHAR(255) NOT NULL DEFAULT '',
  WebService_URL_Sale VARCHAR(255) NOT NULL DEFAULT '',
  WebService_URL_DRO VARCHAR(255) NOT NULL DEFAULT '',
  WebService_URL_Transfer VARCHAR(255) NOT NULL DEFAULT '',
  WebService_URL_ROTransfer VARCHAR(255) NOT NULL DEFAULT '',
  WebService_URL_TransferStock VARCHAR(255) NOT NULL DEFAULT '',
  WebService_URL_PrepaidRefund VARCHAR(255) NOT NULL DEFAULT '',
  DocumentTypeForExportToPO VARCHAR(100) NOT NULL DEFAULT '',
  DocumentTypeForExportToDRO VARCHAR(100) NOT NULL DEFAULT '',
  DocumentTypeForExportToTransfer VARCHAR(100) NOT NULL DEFAULT '',
  DocumentTypeForExportToROTransfer VARCHAR(100) NOT NULL DEFAULT '',
  AmountFormat VARCHAR(20) NOT NULL DEFAULT '',
  PriceFormat VARCHAR(20) NOT NULL DEFAULT '',
  ExportTextStatus_PO VARCHAR(50) NOT NULL DEFAULT 'New',
  ExportTextStatus_Sale VARCHAR(50) NOT NULL DEFAULT 'Cash',
  ExportTextStatus_DRO VARCHAR(50) NOT NULL DEFAULT 'New',
  ExportTextStatus_Transfer VARCHAR(50) NOT NULL DEFAULT 'New',
  ExportTextStatus_ROTransfer VARCHAR(50) NOT NULL DEFAULT 'New',
  ExportTextStatus_TransferStock VARCHAR(50) NOT NULL DEFAULT 'New',
  ExportDataPOType INT NOT NULL DEFAULT 0,
  AccountFormula_PO VARCHAR(100) NOT NULL DEFAULT '',
  AccountFormula_DRO VARCHAR(100) NOT NULL DEFAULT '',
  AccountFormula_Transfer VARCHAR(100) NOT NULL DEFAULT '',
  AccountFormula_ROTransfer VARCHAR(100) NOT NULL DEFAULT '',
  ApproveStatus_DRO VARCHAR(50) NOT NULL DEFAULT 'yes',
  ApproveStatus_Transfer VARCHAR(50) NOT NULL DEFAULT 'yes',
  ApproveStatus_ROTransfer VARCHAR(50) NOT NULL DEFAULT 'yes',
  GLEntry_DRO VARCHAR(50) NOT NULL DEFAULT '',
  GLEntry_Transfer VARCHAR(50) NOT NULL DEFAULT 'yes',
  GLEntry_ROTransfer VARCHAR(50) NOT NULL DEFAULT 'yes',
  NoDayForAutoExport INT NOT NULL DEFAULT 10,
  ExportSale_GroupProductBy INT NOT NULL DEFAULT 2,
  ConvertServiceChargeToProduct INT NOT NULL DEFAULT 0,
  ServiceChargeProductCode VARCHAR(100) NOT NULL DEFAULT '',
  ServiceChargeProductName VARCHAR(255) NOT NULL DEFAULT '',
  NotSendDataForFreeBill INT NOT NULL DEFAULT 0,
  ExportSaleOneTransactionPerDay INT NOT NULL DEFAULT 0,
  ExportDiscountToEachItem INT NOT NULL DEFAULT 1,
  ExportSaleIncludeProductCost INT NOT NULL DEFAULT 0,
  ExportSaleProductCostText VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS ExportDataToTRCloud_AccountFormula (
  AccountID INT NOT NULL PRIMARY KEY,
  AccountFormula VARCHAR(100) NOT NULL DEFAULT '',
  Description VARCHAR(255) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS ExportDataToTRCloud_MappingPaymentForAccountFormula (
  PayTypeID INT NOT NULL PRIMARY KEY,
  AccountID INT NOT NULL,
  MappingToCValue INT NOT NULL DEFAULT 0,
  MappingPaymentVATToCValue INT NOT NULL DEFAULT 0,
  CalculateVATWhenPaymentNoVAT INT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS ExportDataToTRCloud_MappingProductDeptForAccountFormula (
  ProductLevelID INT NOT NULL,
  ProductDeptID INT NOT NULL,
  MappingAmountToUValue INT NOT NULL,
  MappingAmountType INT NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductLevelID, ProductDeptID, MappingAmountType, MappingAmountToUValue)
);

CREATE TABLE IF NOT EXISTS ExportDataToTRCloud_ExportTransactionLog (
  LogID VARCHAR(50) NOT NULL PRIMARY KEY,
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  ExportDateTime DATETIME NOT NULL,
  ExportStatus INT NOT NULL,
  ExportNote VARCHAR(255) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS ExportDataToTRCloud_ExportDocumentLog (
  LogID VARCHAR(50) NOT NULL PRIMARY KEY,
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  ExportDateTime DATETIME NOT NULL,
  ExportStatus INT NOT NULL,
  ExportNote TEXT NOT NULL
);

CREATE TABLE IF NOT EXISTS ExportDataToTRCloud_SuccessTransactionDocument (
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  IsTransaction INT NOT NULL,
  PRIMARY KEY (TransactionID, ComputerID, IsTransaction)
);

CREATE TABLE IF NOT EXISTS ExportDataToTRCloud_ConfigShopSetting (
  ProductLevelID INT NOT NULL PRIMARY KEY,
  ExportSale_DepartmentCodeFrom INT NOT NULL DEFAULT 0,
  ExportSale_DepartmentCode VARCHAR(100) NOT NULL DEFAULT '',
  OtherProductToCValue INT NOT NULL DEFAULT 0,
  NoCustomerToUValue INT NOT NULL DEFAULT 0
);
