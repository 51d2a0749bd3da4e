-- Stand-in SAP Business One company database: the sales and purchase documents that 003_QualeLia's document-line
-- update tool follows to base and target lines, besides those of the other schema files (quotations, orders,
-- purchase quotations, drafts: Achat.sql; purchase orders, goods receipts: 010): header O<X>, lines <X>1, line and
-- header expenses <X>2, <X>3, text lines <X>10, the same shape as the purchase documents, as the DI objects read them.

-- deliveries (15)
CREATE TABLE IF NOT EXISTS ODLN ("DocEntry" INTEGER PRIMARY KEY, "DocNum" INTEGER, "ObjType" NVARCHAR(20), "DocType" NVARCHAR(1) DEFAULT 'I',
  "CANCELED" NVARCHAR(1) DEFAULT 'N', "DocStatus" NVARCHAR(1) DEFAULT 'O', "DocDate" DATE, "DocDueDate" DATE, "CardCode" NVARCHAR(15),
  "CardName" NVARCHAR(100), "NumAtCard" NVARCHAR(100), "Comments" NVARCHAR(254), "JrnlMemo" NVARCHAR(50), "DocTotal" NUMERIC(19,6),
  "BPLId" INTEGER);
CREATE TABLE IF NOT EXISTS DLN1 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "VisOrder" INTEGER, "ObjType" NVARCHAR(20),
  "LineStatus" NVARCHAR(1) DEFAULT 'O', "ItemCode" NVARCHAR(50), "Dscription" NVARCHAR(200), "Quantity" NUMERIC(19,6),
  "OpenQty" NUMERIC(19,6), "Price" NUMERIC(19,6), "LineTotal" NUMERIC(19,6), "WhsCode" NVARCHAR(8), "SlpCode" INTEGER,
  "BaseType" INTEGER DEFAULT -1, "BaseEntry" INTEGER, "BaseLine" INTEGER, "TargetType" INTEGER DEFAULT -1, "TrgetEntry" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS DLN2 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "GroupNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20),
  "ExpnsCode" INTEGER, "LineTotal" NUMERIC(19,6), "BaseGroup" INTEGER, PRIMARY KEY ("DocEntry", "LineNum", "GroupNum"));
CREATE TABLE IF NOT EXISTS DLN3 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "ExpnsCode" INTEGER,
  "LineTotal" NUMERIC(19,6), "Status" NVARCHAR(1) DEFAULT 'O', "BaseType" INTEGER DEFAULT -1, "BaseAbsEnt" INTEGER, "BaseLnNum" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS DLN10 ("DocEntry" INTEGER NOT NULL, "LineSeq" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "AftLineNum" INTEGER,
  "OrderNum" INTEGER, "LineType" NVARCHAR(1), "LineText" NCLOB, PRIMARY KEY ("DocEntry", "LineSeq"));

-- returns (16)
CREATE TABLE IF NOT EXISTS ORDN ("DocEntry" INTEGER PRIMARY KEY, "DocNum" INTEGER, "ObjType" NVARCHAR(20), "DocType" NVARCHAR(1) DEFAULT 'I',
  "CANCELED" NVARCHAR(1) DEFAULT 'N', "DocStatus" NVARCHAR(1) DEFAULT 'O', "DocDate" DATE, "DocDueDate" DATE, "CardCode" NVARCHAR(15),
  "CardName" NVARCHAR(100), "NumAtCard" NVARCHAR(100), "Comments" NVARCHAR(254), "JrnlMemo" NVARCHAR(50), "DocTotal" NUMERIC(19,6),
  "BPLId" INTEGER);
CREATE TABLE IF NOT EXISTS RDN1 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "VisOrder" INTEGER, "ObjType" NVARCHAR(20),
  "LineStatus" NVARCHAR(1) DEFAULT 'O', "ItemCode" NVARCHAR(50), "Dscription" NVARCHAR(200), "Quantity" NUMERIC(19,6),
  "OpenQty" NUMERIC(19,6), "Price" NUMERIC(19,6), "LineTotal" NUMERIC(19,6), "WhsCode" NVARCHAR(8), "SlpCode" INTEGER,
  "BaseType" INTEGER DEFAULT -1, "BaseEntry" INTEGER, "BaseLine" INTEGER, "TargetType" INTEGER DEFAULT -1, "TrgetEntry" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS RDN2 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "GroupNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20),
  "ExpnsCode" INTEGER, "LineTotal" NUMERIC(19,6), "BaseGroup" INTEGER, PRIMARY KEY ("DocEntry", "LineNum", "GroupNum"));
