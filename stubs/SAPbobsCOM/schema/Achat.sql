-- Stand-in SAP Business One company database: the marketing documents that the Achat module (006) reads and writes
-- beside the purchase orders: sales quotations (23), sales orders (17), purchase quotations (540000006) and drafts (112),
-- with the header and line columns its queries name; the document history ADOC (log instances).

-- sales quotations (23)
CREATE TABLE IF NOT EXISTS OQUT ("DocEntry" INTEGER PRIMARY KEY, "DocNum" INTEGER, "ObjType" NVARCHAR(20), "DocType" NVARCHAR(1) DEFAULT 'I',
  "CANCELED" NVARCHAR(1) DEFAULT 'N', "DocStatus" NVARCHAR(1) DEFAULT 'O', "DocDate" DATE, "DocDueDate" DATE, "CardCode" NVARCHAR(15),
  "CardName" NVARCHAR(100), "NumAtCard" NVARCHAR(100), "Comments" NVARCHAR(254), "JrnlMemo" NVARCHAR(50), "DocTotal" NUMERIC(19,6),
  "BPLId" INTEGER, "DocCur" NVARCHAR(3), "DocRate" NUMERIC(19,6), "draftKey" INTEGER, "PQTGrpNum" INTEGER, "ShipToCode" NVARCHAR(50), "Address2" NVARCHAR(254),
  "SlpCode" INTEGER DEFAULT -1, "OwnerCode" INTEGER, "ReqDate" DATE, "Series" INTEGER DEFAULT 1);
CREATE TABLE IF NOT EXISTS QUT1 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "VisOrder" INTEGER, "ObjType" NVARCHAR(20),
  "LineStatus" NVARCHAR(1) DEFAULT 'O', "ItemCode" NVARCHAR(50), "Dscription" NVARCHAR(200), "Quantity" NUMERIC(19,6),
  "OpenQty" NUMERIC(19,6), "Price" NUMERIC(19,6), "LineTotal" NUMERIC(19,6), "WhsCode" NVARCHAR(8), "SlpCode" INTEGER,
  "BaseType" INTEGER DEFAULT -1, "BaseEntry" INTEGER, "BaseLine" INTEGER, "TargetType" INTEGER DEFAULT -1, "TrgetEntry" INTEGER,
  "UseBaseUn" NVARCHAR(1) DEFAULT 'N', "NumPerMsr" NUMERIC(19,6) DEFAULT 1, "unitMsr" NVARCHAR(100), "UomEntry" INTEGER DEFAULT -1, "ShipDate" DATE,
  "LineType" NVARCHAR(1) DEFAULT 'R', "Currency" NVARCHAR(3), "TotalFrgn" NUMERIC(19,6), "PQTReqQty" NUMERIC(19,6), "GrossBuyPr" NUMERIC(19,6), "PriceBefDi" NUMERIC(19,6), "InvQty" NUMERIC(19,6),
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS QUT2 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "GroupNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20),
  "ExpnsCode" INTEGER, "LineTotal" NUMERIC(19,6), "TotalFrgn" NUMERIC(19,6), "BaseGroup" INTEGER, PRIMARY KEY ("DocEntry", "LineNum", "GroupNum"));
CREATE TABLE IF NOT EXISTS QUT3 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "ExpnsCode" INTEGER,
  "LineTotal" NUMERIC(19,6), "Status" NVARCHAR(1) DEFAULT 'O', "BaseType" INTEGER DEFAULT -1, "BaseAbsEnt" INTEGER, "BaseLnNum" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS QUT10 ("DocEntry" INTEGER NOT NULL, "LineSeq" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "AftLineNum" INTEGER,
  "OrderNum" INTEGER, "LineType" NVARCHAR(1), "LineText" NCLOB, PRIMARY KEY ("DocEntry", "LineSeq"));

