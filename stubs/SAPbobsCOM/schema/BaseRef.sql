-- Stand-in SAP Business One company database: what 006's BaseRef module and 001 read besides the core schema.
-- The languages of the translations (OLNG: the user languages by short name).
CREATE TABLE IF NOT EXISTS OLNG ("Code" INTEGER PRIMARY KEY, "Name" NVARCHAR(100), "ShortName" NVARCHAR(10));
-- The currencies (OCRN), with the company's main currency.
CREATE TABLE IF NOT EXISTS OCRN ("CurrCode" NVARCHAR(3) PRIMARY KEY, "CurrName" NVARCHAR(20));
INSERT INTO OCRN SELECT "MainCurncy", "MainCurncy" FROM OADM WHERE NOT EXISTS (SELECT 1 FROM OCRN);
-- The items' intrastat extension (ITM10): the stand-in keeps its values on the item's row (IItemIntrastatExtension).
CREATE VIEW IF NOT EXISTS ITM10 AS SELECT "ItemCode", "ISCommCode", "ISWeight" FROM OITM;