CREATE TABLE IF NOT EXISTS RDN3 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "ExpnsCode" INTEGER,
  "LineTotal" NUMERIC(19,6), "Status" NVARCHAR(1) DEFAULT 'O', "BaseType" INTEGER DEFAULT -1, "BaseAbsEnt" INTEGER, "BaseLnNum" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS RDN10 ("DocEntry" INTEGER NOT NULL, "LineSeq" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "AftLineNum" INTEGER,
  "OrderNum" INTEGER, "LineType" NVARCHAR(1), "LineText" NCLOB, PRIMARY KEY ("DocEntry", "LineSeq"));

-- A/R invoices (13)
CREATE TABLE IF NOT EXISTS OINV ("DocEntry" INTEGER PRIMARY KEY, "DocNum" INTEGER, "ObjType" NVARCHAR(20), "DocType" NVARCHAR(1) DEFAULT 'I',
  "CANCELED" NVARCHAR(1) DEFAULT 'N', "DocStatus" NVARCHAR(1) DEFAULT 'O', "DocDate" DATE, "DocDueDate" DATE, "CardCode" NVARCHAR(15),
  "CardName" NVARCHAR(100), "NumAtCard" NVARCHAR(100), "Comments" NVARCHAR(254), "JrnlMemo" NVARCHAR(50), "DocTotal" NUMERIC(19,6),
  "BPLId" INTEGER);
CREATE TABLE IF NOT EXISTS INV1 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "VisOrder" INTEGER, "ObjType" NVARCHAR(20),
  "LineStatus" NVARCHAR(1) DEFAULT 'O', "ItemCode" NVARCHAR(50), "Dscription" NVARCHAR(200), "Quantity" NUMERIC(19,6),
  "OpenQty" NUMERIC(19,6), "Price" NUMERIC(19,6), "LineTotal" NUMERIC(19,6), "WhsCode" NVARCHAR(8), "SlpCode" INTEGER,
  "BaseType" INTEGER DEFAULT -1, "BaseEntry" INTEGER, "BaseLine" INTEGER, "TargetType" INTEGER DEFAULT -1, "TrgetEntry" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS INV2 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "GroupNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20),
  "ExpnsCode" INTEGER, "LineTotal" NUMERIC(19,6), "BaseGroup" INTEGER, PRIMARY KEY ("DocEntry", "LineNum", "GroupNum"));
CREATE TABLE IF NOT EXISTS INV3 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "ExpnsCode" INTEGER,
  "LineTotal" NUMERIC(19,6), "Status" NVARCHAR(1) DEFAULT 'O', "BaseType" INTEGER DEFAULT -1, "BaseAbsEnt" INTEGER, "BaseLnNum" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS INV10 ("DocEntry" INTEGER NOT NULL, "LineSeq" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "AftLineNum" INTEGER,
  "OrderNum" INTEGER, "LineType" NVARCHAR(1), "LineText" NCLOB, PRIMARY KEY ("DocEntry", "LineSeq"));

-- A/R credit notes (14)
CREATE TABLE IF NOT EXISTS ORIN ("DocEntry" INTEGER PRIMARY KEY, "DocNum" INTEGER, "ObjType" NVARCHAR(20), "DocType" NVARCHAR(1) DEFAULT 'I',
  "CANCELED" NVARCHAR(1) DEFAULT 'N', "DocStatus" NVARCHAR(1) DEFAULT 'O', "DocDate" DATE, "DocDueDate" DATE, "CardCode" NVARCHAR(15),
  "CardName" NVARCHAR(100), "NumAtCard" NVARCHAR(100), "Comments" NVARCHAR(254), "JrnlMemo" NVARCHAR(50), "DocTotal" NUMERIC(19,6),
  "BPLId" INTEGER);