-- sales orders (17)
CREATE TABLE IF NOT EXISTS ORDR ("DocEntry" INTEGER PRIMARY KEY, "DocNum" INTEGER, "ObjType" NVARCHAR(20), "DocType" NVARCHAR(1) DEFAULT 'I',
  "CANCELED" NVARCHAR(1) DEFAULT 'N', "DocStatus" NVARCHAR(1) DEFAULT 'O', "DocDate" DATE, "DocDueDate" DATE, "CardCode" NVARCHAR(15),
  "CardName" NVARCHAR(100), "NumAtCard" NVARCHAR(100), "Comments" NVARCHAR(254), "JrnlMemo" NVARCHAR(50), "DocTotal" NUMERIC(19,6),
  "BPLId" INTEGER, "DocCur" NVARCHAR(3), "DocRate" NUMERIC(19,6), "draftKey" INTEGER, "PQTGrpNum" INTEGER, "ShipToCode" NVARCHAR(50), "Address2" NVARCHAR(254),
  "SlpCode" INTEGER DEFAULT -1, "OwnerCode" INTEGER, "ReqDate" DATE, "Series" INTEGER DEFAULT 1);
CREATE TABLE IF NOT EXISTS RDR1 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "VisOrder" INTEGER, "ObjType" NVARCHAR(20),
  "LineStatus" NVARCHAR(1) DEFAULT 'O', "ItemCode" NVARCHAR(50), "Dscription" NVARCHAR(200), "Quantity" NUMERIC(19,6),
  "OpenQty" NUMERIC(19,6), "Price" NUMERIC(19,6), "LineTotal" NUMERIC(19,6), "WhsCode" NVARCHAR(8), "SlpCode" INTEGER,
  "BaseType" INTEGER DEFAULT -1, "BaseEntry" INTEGER, "BaseLine" INTEGER, "TargetType" INTEGER DEFAULT -1, "TrgetEntry" INTEGER,
  "UseBaseUn" NVARCHAR(1) DEFAULT 'N', "NumPerMsr" NUMERIC(19,6) DEFAULT 1, "unitMsr" NVARCHAR(100), "UomEntry" INTEGER DEFAULT -1, "ShipDate" DATE,
  "LineType" NVARCHAR(1) DEFAULT 'R', "Currency" NVARCHAR(3), "TotalFrgn" NUMERIC(19,6), "PQTReqQty" NUMERIC(19,6), "GrossBuyPr" NUMERIC(19,6), "PriceBefDi" NUMERIC(19,6), "InvQty" NUMERIC(19,6),
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS RDR2 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "GroupNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20),
  "ExpnsCode" INTEGER, "LineTotal" NUMERIC(19,6), "TotalFrgn" NUMERIC(19,6), "BaseGroup" INTEGER, PRIMARY KEY ("DocEntry", "LineNum", "GroupNum"));
CREATE TABLE IF NOT EXISTS RDR3 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "ExpnsCode" INTEGER,
  "LineTotal" NUMERIC(19,6), "Status" NVARCHAR(1) DEFAULT 'O', "BaseType" INTEGER DEFAULT -1, "BaseAbsEnt" INTEGER, "BaseLnNum" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS RDR10 ("DocEntry" INTEGER NOT NULL, "LineSeq" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "AftLineNum" INTEGER,
  "OrderNum" INTEGER, "LineType" NVARCHAR(1), "LineText" NCLOB, PRIMARY KEY ("DocEntry", "LineSeq"));

-- purchase quotations (540000006)
CREATE TABLE IF NOT EXISTS OPQT ("DocEntry" INTEGER PRIMARY KEY, "DocNum" INTEGER, "ObjType" NVARCHAR(20), "DocType" NVARCHAR(1) DEFAULT 'I',
  "CANCELED" NVARCHAR(1) DEFAULT 'N', "DocStatus" NVARCHAR(1) DEFAULT 'O', "DocDate" DATE, "DocDueDate" DATE, "CardCode" NVARCHAR(15),
  "CardName" NVARCHAR(100), "NumAtCard" NVARCHAR(100), "Comments" NVARCHAR(254), "JrnlMemo" NVARCHAR(50), "DocTotal" NUMERIC(19,6),
  "BPLId" INTEGER, "DocCur" NVARCHAR(3), "DocRate" NUMERIC(19,6), "draftKey" INTEGER, "PQTGrpNum" INTEGER, "ShipToCode" NVARCHAR(50), "Address2" NVARCHAR(254),
  "SlpCode" INTEGER DEFAULT -1, "OwnerCode" INTEGER, "ReqDate" DATE, "Series" INTEGER DEFAULT 1);
