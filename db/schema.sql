-- The POS tables and columns that the sale report by product group reads.
CREATE TABLE OrderTransaction (TransactionID int NOT NULL, ComputerID int NOT NULL, ShopID int, SaleDate date, ReceiptID int, ReceiptMonth int, ReceiptYear int,
  DocType int, TransactionStatusID int, SessionID int, CloseComputerID int, NoCustomer int, TransactionVATable decimal(18,4), TransactionVAT decimal(18,4),
  TransactionExcludeVAT decimal(18,4), ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4), PRIMARY KEY (TransactionID, ComputerID));
CREATE TABLE OrderDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, ProductID int, ProductSetType int, Amount decimal(18,4),
  PRIMARY KEY (TransactionID, ComputerID, OrderDetailID));
CREATE TABLE OrderDiscountDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, TotalPrice decimal(18,4), TotalRetailPrice decimal(18,4),
  SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4), CouponDiscount decimal(18,4), VoucherDiscount decimal(18,4),
  OtherPercentDiscount decimal(18,4), EachProductOtherDiscount decimal(18,4), PricePromotionDiscount decimal(18,4), PRIMARY KEY (TransactionID, ComputerID, OrderDetailID));
CREATE TABLE OrderTransactionFullTaxInvoice (TransactionID int NOT NULL, ComputerID int NOT NULL, ReceiptID int, ReceiptMonth int, ReceiptYear int, DocType int,
  PRIMARY KEY (TransactionID, ComputerID));
CREATE TABLE Products (ProductID int PRIMARY KEY, ProductDeptID int);
CREATE TABLE ProductDept (ProductDeptID int PRIMARY KEY, ProductGroupID int);
CREATE TABLE ProductGroup (ProductGroupID int PRIMARY KEY, ProductGroupName varchar(200));
CREATE TABLE DocumentType (DocumentTypeID int NOT NULL, ComputerID int NOT NULL, ShopID int NOT NULL, LangID int NOT NULL, DocumentTypeHeader varchar(50),
  PRIMARY KEY (DocumentTypeID, ComputerID, ShopID, LangID));
CREATE TABLE Session (SessionID int NOT NULL, ComputerID int NOT NULL, OpenStaffID int, CloseStaffID int, PRIMARY KEY (SessionID, ComputerID));
CREATE TABLE ComputerName (ComputerID int PRIMARY KEY, RegistrationNumber varchar(50));
CREATE TABLE Staffs (StaffID int PRIMARY KEY, StaffFirstName varchar(50), StaffLastName varchar(50));
CREATE TABLE PayType (TypeID int PRIMARY KEY, PayType varchar(50), IsSale tinyint, IsVAT tinyint);
CREATE TABLE PayDetail (PayDetailID int NOT NULL, TransactionID int NOT NULL, ComputerID int NOT NULL, PayTypeID int, Amount decimal(18,4),
  PrepaidDiscountPercent decimal(18,4), PaymentVAT decimal(18,4), PRIMARY KEY (TransactionID, ComputerID, PayDetailID));
CREATE TABLE Property (PropertyID int PRIMARY KEY, ImportDataToCopyTable tinyint);
