-- Stand-in SAP Business One company database (SQLite): system tables that the stand-in and the jobs use.
-- Every schema/*.sql file is run at each Company.Connect, in name order: CREATE ... IF NOT EXISTS only.
CREATE TABLE IF NOT EXISTS DUMMY ("DUMMY" NVARCHAR(1));
INSERT INTO DUMMY SELECT 'X' WHERE NOT EXISTS (SELECT 1 FROM DUMMY);

-- company details
CREATE TABLE IF NOT EXISTS OADM ("CompnyName" NVARCHAR(100), "MainCurncy" NVARCHAR(3), "SysCurrncy" NVARCHAR(3));
INSERT INTO OADM SELECT 'SBO Stand-in', 'EUR', 'EUR' WHERE NOT EXISTS (SELECT 1 FROM OADM);

-- user tables (name without "@"), user fields (+ valid values), user keys
CREATE TABLE IF NOT EXISTS OUTB ("TableName" NVARCHAR(20) PRIMARY KEY, "Descr" NVARCHAR(30), "ObjectType" INTEGER);
CREATE TABLE IF NOT EXISTS CUFD ("TableID" NVARCHAR(20) NOT NULL, "FieldID" INTEGER NOT NULL, "AliasID" NVARCHAR(50), "Descr" NVARCHAR(80),
  "TypeID" NVARCHAR(1), "EditType" NVARCHAR(1), "SizeID" INTEGER, "EditSize" INTEGER, "Dflt" NVARCHAR(254), "NotNull" NVARCHAR(1),
  "RTable" NVARCHAR(20), PRIMARY KEY ("TableID", "FieldID"));
CREATE TABLE IF NOT EXISTS UFD1 ("TableID" NVARCHAR(20) NOT NULL, "FieldID" INTEGER NOT NULL, "IndexID" INTEGER NOT NULL,
  "FldValue" NVARCHAR(254), "Descr" NVARCHAR(254), PRIMARY KEY ("TableID", "FieldID", "IndexID"));
CREATE TABLE IF NOT EXISTS OUKD ("TableName" NVARCHAR(20) NOT NULL, "KeyId" INTEGER NOT NULL, "KeyName" NVARCHAR(50), "UniqueKey" NVARCHAR(1),
  PRIMARY KEY ("TableName", "KeyId"));
CREATE TABLE IF NOT EXISTS UKD1 ("TableName" NVARCHAR(20) NOT NULL, "KeyId" INTEGER NOT NULL, "ColAlias" NVARCHAR(50));

-- business partners and their groups
CREATE TABLE IF NOT EXISTS OCRG ("GroupCode" INTEGER PRIMARY KEY, "GroupName" NVARCHAR(20), "GroupType" NVARCHAR(1));
CREATE TABLE IF NOT EXISTS OCRD ("CardCode" NVARCHAR(15) PRIMARY KEY, "CardName" NVARCHAR(100), "CardType" NVARCHAR(1),
  "GroupCode" INTEGER, "Currency" NVARCHAR(3), "validFor" NVARCHAR(1) DEFAULT 'Y');

-- items and warehouses
CREATE TABLE IF NOT EXISTS OITM ("ItemCode" NVARCHAR(50) PRIMARY KEY, "ItemName" NVARCHAR(100), "InvntItem" NVARCHAR(1) DEFAULT 'Y',
  "PrchseItem" NVARCHAR(1) DEFAULT 'Y', "SellItem" NVARCHAR(1) DEFAULT 'Y', "CardCode" NVARCHAR(15), "FrgnName" NVARCHAR(100),
  "ItmsGrpCod" INTEGER, "CodeBars" NVARCHAR(254), "SuppCatNum" NVARCHAR(50), "BuyUnitMsr" NVARCHAR(100), "SalUnitMsr" NVARCHAR(100),
  "InvntryUom" NVARCHAR(100), "validFor" NVARCHAR(1) DEFAULT 'Y', "frozenFor" NVARCHAR(1) DEFAULT 'N', "ISCommCode" INTEGER,
  "ISWeight" NUMERIC(19,6));
CREATE TABLE IF NOT EXISTS OWHS ("WhsCode" NVARCHAR(8) PRIMARY KEY, "WhsName" NVARCHAR(100));

-- freight / additional expense codes
CREATE TABLE IF NOT EXISTS OEXD ("ExpnsCode" INTEGER PRIMARY KEY, "ExpnsName" NVARCHAR(20));

-- sales employees
CREATE TABLE IF NOT EXISTS OSLP ("SlpCode" INTEGER PRIMARY KEY, "SlpName" NVARCHAR(155));