CREATE TABLE IF NOT EXISTS PQT1 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "VisOrder" INTEGER, "ObjType" NVARCHAR(20),
  "LineStatus" NVARCHAR(1) DEFAULT 'O', "ItemCode" NVARCHAR(50), "Dscription" NVARCHAR(200), "Quantity" NUMERIC(19,6),
  "OpenQty" NUMERIC(19,6), "Price" NUMERIC(19,6), "LineTotal" NUMERIC(19,6), "WhsCode" NVARCHAR(8), "SlpCode" INTEGER,
  "BaseType" INTEGER DEFAULT -1, "BaseEntry" INTEGER, "BaseLine" INTEGER, "TargetType" INTEGER DEFAULT -1, "TrgetEntry" INTEGER,
  "UseBaseUn" NVARCHAR(1) DEFAULT 'N', "NumPerMsr" NUMERIC(19,6) DEFAULT 1, "unitMsr" NVARCHAR(100), "UomEntry" INTEGER DEFAULT -1, "ShipDate" DATE,
  "LineType" NVARCHAR(1) DEFAULT 'R', "Currency" NVARCHAR(3), "TotalFrgn" NUMERIC(19,6), "PQTReqQty" NUMERIC(19,6), "GrossBuyPr" NUMERIC(19,6), "PriceBefDi" NUMERIC(19,6), "InvQty" NUMERIC(19,6),
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS PQT2 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "GroupNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20),
  "ExpnsCode" INTEGER, "LineTotal" NUMERIC(19,6), "TotalFrgn" NUMERIC(19,6), "BaseGroup" INTEGER, PRIMARY KEY ("DocEntry", "LineNum", "GroupNum"));
CREATE TABLE IF NOT EXISTS PQT3 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "ExpnsCode" INTEGER,
  "LineTotal" NUMERIC(19,6), "Status" NVARCHAR(1) DEFAULT 'O', "BaseType" INTEGER DEFAULT -1, "BaseAbsEnt" INTEGER, "BaseLnNum" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS PQT10 ("DocEntry" INTEGER NOT NULL, "LineSeq" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "AftLineNum" INTEGER,
  "OrderNum" INTEGER, "LineType" NVARCHAR(1), "LineText" NCLOB, PRIMARY KEY ("DocEntry", "LineSeq"));

-- drafts (112)
CREATE TABLE IF NOT EXISTS ODRF ("DocEntry" INTEGER PRIMARY KEY, "DocNum" INTEGER, "ObjType" NVARCHAR(20), "DocType" NVARCHAR(1) DEFAULT 'I',
  "CANCELED" NVARCHAR(1) DEFAULT 'N', "DocStatus" NVARCHAR(1) DEFAULT 'O', "DocDate" DATE, "DocDueDate" DATE, "CardCode" NVARCHAR(15),
  "CardName" NVARCHAR(100), "NumAtCard" NVARCHAR(100), "Comments" NVARCHAR(254), "JrnlMemo" NVARCHAR(50), "DocTotal" NUMERIC(19,6),
  "BPLId" INTEGER, "DocCur" NVARCHAR(3), "DocRate" NUMERIC(19,6), "draftKey" INTEGER, "PQTGrpNum" INTEGER, "ShipToCode" NVARCHAR(50), "Address2" NVARCHAR(254),
  "SlpCode" INTEGER DEFAULT -1, "OwnerCode" INTEGER, "ReqDate" DATE, "Series" INTEGER DEFAULT 1);
