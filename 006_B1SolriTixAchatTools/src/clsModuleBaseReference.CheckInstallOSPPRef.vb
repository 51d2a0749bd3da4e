' Creates, when missing, the SAP Business One user tables MG2S_DVT_OSPP, MG2S_DVT_SPP1 and
' MG2S_DVT_SPP2 through the DI API company object sbocomp, then adds their user fields and
' indexes, so repeated calls add only what is absent. The tables form a chain: SPP1 rows point to
' an OSPP row through OSPP_ID, and SPP2 rows point to an SPP1 row through SPP1_ID. Each step asks
' SBOTools whether the object exists before creating it, so the order matters: tables first, then
' fields, and each index only after the columns it covers. The first failure stops the run and
' leaves its details in the class's LastErrorCode, LastErrorDescription and LastErrorSource
' members, while everything created before it stays in the database.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports MG2S_SBOClass

Partial Public Class clsModuleBaseReference
    Inherits clsModules

    ''' <summary>
    ''' Returns True when every table, field and index checked here exists at the end, False on the
    ''' first failed creation or on any exception. Modif is only ever set to True, never reset, so
    ''' the caller must initialise it and can pass the same variable through several such checks to
    ''' learn whether any metadata was added. Index creation alone does not set Modif. Example: on a
    ''' database where everything already exists, no creation call runs, Modif keeps its incoming
    ''' value and the result is True.
    ''' </summary>
    Private Function CheckInstallOSPPRef(ByRef Modif As Boolean) As Boolean
        ' Both variables are reused by every block below; each block assigns a fresh object from
        ' GetBusinessObject before setting properties, so settings such as LinkedTable or SubType
        ' from one block do not carry into the next.
        Dim UserTable As SAPbobsCOM.UserTablesMD
        Dim UserFields As SAPbobsCOM.UserFieldsMD

        ' Wrapping the whole sequence means a COM or runtime exception from any step is turned
        ' into a False result instead of escaping to the caller.
        Try

            ' --> Table UDT 
            If SBOTools.UDTExists("MG2S_DVT_OSPP") = False Then
                ' All three tables are created before any field, because every field and link
                ' below names one of these tables and would fail if it were missing.
                UserTable = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                UserTable.TableName = "MG2S_DVT_OSPP"
                UserTable.TableDescription = "SolriTix : OSPP (Refs)"
                ' bott_NoObject registers a plain user table that is not bound to a user-defined
                ' object, so rows are handled directly rather than through a UDO.
                UserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                ' Add returns 0 on success; any other value means the DI API refused the table,
                ' and GetLastError then copies its code and message into the shared error members
                ' while LastErrorSource records which step failed.
                If UserTable.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDT MG2S_DVT_OSPP"
                    Return False
                End If
                ' The COM reference is released right after a successful Add, so only one metadata
                ' object is held at a time before the next GetBusinessObject call.
                If System.Runtime.InteropServices.Marshal.IsComObject(UserTable) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserTable)
                ' Set only when something was actually created, which lets the caller tell a no-op
                ' run from one that changed the database structure.
                Modif = True
            End If
            ' Same create-if-missing pattern as the first table; if the first table was created
            ' and this one fails, the run ends with the first table in place and a later call
            ' resumes here.
            If SBOTools.UDTExists("MG2S_DVT_SPP1") = False Then
                UserTable = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                UserTable.TableName = "MG2S_DVT_SPP1"
                UserTable.TableDescription = "SolriTix : SPP1 (Refs)"
                UserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                If UserTable.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDT MG2S_DVT_SPP1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserTable) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserTable)
                Modif = True
            End If
            ' Third table of the chain; it must exist before the SPP1_ID field and the SPP2 index
            ' further down refer to it.
            If SBOTools.UDTExists("MG2S_DVT_SPP2") = False Then
                UserTable = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                UserTable.TableName = "MG2S_DVT_SPP2"
                UserTable.TableDescription = "SolriTix : SPP2 (Refs)"
                UserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                If UserTable.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDT MG2S_DVT_SPP2"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserTable) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserTable)
                Modif = True
            End If

            ' --> Champ ID
            If SBOTools.UDFExists("MG2S_DVT_OSPP", "ID") = False Then
                ' An ID column is added to each of the three tables, and each gets its own index
                ' afterwards.
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_OSPP"
                UserFields.Name = "ID"
                UserFields.Description = "ID"
                ' Numeric field with EditSize 10; ListNum below uses the same type with EditSize
                ' 5.
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                UserFields.EditSize = 10
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF ID pour MG2S_DVT_OSPP"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If
            If SBOTools.UDFExists("MG2S_DVT_SPP1", "ID") = False Then
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP1"
                UserFields.Name = "ID"
                UserFields.Description = "ID"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                UserFields.EditSize = 10
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF ID pour MG2S_DVT_SPP1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If
            If SBOTools.UDFExists("MG2S_DVT_SPP2", "ID") = False Then
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP2"
                UserFields.Name = "ID"
                UserFields.Description = "ID"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                UserFields.EditSize = 10
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF ID pour MG2S_DVT_SPP2"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' IndexExists is given the database table name with the "@" prefix while CreateIndex
            ' below gets the bare name; new index checks must follow the same pairing. The index
            ' is built only now, after all three ID fields exist.
            If SBOTools.IndexExists("@MG2S_DVT_OSPP", "IID") = False Then
                ' A non-zero result from CreateIndex is handled like a failed Add, with the error
                ' read from the company object and the step recorded in LastErrorSource; no Modif
                ' change happens on this path.
                If SBOTools.CreateIndex("MG2S_DVT_OSPP", "IID", "ID", True) <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création Index pour ID sur MG2S_DVT_OSPP"
                    Return False
                End If
            End If
            ' Same IID index on the ID column, for the SPP1 table.
            If SBOTools.IndexExists("@MG2S_DVT_SPP1", "IID") = False Then
                If SBOTools.CreateIndex("MG2S_DVT_SPP1", "IID", "ID", True) <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création Index pour ID sur MG2S_DVT_SPP1"
                    Return False
                End If
            End If
            ' Same IID index on the ID column, for the SPP2 table.
            If SBOTools.IndexExists("@MG2S_DVT_SPP2", "IID") = False Then
                If SBOTools.CreateIndex("MG2S_DVT_SPP2", "IID", "ID", True) <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création Index pour ID sur MG2S_DVT_SPP2"
                    Return False
                End If
            End If

            ' --> Champ CardCode
            If SBOTools.UDFExists("MG2S_DVT_OSPP", "ItemCode") = False Then
                ' Both ItemCode and CardCode are created before the IKey index, since that index
                ' covers these two columns.
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_OSPP"
                UserFields.Name = "ItemCode"
                UserFields.Description = "Code Article"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UserFields.EditSize = 100
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF ItemCode pour MG2S_DVT_OSPP"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If
            If SBOTools.UDFExists("MG2S_DVT_OSPP", "CardCode") = False Then
                ' Alpha field with EditSize 100, matching ItemCode and the Currency fields.
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_OSPP"
                UserFields.Name = "CardCode"
                UserFields.Description = "Code partenaire"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UserFields.EditSize = 100
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF CardCode pour MG2S_DVT_OSPP"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' Checked after both key columns exist; on a later run where the fields already exist,
            ' only the missing index is added.
            If SBOTools.IndexExists("@MG2S_DVT_OSPP", "IKey") = False Then
                ' The column list is one comma-separated string; here the key is CardCode first,
                ' then ItemCode, so one OSPP row is identified by the pair of partner code and
                ' item code.
                If SBOTools.CreateIndex("MG2S_DVT_OSPP", "IKey", "CardCode,ItemCode", True) <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création Index pour CardCode,ItemCode sur MG2S_DVT_OSPP"
                    Return False
                End If
            End If

            ' --> Champ ListNum
            If SBOTools.UDFExists("MG2S_DVT_OSPP", "ListNum") = False Then
                ' Numeric with EditSize 5, narrower than the ID fields' 10.
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_OSPP"
                UserFields.Name = "ListNum"
                UserFields.Description = "Liste de Prix"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                UserFields.EditSize = 5
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF ListNum pour MG2S_DVT_OSPP"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ Price
            If SBOTools.UDFExists("MG2S_DVT_OSPP", "Price") = False Then
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_OSPP"
                UserFields.Name = "Price"
                UserFields.Description = "Prix"
                ' Float fields take their kind from SubType rather than a size: st_Price here,
                ' st_Percentage for Discount and st_Quantity for Amount.
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
                UserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF Price pour MG2S_DVT_OSPP"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ Currency
            If SBOTools.UDFExists("MG2S_DVT_OSPP", "Currency") = False Then
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_OSPP"
                UserFields.Name = "Currency"
                UserFields.Description = "Devise"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                ' Same Alpha EditSize 100 as the code fields above.
                UserFields.EditSize = 100
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF Currency pour MG2S_DVT_OSPP"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ Discount
            If SBOTools.UDFExists("MG2S_DVT_OSPP", "Discount") = False Then
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_OSPP"
                UserFields.Name = "Discount"
                UserFields.Description = "Remise"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
                ' Percentage subtype of the float type, used for Discount in all three tables.
                UserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Percentage
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF Discount pour MG2S_DVT_OSPP"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ AutoUpdate
            If SBOTools.UDFExists("MG2S_DVT_OSPP", "AutoUpdate") = False Then
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_OSPP"
                UserFields.Name = "AutoUpdate"
                UserFields.Description = "Mise à jour automatique"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                ' Uses Size 1 rather than EditSize, giving a one-character Alpha column.
                UserFields.Size = 1
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF AutoUpdate pour MG2S_DVT_OSPP"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ OSPP_ID
            If SBOTools.UDFExists("MG2S_DVT_SPP1", "OSPP_ID") = False Then
                ' LinkedTable points to MG2S_DVT_OSPP, which is guaranteed to exist at this point
                ' because every table was created at the top; without that, this Add would have no
                ' target to link to.
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP1"
                UserFields.Name = "OSPP_ID"
                UserFields.Description = "OSPP_ID"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                ' Alpha link field with Size 30; SPP1_ID on SPP2 is declared the same way.
                UserFields.Size = 30
                UserFields.LinkedTable = "MG2S_DVT_OSPP"
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF OSPP_ID pour MG2S_DVT_SPP1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ ListNum
            If SBOTools.UDFExists("MG2S_DVT_SPP1", "ListNum") = False Then
                ' SPP1 repeats the pricing columns of OSPP (ListNum, Price, Currency, Discount,
                ' AutoUpdate) with the same types and sizes.
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP1"
                UserFields.Name = "ListNum"
                UserFields.Description = "Liste de Prix"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                UserFields.EditSize = 5
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF ListNum pour MG2S_DVT_SPP1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ Price
            If SBOTools.UDFExists("MG2S_DVT_SPP1", "Price") = False Then
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP1"
                UserFields.Name = "Price"
                UserFields.Description = "Prix"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
                UserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF Price pour MG2S_DVT_SPP1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ Currency
            If SBOTools.UDFExists("MG2S_DVT_SPP1", "Currency") = False Then
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP1"
                UserFields.Name = "Currency"
                UserFields.Description = "Devise"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UserFields.EditSize = 100
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF Currency pour MG2S_DVT_SPP1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ Discount
            If SBOTools.UDFExists("MG2S_DVT_SPP1", "Discount") = False Then
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP1"
                UserFields.Name = "Discount"
                UserFields.Description = "Remise"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
                UserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Percentage
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF Discount pour MG2S_DVT_SPP1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ FromDate
            If SBOTools.UDFExists("MG2S_DVT_SPP1", "FromDate") = False Then
                ' Date fields set no size; FromDate must exist before the SPP1 IKey index that
                ' follows.
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP1"
                UserFields.Name = "FromDate"
                UserFields.Description = "Date Début"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Date
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF FromDate pour MG2S_DVT_SPP1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' Placed between FromDate and ToDate because the key covers only OSPP_ID and FromDate;
            ' ToDate is not part of it and can be added afterwards.
            If SBOTools.IndexExists("@MG2S_DVT_SPP1", "IKey") = False Then
                ' Key order is OSPP_ID then FromDate, so each SPP1 row is identified by its parent
                ' OSPP reference and its start date.
                If SBOTools.CreateIndex("MG2S_DVT_SPP1", "IKey", "OSPP_ID,FromDate", True) <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création Index pour OSPP_ID,FromDate sur MG2S_DVT_SPP1"
                    Return False
                End If
            End If

            ' --> Champ ToDate
            If SBOTools.UDFExists("MG2S_DVT_SPP1", "ToDate") = False Then
                ' ToDate has no index and sits outside the key, so its creation order relative to
                ' the remaining fields does not matter.
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP1"
                UserFields.Name = "ToDate"
                UserFields.Description = "Date Fin"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Date
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF ToDate pour MG2S_DVT_SPP1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ AutoUpdate
            If SBOTools.UDFExists("MG2S_DVT_SPP1", "AutoUpdate") = False Then
                ' Same one-character AutoUpdate column as on OSPP.
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP1"
                UserFields.Name = "AutoUpdate"
                UserFields.Description = "Mise à jour automatique"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UserFields.Size = 1
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF AutoUpdate pour MG2S_DVT_SPP1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ SPP1_ID
            If SBOTools.UDFExists("MG2S_DVT_SPP2", "SPP1_ID") = False Then
                ' Links SPP2 rows to MG2S_DVT_SPP1, mirroring how OSPP_ID links SPP1 to OSPP; the
                ' target table was created at the top.
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP2"
                UserFields.Name = "SPP1_ID"
                UserFields.Description = "SPP1_ID"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UserFields.Size = 30
                UserFields.LinkedTable = "MG2S_DVT_SPP1"
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF SPP1_ID pour MG2S_DVT_SPP2"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ Qty
            If SBOTools.UDFExists("MG2S_DVT_SPP2", "Amount") = False Then
                ' The column is named Amount even though its description and subtype describe a
                ' quantity; SBOTools checks and the index below use the name Amount.
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP2"
                UserFields.Name = "Amount"
                UserFields.Description = "Quantité"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
                UserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF Price pour MG2S_DVT_SPP2"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' Built only after SPP1_ID and Amount exist, since both columns make up this key.
            If SBOTools.IndexExists("@MG2S_DVT_SPP2", "IKey") = False Then
                ' Key order is SPP1_ID then Amount, so each SPP2 row is identified by its parent
                ' SPP1 reference and its Amount value.
                If SBOTools.CreateIndex("MG2S_DVT_SPP2", "IKey", "SPP1_ID,Amount", True) <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création Index pour OSPP_ID,FromDate sur MG2S_DVT_SPP2"
                    Return False
                End If
            End If

            ' --> Champ Price
            If SBOTools.UDFExists("MG2S_DVT_SPP2", "Price") = False Then
                ' The remaining SPP2 fields are outside the key, so they are added after the
                ' index.
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP2"
                UserFields.Name = "Price"
                UserFields.Description = "Prix"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
                UserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF Price pour MG2S_DVT_SPP2"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ Currency
            If SBOTools.UDFExists("MG2S_DVT_SPP2", "Currency") = False Then
                ' Same Alpha EditSize 100 as Currency on the other two tables.
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP2"
                UserFields.Name = "Currency"
                UserFields.Description = "Devise"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UserFields.EditSize = 100
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF Currency pour MG2S_DVT_SPP2"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

            ' --> Champ Discount
            If SBOTools.UDFExists("MG2S_DVT_SPP2", "Discount") = False Then
                ' Last creation step; if it succeeds or the field already exists, control falls
                ' through to the final Return True.
                UserFields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserFields.TableName = "MG2S_DVT_SPP2"
                UserFields.Name = "Discount"
                UserFields.Description = "Remise"
                UserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
                UserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Percentage
                If UserFields.Add <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF Discount pour MG2S_DVT_SPP2"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserFields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFields)
                Modif = True
            End If

        Catch ex As Exception
            ' -1 marks a failure that came from an exception rather than from a DI API Add or
            ' CreateIndex result, where the code comes from GetLastError.
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = ex.Source
            ' Only this path fills LastStackTrace; the DI API failure paths above leave it as it
            ' was, so callers should not read it as belonging to the latest error unless the code
            ' is -1.
            LastStackTrace = ex.StackTrace
            Return False
        End Try
        ' Reached only when no step returned False and no exception occurred, meaning every table,
        ' field and index checked here now exists.
        Return True
    End Function

End Class