CREATE TABLE IF NOT EXISTS RIN1 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "VisOrder" INTEGER, "ObjType" NVARCHAR(20),
  "LineStatus" NVARCHAR(1) DEFAULT 'O', "ItemCode" NVARCHAR(50), "Dscription" NVARCHAR(200), "Quantity" NUMERIC(19,6),
  "OpenQty" NUMERIC(19,6), "Price" NUMERIC(19,6), "LineTotal" NUMERIC(19,6), "WhsCode" NVARCHAR(8), "SlpCode" INTEGER,
  "BaseType" INTEGER DEFAULT -1, "BaseEntry" INTEGER, "BaseLine" INTEGER, "TargetType" INTEGER DEFAULT -1, "TrgetEntry" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS RIN2 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "GroupNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20),
  "ExpnsCode" INTEGER, "LineTotal" NUMERIC(19,6), "BaseGroup" INTEGER, PRIMARY KEY ("DocEntry", "LineNum", "GroupNum"));
CREATE TABLE IF NOT EXISTS RIN3 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "ExpnsCode" INTEGER,
  "LineTotal" NUMERIC(19,6), "Status" NVARCHAR(1) DEFAULT 'O', "BaseType" INTEGER DEFAULT -1, "BaseAbsEnt" INTEGER, "BaseLnNum" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS RIN10 ("DocEntry" INTEGER NOT NULL, "LineSeq" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "AftLineNum" INTEGER,
  "OrderNum" INTEGER, "LineType" NVARCHAR(1), "LineText" NCLOB, PRIMARY KEY ("DocEntry", "LineSeq"));

-- goods returns (21)
CREATE TABLE IF NOT EXISTS ORPD ("DocEntry" INTEGER PRIMARY KEY, "DocNum" INTEGER, "ObjType" NVARCHAR(20), "DocType" NVARCHAR(1) DEFAULT 'I',
  "CANCELED" NVARCHAR(1) DEFAULT 'N', "DocStatus" NVARCHAR(1) DEFAULT 'O', "DocDate" DATE, "DocDueDate" DATE, "CardCode" NVARCHAR(15),
  "CardName" NVARCHAR(100), "NumAtCard" NVARCHAR(100), "Comments" NVARCHAR(254), "JrnlMemo" NVARCHAR(50), "DocTotal" NUMERIC(19,6),
  "BPLId" INTEGER);
CREATE TABLE IF NOT EXISTS RPD1 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "VisOrder" INTEGER, "ObjType" NVARCHAR(20),
  "LineStatus" NVARCHAR(1) DEFAULT 'O', "ItemCode" NVARCHAR(50), "Dscription" NVARCHAR(200), "Quantity" NUMERIC(19,6),
  "OpenQty" NUMERIC(19,6), "Price" NUMERIC(19,6), "LineTotal" NUMERIC(19,6), "WhsCode" NVARCHAR(8), "SlpCode" INTEGER,
  "BaseType" INTEGER DEFAULT -1, "BaseEntry" INTEGER, "BaseLine" INTEGER, "TargetType" INTEGER DEFAULT -1, "TrgetEntry" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS RPD2 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "GroupNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20),
  "ExpnsCode" INTEGER, "LineTotal" NUMERIC(19,6), "BaseGroup" INTEGER, PRIMARY KEY ("DocEntry", "LineNum", "GroupNum"));
CREATE TABLE IF NOT EXISTS RPD3 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "ExpnsCode" INTEGER,
  "LineTotal" NUMERIC(19,6), "Status" NVARCHAR(1) DEFAULT 'O', "BaseType" INTEGER DEFAULT -1, "BaseAbsEnt" INTEGER, "BaseLnNum" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS RPD10 ("DocEntry" INTEGER NOT NULL, "LineSeq" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "AftLineNum" INTEGER,
  "OrderNum" INTEGER, "LineType" NVARCHAR(1), "LineText" NCLOB, PRIMARY KEY ("DocEntry", "LineSeq"));

-- A/P invoices (18)
CREATE TABLE IF NOT EXISTS OPCH ("DocEntry" INTEGER PRIMARY KEY, "DocNum" INTEGER, "ObjType" NVARCHAR(20), "DocType" NVARCHAR(1) DEFAULT 'I',
  "CANCELED" NVARCHAR(1) DEFAULT 'N', "DocStatus" NVARCHAR(1) DEFAULT 'O', "DocDate" DATE, "DocDueDate" DATE, "CardCode" NVARCHAR(15),
  "CardName" NVARCHAR(100), "NumAtCard" NVARCHAR(100), "Comments" NVARCHAR(254), "JrnlMemo" NVARCHAR(50), "DocTotal" NUMERIC(19,6),
  "BPLId" INTEGER);