CREATE TABLE IF NOT EXISTS DRF1 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "VisOrder" INTEGER, "ObjType" NVARCHAR(20),
  "LineStatus" NVARCHAR(1) DEFAULT 'O', "ItemCode" NVARCHAR(50), "Dscription" NVARCHAR(200), "Quantity" NUMERIC(19,6),
  "OpenQty" NUMERIC(19,6), "Price" NUMERIC(19,6), "LineTotal" NUMERIC(19,6), "WhsCode" NVARCHAR(8), "SlpCode" INTEGER,
  "BaseType" INTEGER DEFAULT -1, "BaseEntry" INTEGER, "BaseLine" INTEGER, "TargetType" INTEGER DEFAULT -1, "TrgetEntry" INTEGER,
  "UseBaseUn" NVARCHAR(1) DEFAULT 'N', "NumPerMsr" NUMERIC(19,6) DEFAULT 1, "unitMsr" NVARCHAR(100), "UomEntry" INTEGER DEFAULT -1, "ShipDate" DATE,
  "LineType" NVARCHAR(1) DEFAULT 'R', "Currency" NVARCHAR(3), "TotalFrgn" NUMERIC(19,6), "PQTReqQty" NUMERIC(19,6), "GrossBuyPr" NUMERIC(19,6), "PriceBefDi" NUMERIC(19,6), "InvQty" NUMERIC(19,6),
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS DRF2 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "GroupNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20),
  "ExpnsCode" INTEGER, "LineTotal" NUMERIC(19,6), "TotalFrgn" NUMERIC(19,6), "BaseGroup" INTEGER, PRIMARY KEY ("DocEntry", "LineNum", "GroupNum"));
CREATE TABLE IF NOT EXISTS DRF3 ("DocEntry" INTEGER NOT NULL, "LineNum" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "ExpnsCode" INTEGER,
  "LineTotal" NUMERIC(19,6), "Status" NVARCHAR(1) DEFAULT 'O', "BaseType" INTEGER DEFAULT -1, "BaseAbsEnt" INTEGER, "BaseLnNum" INTEGER,
  PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE IF NOT EXISTS DRF10 ("DocEntry" INTEGER NOT NULL, "LineSeq" INTEGER NOT NULL, "ObjType" NVARCHAR(20), "AftLineNum" INTEGER,
  "OrderNum" INTEGER, "LineType" NVARCHAR(1), "LineText" NCLOB, PRIMARY KEY ("DocEntry", "LineSeq"));

-- document history: one row per saved version of a document
CREATE TABLE IF NOT EXISTS ADOC ("ObjType" NVARCHAR(20) NOT NULL, "DocEntry" INTEGER NOT NULL, "LogInstanc" INTEGER NOT NULL,
  "DocNum" INTEGER, "UpdateDate" DATE, PRIMARY KEY ("ObjType", "DocEntry", "LogInstanc"));

-- units of measure, ship-to addresses of partners, employees, exchange rates (read by the purchase assistant and the
-- table functions)
CREATE TABLE IF NOT EXISTS OUOM ("UomEntry" INTEGER PRIMARY KEY, "UomCode" NVARCHAR(20), "UomName" NVARCHAR(100));
-- the manual unit that every company holds (items without a unit group)
INSERT INTO OUOM SELECT -1, 'Manual', 'Manual' WHERE NOT EXISTS (SELECT 1 FROM OUOM WHERE "UomEntry"=-1);
CREATE TABLE IF NOT EXISTS CRD1 ("CardCode" NVARCHAR(15) NOT NULL, "Address" NVARCHAR(50) NOT NULL, "AdresType" NVARCHAR(1) NOT NULL,
  "Street" NVARCHAR(100), "Block" NVARCHAR(100), "ZipCode" NVARCHAR(20), "City" NVARCHAR(100), "Country" NVARCHAR(3),
  PRIMARY KEY ("CardCode", "Address", "AdresType"));
CREATE TABLE IF NOT EXISTS OHEM ("empID" INTEGER PRIMARY KEY, "lastName" NVARCHAR(50), "firstName" NVARCHAR(50), "userId" INTEGER,
  "salesPrson" INTEGER);
CREATE TABLE IF NOT EXISTS ORTT ("RateDate" DATE NOT NULL, "Currency" NVARCHAR(3) NOT NULL, "Rate" NUMERIC(19,6),
  PRIMARY KEY ("RateDate", "Currency"));
