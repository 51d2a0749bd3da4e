-- Stand-in SAP Business One company database: marketing documents of the purchase side that the jobs use.
-- Header O<X>, lines <X>1, line expenses <X>2, header expenses <X>3, text lines <X>10 (SAPbobsCOM.Documents).

-- purchase orders (22)
CREATE TABLE IF NOT EXISTS OPOR ("DocEntry" INTEGER PRIMARY KEY, "DocNum" INTEGER, "ObjType" NVARCHAR(20), "DocType" NVARCHAR(1) DEFAULT 'I',
  "CANCELED" NVARCHAR(1) DEFAULT 'N', "DocStatus" NVARCHAR(1) DEFAULT 'O', "DocDate" DATE, "DocDueDate" DATE, "CardCode" NVARCHAR(15),
  "CardName" NVARCHAR(100), "NumAtCard" NVARCHAR(100), "Comments" NVARCHAR(254), "JrnlMemo" NVARCHAR(50), "DocTotal" NUMERIC(19,6),
  "BPLId" INTEGER, "draftKey" INTEGER, "DocCur" NVARCHAR(3), "DocRate" NUMERIC(19,6),
  "SlpCode" INTEGER DEFAULT -1, "OwnerCode" INTEGER, "ShipToCode" NVARCHAR(50), "Address2" NVARCHAR(254));
CREATE TABLE IF NOT EXISTS POR1 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "VisOrder" INTEGER, "ObjType" NVARCHAR(20),
  "LineStatus" NVARCHAR(1) DEFAULT 'O', "ItemCode" NVARCHAR(50), "Dscription" NVARCHAR(200), "Quantity" NUMERIC(19,6),
  "OpenQty" NUMERIC(19,6), "Price" NUMERIC(19,6), "LineTotal" NUMERIC(19,6), "WhsCode" NVARCHAR(8), "SlpCode" INTEGER,
  "BaseType" INTEGER DEFAULT -1, "BaseEntry" INTEGER, "BaseLine" INTEGER, "TargetType" INTEGER DEFAULT -1, "TrgetEntry" INTEGER,
  "UseBaseUn" NVARCHAR(1) DEFAULT 'N', "NumPerMsr" NUMERIC(19,6) DEFAULT 1, "unitMsr" NVARCHAR(100), "TotalFrgn" NUMERIC(19,6), "Currency" NVARCHAR(3),
  "PriceBefDi" NUMERIC(19,6), "UomEntry" INTEGER DEFAULT -1, "ShipDate" DATE,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS POR2 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "GroupNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20),
  "ExpnsCode" INTEGER, "LineTotal" NUMERIC(19,6), "BaseGroup" INTEGER, PRIMARY KEY ("DocEntry", "LineNum", "GroupNum"));
CREATE TABLE IF NOT EXISTS POR3 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "ExpnsCode" INTEGER,
  "LineTotal" NUMERIC(19,6), "Status" NVARCHAR(1) DEFAULT 'O', "BaseType" INTEGER DEFAULT -1, "BaseAbsEnt" INTEGER, "BaseLnNum" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS POR10 ("DocEntry" INTEGER NOT NULL, "LineSeq" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "AftLineNum" INTEGER,
  "OrderNum" INTEGER, "LineType" NVARCHAR(1), "LineText" NCLOB, PRIMARY KEY ("DocEntry", "LineSeq"));

-- goods receipts PO (20)
CREATE TABLE IF NOT EXISTS OPDN ("DocEntry" INTEGER PRIMARY KEY, "DocNum" INTEGER, "ObjType" NVARCHAR(20), "DocType" NVARCHAR(1) DEFAULT 'I',
  "CANCELED" NVARCHAR(1) DEFAULT 'N', "DocStatus" NVARCHAR(1) DEFAULT 'O', "DocDate" DATE, "DocDueDate" DATE, "CardCode" NVARCHAR(15),
  "CardName" NVARCHAR(100), "NumAtCard" NVARCHAR(100), "Comments" NVARCHAR(254), "JrnlMemo" NVARCHAR(50), "DocTotal" NUMERIC(19,6),
  "BPLId" INTEGER);
CREATE TABLE IF NOT EXISTS PDN1 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "VisOrder" INTEGER, "ObjType" NVARCHAR(20),
  "LineStatus" NVARCHAR(1) DEFAULT 'O', "ItemCode" NVARCHAR(50), "Dscription" NVARCHAR(200), "Quantity" NUMERIC(19,6),
  "OpenQty" NUMERIC(19,6), "Price" NUMERIC(19,6), "LineTotal" NUMERIC(19,6), "WhsCode" NVARCHAR(8), "SlpCode" INTEGER,
  "BaseType" INTEGER DEFAULT -1, "BaseEntry" INTEGER, "BaseLine" INTEGER, "TargetType" INTEGER DEFAULT -1, "TrgetEntry" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS PDN2 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "GroupNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20),
  "ExpnsCode" INTEGER, "LineTotal" NUMERIC(19,6), "BaseGroup" INTEGER, PRIMARY KEY ("DocEntry", "LineNum", "GroupNum"));
CREATE TABLE IF NOT EXISTS PDN3 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "ExpnsCode" INTEGER,
  "LineTotal" NUMERIC(19,6), "Status" NVARCHAR(1) DEFAULT 'O', "BaseType" INTEGER DEFAULT -1, "BaseAbsEnt" INTEGER, "BaseLnNum" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS PDN10 ("DocEntry" INTEGER NOT NULL, "LineSeq" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "AftLineNum" INTEGER,
  "OrderNum" INTEGER, "LineType" NVARCHAR(1), "LineText" NCLOB, PRIMARY KEY ("DocEntry", "LineSeq"));
