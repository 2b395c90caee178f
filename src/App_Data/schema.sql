-- Tables that the barcode page reads; the caller's table (MaterialID, qty) is made by the caller.
CREATE TABLE IF NOT EXISTS products (
  ProductID INT PRIMARY KEY,
  ProductCode VARCHAR(50),
  ProductName1 VARCHAR(255),
  ProductName2 VARCHAR(255),
  ProductBarcode VARCHAR(50),
  Deleted TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS productprice (
  ProductID INT NOT NULL,
  SaleMode INT NOT NULL,
  ProductPrice DECIMAL(12,2),
  PRIMARY KEY (ProductID, SaleMode)
);

CREATE TABLE IF NOT EXISTS barcodesupplierinfo (
  BarcodeSupplierID INT PRIMARY KEY,
  SupplierName VARCHAR(255),
  SupplierInfo VARCHAR(255)
);

CREATE TABLE IF NOT EXISTS companyprofile (
  CompanyID INT PRIMARY KEY,
  CompanyName VARCHAR(255),
  CompanyAddress1 VARCHAR(255),
  CompanyAddress2 VARCHAR(255),
  CompanyCity VARCHAR(100),
  CompanyZipcode VARCHAR(20)
);

CREATE TABLE IF NOT EXISTS barcodedetail (
  MaterialID INT PRIMARY KEY,
  ProductID INT NOT NULL,
  ProductSupplierID INT,
  CompanyID INT,
  BarcodeProductType INT,
  BarcodeProductTypeName VARCHAR(100),
  ProductTypeText VARCHAR(255),
  BarcodeAmount VARCHAR(50),
  BarcodeUnit VARCHAR(50),
  BarcodeReferenceNumber VARCHAR(50),
  DocumentNumber VARCHAR(50),
  DocumentLOT VARCHAR(50)
);
