-- Stand-in SAP Business One company database: what 006's BaseRef module and 001 read besides the core schema.
-- The languages of the translations (OLNG: the user languages by short name).
CREATE TABLE IF NOT EXISTS OLNG ("Code" INTEGER PRIMARY KEY, "Name" NVARCHAR(100), "ShortName" NVARCHAR(10));
