-- Stand-in for the point-of-sale database: the tables, and just the columns, that the library's
-- queries and the stand-ins in stubs/POSSuite read and write.
CREATE TABLE IF NOT EXISTS Property (YearSetting INT NOT NULL DEFAULT 1);

CREATE TABLE IF NOT EXISTS ProductLevel (
  ProductLevelID INT NOT NULL PRIMARY KEY, ProductLevelCode VARCHAR(50) NOT NULL, ProductLevelName VARCHAR(100) NOT NULL,
  IsShop INT NOT NULL DEFAULT 1, MasterShop INT NOT NULL DEFAULT 0, MasterShopLink INT NOT NULL DEFAULT 0, Deleted INT NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS ProductGroup (
  ProductGroupID INT NOT NULL PRIMARY KEY, ProductLevelID INT NOT NULL, ProductGroupCode VARCHAR(50) NOT NULL,
  ProductGroupName VARCHAR(100) NOT NULL, Deleted INT NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS ProductDept (
  ProductDeptID INT NOT NULL PRIMARY KEY, ProductGroupID INT NOT NULL, ProductDeptCode VARCHAR(50) NOT NULL,
  ProductDeptName VARCHAR(100) NOT NULL, Deleted INT NOT NULL DEFAULT 0);

-- StdCost is the standard unit cost that the costing stand-in sums.
CREATE TABLE IF NOT EXISTS Products (
  ProductID INT NOT NULL PRIMARY KEY, ProductDeptID INT NOT NULL, ProductCode VARCHAR(50) NOT NULL,
  ProductName VARCHAR(100) NOT NULL, StdCost DECIMAL(18,4) NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS Members (
  MemberID INT NOT NULL PRIMARY KEY, MemberCode VARCHAR(50), MemberFirstName VARCHAR(100), MemberLastName VARCHAR(100));

-- ShopID 0 and ComputerID hold the receipt headers; ComputerID 0 and ShopID the document headers.
CREATE TABLE IF NOT EXISTS DocumentType (
  DocumentTypeID INT NOT NULL, ShopID INT NOT NULL DEFAULT 0, ComputerID INT NOT NULL DEFAULT 0, LangID INT NOT NULL DEFAULT 1,
  DocumentTypeHeader VARCHAR(20), PRIMARY KEY (DocumentTypeID, ShopID, ComputerID, LangID));

CREATE TABLE IF NOT EXISTS Vendors (
  VendorID INT NOT NULL PRIMARY KEY, VendorCode VARCHAR(50), VendorName VARCHAR(100), VendorEmail VARCHAR(100), VendorTelephone VARCHAR(50));

CREATE TABLE IF NOT EXISTS Document (
  DocumentID INT NOT NULL, ShopID INT NOT NULL, ProductLevelID INT NOT NULL, DocumentTypeID INT NOT NULL,
  DocumentYear INT NOT NULL, DocumentMonth INT NOT NULL, DocumentNumber INT NOT NULL, DocumentDate DATE NOT NULL,
  DueDate DATE NULL, DocumentStatus INT NOT NULL DEFAULT 2, VendorID INT NOT NULL DEFAULT 0,
  VATPercent DECIMAL(10,4) NOT NULL DEFAULT 7, Remark VARCHAR(255), InvoiceRef VARCHAR(100), PRIMARY KEY (DocumentID, ShopID));

CREATE TABLE IF NOT EXISTS Materials (
  MaterialID INT NOT NULL PRIMARY KEY, MaterialCode VARCHAR(50), MaterialName VARCHAR(100));

-- ProductTaxType 2: ProductPricePerUnit includes VAT.
CREATE TABLE IF NOT EXISTS DocDetail (
  DocDetailID INT NOT NULL, DocumentID INT NOT NULL, ShopID INT NOT NULL, ProductID INT NOT NULL,
  ProductAmount DECIMAL(18,4) NOT NULL DEFAULT 0, ProductPricePerUnit DECIMAL(18,4) NOT NULL DEFAULT 0,
  ProductDiscount DECIMAL(18,4) NOT NULL DEFAULT 0, ProductDiscountAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  ProductTax DECIMAL(18,4) NOT NULL DEFAULT 0, ProductNetPrice DECIMAL(18,4) NOT NULL DEFAULT 0,
  ProductTaxType INT NOT NULL DEFAULT 1, PRIMARY KEY (DocDetailID, DocumentID, ShopID));

CREATE TABLE IF NOT EXISTS OrderTransaction (
  TransactionID INT NOT NULL, ComputerID INT NOT NULL, CloseComputerID INT NOT NULL, ShopID INT NOT NULL,
  DocType INT NOT NULL DEFAULT 8, SaleDate DATE NOT NULL, ReceiptYear INT NOT NULL, ReceiptMonth INT NOT NULL,
  ReceiptID INT NOT NULL, TransactionStatusID INT NOT NULL DEFAULT 2, MemberDiscountID INT NOT NULL DEFAULT 0,
  ReceiptPayPrice DECIMAL(18,4) NOT NULL DEFAULT 0, NoCustomer INT NOT NULL DEFAULT 1,
  VATPercent DECIMAL(10,4) NOT NULL DEFAULT 7, ServiceChargeVAT DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID));

-- The order lines; every price includes VAT, and ProductID 0 is a line with no product.
CREATE TABLE IF NOT EXISTS OrderDetail (
  OrderDetailID INT NOT NULL, TransactionID INT NOT NULL, ComputerID INT NOT NULL, ProductID INT NOT NULL,
  OrderStatusID INT NOT NULL DEFAULT 2, Amount DECIMAL(18,4) NOT NULL DEFAULT 1,
  TotalRetailPrice DECIMAL(18,4) NOT NULL DEFAULT 0, DiscountPrice DECIMAL(18,4) NOT NULL DEFAULT 0,
  ServiceCharge DECIMAL(18,4) NOT NULL DEFAULT 0, PRIMARY KEY (OrderDetailID, TransactionID, ComputerID));

CREATE TABLE IF NOT EXISTS PayType (
  TypeID INT NOT NULL PRIMARY KEY, PayTypeCode VARCHAR(20), PayType VARCHAR(100), DisplayName VARCHAR(100), Deleted INT NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS CreditCardType (CCTypeID INT NOT NULL PRIMARY KEY, CreditCardType VARCHAR(100));

-- IsCalculateVAT 0: the payment carries no VAT.
CREATE TABLE IF NOT EXISTS PayDetail (
  PayDetailID INT NOT NULL, TransactionID INT NOT NULL, ComputerID INT NOT NULL, PayTypeID INT NOT NULL,
  Amount DECIMAL(18,4) NOT NULL DEFAULT 0, IsCalculateVAT INT NOT NULL DEFAULT 1, PaidByName VARCHAR(100),
  CreditCardType INT NOT NULL DEFAULT 0, PRIMARY KEY (PayDetailID, TransactionID, ComputerID));

CREATE TABLE IF NOT EXISTS Export_Sale_OrderDetail (
  TransactionID INT NOT NULL, ComputerID INT NOT NULL, OrderDetailID INT NOT NULL, SaleDate DATE NOT NULL,
  ShopID INT NOT NULL, ProductID INT NOT NULL, OrderStatusID INT NOT NULL, Amount DECIMAL(18,4) NOT NULL,
  TotalRetailPrice DECIMAL(18,4) NOT NULL, TotalRetailPriceBeforeVAT DECIMAL(18,4) NOT NULL, TotalRetailPriceVAT DECIMAL(18,4) NOT NULL,
  DiscountPrice DECIMAL(18,4) NOT NULL, DiscountPriceBeforeVAT DECIMAL(18,4) NOT NULL, DiscountPriceVAT DECIMAL(18,4) NOT NULL,
  SalePrice DECIMAL(18,4) NOT NULL, SalePriceBeforeVAT DECIMAL(18,4) NOT NULL, SalePriceVAT DECIMAL(18,4) NOT NULL,
  ServiceCharge DECIMAL(18,4) NOT NULL, ServiceChargeBeforeVAT DECIMAL(18,4) NOT NULL, ServiceChargeVAT DECIMAL(18,4) NOT NULL,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID));

CREATE TABLE IF NOT EXISTS Export_Sale_PaymentDetail (
  TransactionID INT NOT NULL, ComputerID INT NOT NULL, PayDetailID INT NOT NULL,
  PayPriceBeforeVAT DECIMAL(18,4) NOT NULL, PayPriceVAT DECIMAL(18,4) NOT NULL, PRIMARY KEY (PayDetailID, TransactionID, ComputerID));

CREATE TABLE IF NOT EXISTS PrepaidCardInfo (
  CardID INT NOT NULL, ProductLevelID INT NOT NULL, CardNo VARCHAR(50), CurrentAmountMoney DECIMAL(18,4) NOT NULL DEFAULT 0,
  MemberID INT NOT NULL DEFAULT 0, PRIMARY KEY (CardID, ProductLevelID));

-- The refund's VAT percent is that of the transaction it refunds.
CREATE TABLE IF NOT EXISTS PrepaidCardRefundDetail (
  RefundID INT NOT NULL, RefundComputerID INT NOT NULL, ShopID INT NOT NULL, DocType INT NOT NULL,
  ReceiptYear INT NOT NULL, ReceiptMonth INT NOT NULL, ReceiptID INT NOT NULL, RefundDate DATE NOT NULL,
  RefundStatus INT NOT NULL DEFAULT 2, RefundAmount DECIMAL(18,4) NOT NULL, RefundFromTransactionID INT NOT NULL,
  RefundFromComputerID INT NOT NULL, MemberID INT NOT NULL DEFAULT 0, CardID INT NOT NULL, CardProductLevelID INT NOT NULL,
  PRIMARY KEY (RefundID, RefundComputerID));
