-- Tables of the inventory database (MariaDB). The head office's database has the same tables.
CREATE TABLE formatparam (langid INT PRIMARY KEY, materialqtyformat VARCHAR(30) NOT NULL, currencyformat VARCHAR(30) NOT NULL);
CREATE TABLE programpropertyvalue (programtypeid INT, shopid INT, propertyid INT, keyid INT, propertyvalue INT NOT NULL DEFAULT 0,
  PRIMARY KEY (programtypeid, shopid, propertyid, keyid));
CREATE TABLE shop_data (shopid INT PRIMARY KEY, shopname VARCHAR(100) NOT NULL DEFAULT '',
  ipaddress VARCHAR(100) NOT NULL DEFAULT '', databasename VARCHAR(100) NOT NULL DEFAULT '');
CREATE TABLE staffroleinventory (staffroleid INT, shopid INT, PRIMARY KEY (staffroleid, shopid));
CREATE TABLE vendors (vendorid INT PRIMARY KEY, vendorgroupid INT NOT NULL DEFAULT 0, shopid INT NOT NULL DEFAULT 0,
  vendorname VARCHAR(100) NOT NULL DEFAULT '', vendorcreditday INT, vendortermofpayment INT);
CREATE TABLE unitsmall (unitsmallid INT PRIMARY KEY, unitsmallname VARCHAR(50) NOT NULL DEFAULT '');
CREATE TABLE unitlarge (unitlargeid INT PRIMARY KEY, unitlargename VARCHAR(50) NOT NULL DEFAULT '', unitsmallid INT NOT NULL,
  unitlargeratio DECIMAL(18,4) NOT NULL DEFAULT 1);
CREATE TABLE materials (materialid INT PRIMARY KEY, materialcode VARCHAR(50) NOT NULL DEFAULT '', materialname VARCHAR(200) NOT NULL DEFAULT '',
  suppliermaterialcode VARCHAR(50) NOT NULL DEFAULT '', unitsmallid INT NOT NULL, materialvattype INT NOT NULL DEFAULT 0);
-- movementinstock: 1 adds to the stock, -1 takes from it, 0 leaves it.
CREATE TABLE documenttype (documenttypeid INT PRIMARY KEY, documenttypename VARCHAR(100) NOT NULL DEFAULT '',
  movementinstock INT NOT NULL DEFAULT 0, isusecompareform TINYINT NOT NULL DEFAULT 0,
  canreceiveamountuptopercent DECIMAL(18,2) NOT NULL DEFAULT 0, caneditdocdetailonlyamount INT NOT NULL DEFAULT 0,
  requestonlinemode INT NOT NULL DEFAULT 0);
CREATE TABLE documenttemplatesetting (documenttypeid INT PRIMARY KEY, usepricecolumn INT NOT NULL DEFAULT 0);
CREATE TABLE documenttemplate (templateid INT, templateshopid INT, templatename VARCHAR(100) NOT NULL DEFAULT '',
  vendorid INT NOT NULL DEFAULT 0, PRIMARY KEY (templateid, templateshopid));
CREATE TABLE documenttemplatedetail (templateid INT, templateshopid INT, materialid INT, unitlargeid INT NOT NULL,
  amount DECIMAL(18,4) NOT NULL DEFAULT 0, priceperunit DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (templateid, templateshopid, materialid));
CREATE TABLE documenttemplatehidematerial (templateid INT, templateshopid INT, materialid INT,
  PRIMARY KEY (templateid, templateshopid, materialid));
-- documentstatus: 1 open, 2 approved, 99 cancelled.
CREATE TABLE document (documentid INT, shopid INT, documenttypeid INT NOT NULL, documentdate DATE NOT NULL, duedate DATE NOT NULL,
  documentstatus INT NOT NULL DEFAULT 1, refdocumentid INT NOT NULL DEFAULT 0, refdocumentshopid INT NOT NULL DEFAULT 0,
  vendorid INT NOT NULL DEFAULT 0, vendorgroupid INT NOT NULL DEFAULT 0, vendorshopid INT NOT NULL DEFAULT 0,
  termofpayment INT NOT NULL DEFAULT 0, creditday INT NOT NULL DEFAULT 0, staffid INT NOT NULL DEFAULT 0,
  PRIMARY KEY (documentid, shopid));
-- vattype: 0 no VAT, 1 exclude, 2 include. unitsmallamount is productamount in the material's small unit.
CREATE TABLE docdetail (docdetailid INT AUTO_INCREMENT PRIMARY KEY, documentid INT NOT NULL, shopid INT NOT NULL, materialid INT NOT NULL,
  unitlargeid INT NOT NULL, productamount DECIMAL(18,4) NOT NULL DEFAULT 0, unitsmallamount DECIMAL(18,4) NOT NULL DEFAULT 0,
  priceperunit DECIMAL(18,4) NOT NULL DEFAULT 0, discountamount DECIMAL(18,4) NOT NULL DEFAULT 0,
  discountpercent DECIMAL(18,4) NOT NULL DEFAULT 0, vattype INT NOT NULL DEFAULT 0, ext1 VARCHAR(255) NOT NULL DEFAULT '',
  UNIQUE (documentid, shopid, materialid));
CREATE TABLE docdetailtemp (documentid INT NOT NULL, shopid INT NOT NULL, materialid INT NOT NULL, productamount DECIMAL(18,4) NOT NULL DEFAULT 0);
-- The stock in the small unit at the start of a month.
CREATE TABLE stockbalance (shopid INT, materialid INT, balanceyear INT, balancemonth INT, amount DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (shopid, materialid, balanceyear, balancemonth));
CREATE TABLE documentaverage (documenttypeid INT NOT NULL, documentmonth INT NOT NULL, documentyear INT NOT NULL, shopid INT NOT NULL);
CREATE TABLE Zenvovex_EstimatePurchaseByUnitSetting (materialid INT NOT NULL, unitsmallid INT NOT NULL, UnitsmallAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  unitlargeid INT NOT NULL, UnitLargeName VARCHAR(50) NOT NULL DEFAULT '', UnitSmallRatio DECIMAL(18,4) NOT NULL DEFAULT 1);
