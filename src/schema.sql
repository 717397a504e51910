-- The tables that SummaryMaterialInDocument reads, with just the columns it reads.
CREATE TABLE MaterialDept (MaterialDeptID int NOT NULL PRIMARY KEY, MaterialGroupID int NOT NULL);
CREATE TABLE Materials (MaterialID int NOT NULL PRIMARY KEY, MaterialCode varchar(20) NULL, MaterialName varchar(100) NULL, MaterialDeptID int NOT NULL, Deleted tinyint NOT NULL DEFAULT 0, UnitSmallID int NOT NULL);
CREATE TABLE UnitSmall (UnitSmallID int NOT NULL PRIMARY KEY, UnitSmallName varchar(50) NULL);
CREATE TABLE ProductLevel (ProductLevelID int NOT NULL PRIMARY KEY, ProductLevelCode varchar(50) NULL, ProductLevelName varchar(100) NULL, ProductLevelOrder int NOT NULL DEFAULT 0);
CREATE TABLE DocumentType (DocumentTypeID int NOT NULL, LangID int NOT NULL, ShopID int NOT NULL, ComputerID int NOT NULL, MovementInStock int NOT NULL, PRIMARY KEY (DocumentTypeID, LangID, ShopID, ComputerID));
CREATE TABLE Document (DocumentID int NOT NULL, ShopID int NOT NULL, DocumentTypeID int NOT NULL, DocumentDate date NOT NULL, DocumentStatus int NOT NULL, ProductLevelID int NOT NULL, FromInvID int NOT NULL DEFAULT 0, ToInvID int NOT NULL DEFAULT 0, PRIMARY KEY (DocumentID, ShopID));
CREATE TABLE DocDetail (DocumentID int NOT NULL, ShopID int NOT NULL, ProductID int NOT NULL, UnitSmallAmount decimal(18,4) NOT NULL);
