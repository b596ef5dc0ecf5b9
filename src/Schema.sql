-- The tables that the jobs and the stand-ins in stubs/ use, with just the columns they read.
CREATE TABLE OrderTransaction (
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  ShopID INT NOT NULL DEFAULT 0,
  SaleDate DATE NULL,
  PaidTime DATETIME NULL,
  TransactionStatusID INT NOT NULL DEFAULT 0,
  MemberDiscountID INT NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID)
);
CREATE TABLE OrderDetail (
  OrderDetailID INT NOT NULL,
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  ProductID INT NOT NULL,
  ProductSetType INT NOT NULL DEFAULT 0,
  OrderStatusID INT NOT NULL DEFAULT 1,
  Amount DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
);
CREATE TABLE OrderDiscountDetail (
  OrderDetailID INT NOT NULL,
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  SalePrice DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
);
CREATE TABLE Products (
  ProductID INT NOT NULL PRIMARY KEY,
  ProductCode VARCHAR(50) NOT NULL
);
CREATE TABLE ProductLevel (
  ProductLevelID INT NOT NULL PRIMARY KEY,
  ProductLevelName VARCHAR(100) NOT NULL,
  IsShop TINYINT NOT NULL DEFAULT 0,
  IsInv TINYINT NOT NULL DEFAULT 0
);
CREATE TABLE MemberTopSaleProduct (
  MemberID INT NOT NULL,
  ProductCode VARCHAR(50) NOT NULL,
  SaleAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (MemberID, ProductCode)
);
CREATE TABLE MemberSaleHistory (
  MemberID INT NOT NULL,
  SaleDate DATE NULL,
  VisitTime DATETIME NULL,
  ShopID INT NOT NULL DEFAULT 0,
  ShopName VARCHAR(100) NULL,
  SalePrice DECIMAL(18,4) NOT NULL DEFAULT 0
);
CREATE TABLE DocumentType (
  DocumentTypeID INT NOT NULL PRIMARY KEY,
  IsSaleDocument TINYINT NOT NULL DEFAULT 0
);
CREATE TABLE Document (
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  DocumentDate DATE NULL,
  PRIMARY KEY (DocumentID, ShopID)
);
CREATE TABLE DocumentDetail (
  DocumentDetailID INT NOT NULL,
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  PRIMARY KEY (DocumentDetailID, DocumentID, ShopID)
);
