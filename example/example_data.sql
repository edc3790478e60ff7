-- Settings and data for the example: the service stand-in on 127.0.0.1:18932 accepts company
-- C001, pass key example-key and encrypt head example-head. One purchase order and one sale of
-- shop 2, both dated yesterday.
INSERT INTO ExportDataToTRCloud_ConfigSetting(ID, WebService_CompanyID, WebService_PassKey, WebService_EncryptHead,
  WebService_URL_PO, WebService_URL_Sale, WebService_URL_DRO, WebService_URL_Transfer, WebService_URL_ROTransfer,
  WebService_URL_TransferStock, WebService_URL_PrepaidRefund, DocumentTypeForExportToPO, DocumentTypeForExportToDRO,
  DocumentTypeForExportToTransfer, DocumentTypeForExportToROTransfer)
VALUES (1, 'C001', 'example-key', 'example-head', 'http://127.0.0.1:18932/po', 'http://127.0.0.1:18932/sale',
  'http://127.0.0.1:18932/dro', 'http://127.0.0.1:18932/transfer', 'http://127.0.0.1:18932/rotransfer',
  'http://127.0.0.1:18932/transferstock', 'http://127.0.0.1:18932/refund', '1', '2', '3', '4');
INSERT INTO Property VALUES (1);
INSERT INTO ProductLevel(ProductLevelID, ProductLevelCode, ProductLevelName) VALUES (2, 'S01', 'Shop One');
INSERT INTO ProductGroup VALUES (1, 2, 'G1', 'Food', 0);
INSERT INTO ProductDept VALUES (10, 1, 'D10', 'Noodles', 0);
INSERT INTO Products VALUES (100, 10, 'P100', 'Noodle soup', 30);
INSERT INTO DocumentType VALUES (1, 2, 0, 1, 'PO'), (8, 0, 1, 1, 'RC');
INSERT INTO Vendors VALUES (1, 'V001', 'Vendor One', 'vendor@example.com', '0200');
INSERT INTO Materials VALUES (500, 'MAT500', 'Flour');
INSERT INTO PayType VALUES (1, 'CASH', 'Cash', 'Cash', 0);
INSERT INTO Document(DocumentID, ShopID, ProductLevelID, DocumentTypeID, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, VendorID)
  VALUES (1, 2, 2, 1, YEAR(CURDATE() - INTERVAL 1 DAY), MONTH(CURDATE() - INTERVAL 1 DAY), 1, CURDATE() - INTERVAL 1 DAY, 1);
INSERT INTO DocDetail(DocDetailID, DocumentID, ShopID, ProductID, ProductAmount, ProductPricePerUnit, ProductNetPrice, ProductTax)
  VALUES (1, 1, 2, 500, 3, 100, 300, 21);
INSERT INTO OrderTransaction(TransactionID, ComputerID, CloseComputerID, ShopID, SaleDate, ReceiptYear, ReceiptMonth, ReceiptID, ReceiptPayPrice)
  VALUES (1, 1, 1, 2, CURDATE() - INTERVAL 1 DAY, YEAR(CURDATE() - INTERVAL 1 DAY), MONTH(CURDATE() - INTERVAL 1 DAY), 1, 107);
INSERT INTO OrderDetail VALUES (1, 1, 1, 100, 2, 1, 107, 0, 0);
INSERT INTO PayDetail(PayDetailID, TransactionID, ComputerID, PayTypeID, Amount) VALUES (1, 1, 1, 1, 107);