CREATE TABLE IF NOT EXISTS PCH1 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "VisOrder" INTEGER, "ObjType" NVARCHAR(20),
  "LineStatus" NVARCHAR(1) DEFAULT 'O', "ItemCode" NVARCHAR(50), "Dscription" NVARCHAR(200), "Quantity" NUMERIC(19,6),
  "OpenQty" NUMERIC(19,6), "Price" NUMERIC(19,6), "LineTotal" NUMERIC(19,6), "WhsCode" NVARCHAR(8), "SlpCode" INTEGER,
  "BaseType" INTEGER DEFAULT -1, "BaseEntry" INTEGER, "BaseLine" INTEGER, "TargetType" INTEGER DEFAULT -1, "TrgetEntry" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS PCH2 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "GroupNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20),
  "ExpnsCode" INTEGER, "LineTotal" NUMERIC(19,6), "BaseGroup" INTEGER, PRIMARY KEY ("DocEntry", "LineNum", "GroupNum"));
CREATE TABLE IF NOT EXISTS PCH3 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "ExpnsCode" INTEGER,
  "LineTotal" NUMERIC(19,6), "Status" NVARCHAR(1) DEFAULT 'O', "BaseType" INTEGER DEFAULT -1, "BaseAbsEnt" INTEGER, "BaseLnNum" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS PCH10 ("DocEntry" INTEGER NOT NULL, "LineSeq" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "AftLineNum" INTEGER,
  "OrderNum" INTEGER, "LineType" NVARCHAR(1), "LineText" NCLOB, PRIMARY KEY ("DocEntry", "LineSeq"));

-- A/P credit notes (19)
CREATE TABLE IF NOT EXISTS ORPC ("DocEntry" INTEGER PRIMARY KEY, "DocNum" INTEGER, "ObjType" NVARCHAR(20), "DocType" NVARCHAR(1) DEFAULT 'I',
  "CANCELED" NVARCHAR(1) DEFAULT 'N', "DocStatus" NVARCHAR(1) DEFAULT 'O', "DocDate" DATE, "DocDueDate" DATE, "CardCode" NVARCHAR(15),
  "CardName" NVARCHAR(100), "NumAtCard" NVARCHAR(100), "Comments" NVARCHAR(254), "JrnlMemo" NVARCHAR(50), "DocTotal" NUMERIC(19,6),
  "BPLId" INTEGER);
CREATE TABLE IF NOT EXISTS RPC1 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "VisOrder" INTEGER, "ObjType" NVARCHAR(20),
  "LineStatus" NVARCHAR(1) DEFAULT 'O', "ItemCode" NVARCHAR(50), "Dscription" NVARCHAR(200), "Quantity" NUMERIC(19,6),
  "OpenQty" NUMERIC(19,6), "Price" NUMERIC(19,6), "LineTotal" NUMERIC(19,6), "WhsCode" NVARCHAR(8), "SlpCode" INTEGER,
  "BaseType" INTEGER DEFAULT -1, "BaseEntry" INTEGER, "BaseLine" INTEGER, "TargetType" INTEGER DEFAULT -1, "TrgetEntry" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS RPC2 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "GroupNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20),
  "ExpnsCode" INTEGER, "LineTotal" NUMERIC(19,6), "BaseGroup" INTEGER, PRIMARY KEY ("DocEntry", "LineNum", "GroupNum"));
CREATE TABLE IF NOT EXISTS RPC3 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "ExpnsCode" INTEGER,
  "LineTotal" NUMERIC(19,6), "Status" NVARCHAR(1) DEFAULT 'O', "BaseType" INTEGER DEFAULT -1, "BaseAbsEnt" INTEGER, "BaseLnNum" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS RPC10 ("DocEntry" INTEGER NOT NULL, "LineSeq" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "AftLineNum" INTEGER,
  "OrderNum" INTEGER, "LineType" NVARCHAR(1), "LineText" NCLOB, PRIMARY KEY ("DocEntry", "LineSeq"));
