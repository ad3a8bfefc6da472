-- The back-office database of the Sale By QR Payment page. Safe to load again.
CREATE DATABASE IF NOT EXISTS posbackoffice CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'posweb'@'127.0.0.1' IDENTIFIED BY 'posweb';
GRANT ALL PRIVILEGES ON posbackoffice.* TO 'posweb'@'127.0.0.1';
USE posbackoffice;

CREATE TABLE IF NOT EXISTS Languages (LangID INT PRIMARY KEY, CultureString VARCHAR(20) NOT NULL, FullDateTimeFormat VARCHAR(50) NOT NULL);
INSERT IGNORE INTO Languages VALUES (1, 'en-US', 'dd MMMM yyyy HH:mm:ss');

-- One row: non-zero shows shops as checkboxes grouped by master shop, 0 as one combo.
CREATE TABLE IF NOT EXISTS BackOfficeSetting (DisplayShopByMasterShop TINYINT NOT NULL DEFAULT 0);
INSERT INTO BackOfficeSetting SELECT 0 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM BackOfficeSetting);

CREATE TABLE IF NOT EXISTS ProductLevel (ProductLevelID INT PRIMARY KEY, ProductLevelName VARCHAR(100) NOT NULL,
    IsMasterShop TINYINT NOT NULL DEFAULT 0, MasterShopID INT NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS StaffRoleAccess (StaffRoleID INT NOT NULL, ProductLevelID INT NOT NULL, PRIMARY KEY (StaffRoleID, ProductLevelID));
CREATE TABLE IF NOT EXISTS PayType (PayTypeID INT PRIMARY KEY, DisplayName VARCHAR(100) NULL, IsQRPayment TINYINT NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS OrderTransaction (TransactionID INT NOT NULL, ShopID INT NOT NULL, ReceiptNumber VARCHAR(30) NOT NULL,
    SaleDate DATETIME NOT NULL, PRIMARY KEY (TransactionID, ShopID));
CREATE TABLE IF NOT EXISTS PayDetail (TransactionID INT NOT NULL, ShopID INT NOT NULL, PayTypeID INT NOT NULL, PayAmount DECIMAL(18,2) NOT NULL);
