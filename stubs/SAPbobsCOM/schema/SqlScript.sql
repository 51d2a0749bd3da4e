-- Stand-in only: the functions and procedures that the project creates in SQLScript (HANA), kept as written (SqlScript.vb).
CREATE TABLE IF NOT EXISTS SQLSCRIPT_OBJECTS (Name TEXT PRIMARY KEY COLLATE NOCASE, Type TEXT NOT NULL, Definition TEXT NOT NULL);
