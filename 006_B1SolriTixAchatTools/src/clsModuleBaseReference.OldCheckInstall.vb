' Makes sure the company database has the user tables, user fields and index needed to keep item
' master data in a generic user table, then runs CheckInstallOSPPRef and returns its result. First
' it builds two lists of item attributes: the writable properties of the DI API Items interface,
' read by reflection, and the user fields defined on items. Next it creates the four user tables
' and the fixed fields of the price-line, parameter and map tables. Each item attribute is then
' given a number in @IXVINOR_DVT_OITM_P and a matching FieldN column in @IXVINOR_DVT_OITM. Every
' object is checked for existence before it is created, so a rerun only adds what is missing.
Imports MG2S_ClassLib
Imports MG2S_SBOClass
Imports System.Reflection

Partial Public Class clsModuleBaseReference : Inherits clsModules

    ''' <summary>
    ''' Returns False at the first DI API failure or exception, with LastErrorCode,
    ''' LastErrorDescription and LastErrorSource filled in. Anything created before that point stays
    ''' in the database, and the existence checks skip it on the next run. Modif is only ever set to
    ''' True here, never back to False, so when nothing is created the caller keeps whatever value
    ''' it passed in.
    ''' </summary>
    Public Function OldCheckInstall(ByRef Modif As Boolean) As Boolean

        Dim oUDF As SAPbobsCOM.UserFieldsMD
        Dim oUDT As SAPbobsCOM.UserTablesMD
        ' Maps each kept Items property name to its .NET type name, for example "ItemName" to
        ' "System.String". The type name later decides the column type of that property's FieldN
        ' column.
        Dim oOITMFields As Hashtable
        ' oOWTQFields maps each item user field name to its BoFieldTypes member name, such as
        ' "db_Alpha". The second mapping loop matches on that text.
        Dim oITM1Fields As Hashtable, oOWTQFields As Hashtable
        Dim oItems As SAPbobsCOM.Items
        Dim oTmpItems As Type
        Dim I As Integer
        Dim Prop As PropertyInfo
        Dim oRs As SAPbobsCOM.Recordset
        Dim Fld As SAPbobsCOM.Field
        Dim sUDTFld As String, sUDFFld As String, sUDTType As String

        Try

            oOITMFields = New Hashtable
            oITM1Fields = New Hashtable
            oOWTQFields = New Hashtable
            ' The Items business object is fetched only to read the user fields defined on items;
            ' it is released right after.
            oItems = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
            ' Looks the type up by assembly-qualified name. The second argument (False) makes a
            ' failed lookup return Nothing instead of throwing, and the third (True) ignores case.
            ' The Interop.SAPbobsCOM assembly must load under that name for the reflection below
            ' to work.
            oTmpItems = Type.GetType("SAPbobsCOM.Items,Interop.SAPbobsCOM", False, True)
            ' Properties are read from the IItems interface, because the interop class exposes the
            ' Items members through that interface.
            For Each Prop In oTmpItems.GetInterface("IItems").GetProperties()
                ' A property whose type name starts with "SAPbobsCOM" is kept only if that name
                ' starts with "SAPbobsCOM.Bo" or ends with "Enum". Any other SAPbobsCOM type, such
                ' as a child object, reaches Continue For and is skipped. For example,
                ' SAPbobsCOM.BoYesNoEnum is kept, and types outside SAPbobsCOM, such as
                ' System.String, skip these tests entirely.
                If Prop.PropertyType.ToString.StartsWith("SAPbobsCOM") Then
                    If Not Prop.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") Then
                        If Not Prop.PropertyType.ToString.Substring("SAPbobsCOM.".Length).EndsWith("Enum") Then
                            Continue For
                        End If
                    End If
                End If
                ' Only writable properties are recorded. The indexed "Properties" member is left
                ' out and replaced by the 64 numbered entries added next. Hashtable.Add throws on
                ' a duplicate key, which lands in the Catch block and gives a False result.
                If Prop.CanWrite And Prop.Name <> "Properties" Then
                    oOITMFields.Add(Prop.Name, Prop.PropertyType.ToString)
                End If
            Next 'Initialisation de la maquette des champs
            ' Adds Property1 to Property64 as yes/no enums, so each one later becomes a
            ' one-character column with the values "0" and "1".
            For I = 1 To 64
                oOITMFields.Add("Property" & I.ToString, "SAPbobsCOM.BoYesNoEnum")
            Next 'Base property
            ' Fld.Type.ToString yields the enum member name, for example "db_Float", and this text
            ' is what the second mapping loop's Select Case compares against.
            For Each Fld In oItems.UserFields.Fields
                oOWTQFields.Add(Fld.Name, Fld.Type.ToString)
            Next 'User Champs à joins
            ' COM objects from the DI API are released explicitly as soon as they are done with,
            ' rather than left to garbage collection. The DI API can refuse metadata changes while
            ' other business objects are still held.
            If System.Runtime.InteropServices.Marshal.IsComObject(oItems) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oItems)
            oItems = Nothing

            ' User tables are created before any of their fields, because a field Add needs its
            ' table to exist. In SQL these tables carry an "@" prefix, as in
            ' "@IXVINOR_DVT_OITM_P".
            If Not SBOTools.UDTExists("IXVINOR_DVT_OITM_P") Then
                ' Every table block follows one pattern: get an oUserTables object, set its name,
                ' description and bott_NoObject type (a plain table not bound to a registered
                ' object), call Add, and on failure record the error and stop.
                oUDT = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                oUDT.TableName = "IXVINOR_DVT_OITM_P"
                oUDT.TableDescription = "SolriTix : Params OITM"
                oUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                ' Add returns 0 on success. Any other value is an error, and GetLastError then
                ' fills the code and description fields by reference.
                If oUDT.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDT IXVINOR_DVT_OITM_P"
                    Return False
                End If
                ' Released only after a successful Add; on failure the method has already
                ' returned.
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDT) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDT)
                ' Any creation marks Modif so the caller knows the database schema changed.
                Modif = True
            End If
            If Not SBOTools.UDTExists("IXVINOR_DVT_MAPS") Then
                oUDT = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                oUDT.TableName = "IXVINOR_DVT_MAPS"
                oUDT.TableDescription = "SolriTix : Règles de map."
                oUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                If oUDT.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDT IXVINOR_DVT_MAPS"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDT) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDT)
                Modif = True
            End If
            ' IXVINOR_DVT_OITM must exist before ParentKey is added, because ParentKey links to
            ' it.
            If Not SBOTools.UDTExists("IXVINOR_DVT_OITM") Then
                oUDT = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                oUDT.TableName = "IXVINOR_DVT_OITM"
                oUDT.TableDescription = "SolriTix : OITM (Refs)"
                oUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                If oUDT.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDT IXVINOR_DVT_OITM"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDT) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDT)
                Modif = True
            End If
            If Not SBOTools.UDTExists("IXVINOR_DVT_ITM1") Then
                oUDT = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                oUDT.TableName = "IXVINOR_DVT_ITM1"
                oUDT.TableDescription = "SolriTix : ITM1 (Refs)"
                oUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                If oUDT.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDT IXVINOR_DVT_ITM1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDT) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDT)
                Modif = True
            End If

            ' The fields of the price-line table @IXVINOR_DVT_ITM1 follow. ParentKey is
            ' alphanumeric and holds up to 8 characters.
            If Not SBOTools.UDFExists("IXVINOR_DVT_ITM1", "ParentKey") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_ITM1"
                oUDF.Name = "ParentKey"
                oUDF.Description = "Parent Key"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.EditSize = 8
                ' ParentKey values refer to the Code of rows in IXVINOR_DVT_OITM, tying each price
                ' line to its item row.
                oUDF.LinkedTable = "IXVINOR_DVT_OITM"
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF ParentKey pour IXVINOR_DVT_ITM1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' Price list number stored as a numeric field of up to 5 digits.
            If Not SBOTools.UDFExists("IXVINOR_DVT_ITM1", "PriceList") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_ITM1"
                oUDF.Name = "PriceList"
                oUDF.Description = "Numéro liste prix"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                oUDF.EditSize = 5
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF PriceList pour IXVINOR_DVT_ITM1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' Price amount for the line.
            If Not SBOTools.UDFExists("IXVINOR_DVT_ITM1", "Price") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_ITM1"
                oUDF.Name = "Price"
                oUDF.Description = "Prix"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Float
                ' The st_Price subtype makes the client format this float with the company's price
                ' decimals.
                oUDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF Price pour IXVINOR_DVT_ITM1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' Currency code, up to 10 characters.
            If Not SBOTools.UDFExists("IXVINOR_DVT_ITM1", "Currency") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_ITM1"
                oUDF.Name = "Currency"
                oUDF.Description = "Devise"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.EditSize = 10
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF ParentKey pour IXVINOR_DVT_ITM1"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' IXVINOR_DVT_OITM_P maps a property name (UDT_Prop) to a number (UDT_ZU); number 12
            ' means the column Field12 in IXVINOR_DVT_OITM.
            If Not SBOTools.UDFExists("IXVINOR_DVT_OITM_P", "UDT_ZU") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_OITM_P"
                oUDF.Name = "UDT_ZU"
                oUDF.Description = "Num ZU Ref"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                oUDF.EditSize = 5
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF UDT_ZU pour IXVINOR_DVT_OITM_P"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' UDT_Prop holds the attribute name that both mapping loops look up, up to 100
            ' characters. Each mapping row pairs one such name with its UDT_ZU number.
            If Not SBOTools.UDFExists("IXVINOR_DVT_OITM_P", "UDT_Prop") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_OITM_P"
                oUDF.Name = "UDT_Prop"
                oUDF.Description = "Nom Propriété DI"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.Size = 100
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF UDT_Prop pour IXVINOR_DVT_OITM_P"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' Aff is a mandatory one-character flag that accepts "Y" or "N" and defaults to "N".
            If Not SBOTools.UDFExists("IXVINOR_DVT_OITM_P", "Aff") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_OITM_P"
                oUDF.Name = "Aff"
                oUDF.Description = "Affiché dans liste"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.Size = 1
                oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
                ' Filling ValidValues works like this: Value and Description set the current
                ' entry, Add appends a new blank entry, and the following pair fills that new
                ' entry. So two values need one Add call and three values need two.
                oUDF.ValidValues.Value = "Y"
                oUDF.ValidValues.Description = "Oui"
                oUDF.ValidValues.Add()
                oUDF.ValidValues.Value = "N"
                oUDF.ValidValues.Description = "Non"
                ' The default must be one of the listed values, since the field is mandatory.
                oUDF.DefaultValue = "N"
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF Aff pour IXVINOR_DVT_OITM_P"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' Display name, up to 250 characters.
            If Not SBOTools.UDFExists("IXVINOR_DVT_OITM_P", "AffName") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_OITM_P"
                oUDF.Name = "AffName"
                oUDF.Description = "Nom Affiché"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.Size = 250
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF Aff pour IXVINOR_DVT_OITM_P"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' Display order, stored as a numeric field of up to 5 digits.
            If Not SBOTools.UDFExists("IXVINOR_DVT_OITM_P", "OrdreAff") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_OITM_P"
                oUDF.Name = "OrdreAff"
                oUDF.Description = "Ordre d'affichage"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                oUDF.EditSize = 5
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF OrdreAff pour IXVINOR_DVT_OITM_P"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' Item field name text, up to 250 characters.
            If Not SBOTools.UDFExists("IXVINOR_DVT_OITM_P", "OITMNAME") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_OITM_P"
                oUDF.Name = "OITMNAME"
                oUDF.Description = "Nom du champ OITM"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.Size = 250
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF OITMNAME pour IXVINOR_DVT_OITM_P"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' The fields of the map table @IXVINOR_DVT_MAPS follow, starting with the
            ' configuration name, which is limited to 30 characters.
            If Not SBOTools.UDFExists("IXVINOR_DVT_MAPS", "MAP_NAME") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_MAPS"
                oUDF.Name = "MAP_NAME"
                oUDF.Description = "Nom de la configuration"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.Size = 30
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF MAP_NAME pour IXVINOR_DVT_MAPS"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' MAP_TYPE accepts only "Items", "SpPrice" or "Remise", and all three fit in its 10
            ' characters. Three values need two ValidValues.Add calls.
            If Not SBOTools.UDFExists("IXVINOR_DVT_MAPS", "MAP_TYPE") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_MAPS"
                oUDF.Name = "MAP_TYPE"
                oUDF.Description = "Type de la configuration"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.Size = 10
                oUDF.ValidValues.Value = "Items"
                oUDF.ValidValues.Description = "Articles"
                oUDF.ValidValues.Add()
                oUDF.ValidValues.Value = "SpPrice"
                oUDF.ValidValues.Description = "Prix spéciaux partenaire"
                oUDF.ValidValues.Add()
                oUDF.ValidValues.Value = "Remise"
                oUDF.ValidValues.Description = "Remise Qte / Période"
                ' Mandatory, with "Items" as the default, so a row without an explicit type gets
                ' "Items".
                oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
                oUDF.DefaultValue = "Items"
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF MAP_TYPE pour IXVINOR_DVT_MAPS"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' Target field name, up to 250 characters.
            If Not SBOTools.UDFExists("IXVINOR_DVT_MAPS", "TARGET") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_MAPS"
                oUDF.Name = "TARGET"
                oUDF.Description = "Champ Cible"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.Size = 250
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF UDT_ZU pour IXVINOR_DVT_MAPS"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' Source field name, up to 250 characters.
            If Not SBOTools.UDFExists("IXVINOR_DVT_MAPS", "SOURCE") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_MAPS"
                oUDF.Name = "SOURCE"
                oUDF.Description = "Champ Source"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.Size = 250
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF SOURCE pour IXVINOR_DVT_MAPS"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' Standard value text, up to 250 characters.
            If Not SBOTools.UDFExists("IXVINOR_DVT_MAPS", "VAL") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_MAPS"
                oUDF.Name = "VAL"
                oUDF.Description = "Valeur standard"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.Size = 250
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF VAL pour IXVINOR_DVT_MAPS"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' Currency source, up to 250 characters.
            If Not SBOTools.UDFExists("IXVINOR_DVT_MAPS", "SOURCED") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_MAPS"
                oUDF.Name = "SOURCED"
                oUDF.Description = "Source devise"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.Size = 250
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF VAL pour IXVINOR_DVT_MAPS"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' One-character mandatory flag with "N" (the default) and "Y" as its only values.
            If Not SBOTools.UDFExists("IXVINOR_DVT_MAPS", "REVERSE_MAP") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_MAPS"
                oUDF.Name = "REVERSE_MAP"
                oUDF.Description = "Mappage inversé"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.Size = 1
                oUDF.ValidValues.Value = "N"
                oUDF.ValidValues.Description = "Non"
                oUDF.ValidValues.Add()
                oUDF.ValidValues.Value = "Y"
                oUDF.ValidValues.Description = "Oui"
                oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
                oUDF.DefaultValue = "N"
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF REVERSE_MAP pour IXVINOR_DVT_MAPS"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' Record separator, limited to a single character.
            If Not SBOTools.UDFExists("IXVINOR_DVT_MAPS", "IT_REC_SEP") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_MAPS"
                oUDF.Name = "IT_REC_SEP"
                oUDF.Description = "Séparateur d'enrigistrement"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.Size = 1
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF IT_REC_SEP pour IXVINOR_DVT_MAPS"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' Field separator, limited to a single character.
            If Not SBOTools.UDFExists("IXVINOR_DVT_MAPS", "IT_FLD_SEP") Then
                oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "IXVINOR_DVT_MAPS"
                oUDF.Name = "IT_FLD_SEP"
                oUDF.Description = "Séparateur de champs"
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.Size = 1
                If oUDF.Add() <> 0 Then
                    sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                    LastErrorSource = "Création UDF IT_FLD_SEP pour IXVINOR_DVT_MAPS"
                    Return False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                Modif = True
            End If
            ' First mapping loop, over the reflected properties and Property1 to Property64.
            ' Hashtable keys come out in no defined order, so the order in which new numbers, and
            ' therefore FieldN columns, are handed out is not fixed from one database to another.
            For Each sUDTFld In oOITMFields.Keys
                oRs = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' Looks up the number already assigned to this property name. The name goes
                ' through Objets.StrClean before it is placed in the SQL text.
                oRs.DoQuery("Select U_UDT_ZU from ""@IXVINOR_DVT_OITM_P"" where U_UDT_Prop='" + Objets.StrClean(sUDTFld, False) + "'")
                ' When there is no mapping row for the name, a new number is taken as the current
                ' maximum plus one; for example, a maximum of 57 gives "58". When even the MAX
                ' query returns no row, numbering starts at "1".
                If oRs.EoF Then
                    oRs.DoQuery("Select MAx(U_UDT_ZU) from ""@IXVINOR_DVT_OITM_P""")
                    If oRs.EoF Then
                        sUDFFld = "1"
                    Else
                        sUDFFld = (oRs.Fields.Item(0).Value + 1).ToString
                    End If
                Else
                    ' An existing mapping row is reused, so a property keeps the same FieldN
                    ' column across runs.
                    sUDFFld = oRs.Fields.Item(0).Value.ToString
                End If
                ' CUFD is the Business One table of user field definitions, and AliasID holds the
                ' field name without its U_ prefix. This checks whether column FieldN, for example
                ' Field58, already exists on @IXVINOR_DVT_OITM. Only when it is missing is the
                ' mapping row rewritten and the column created.
                oRs.DoQuery("select 1 from CUFD where TableID='@IXVINOR_DVT_OITM' and AliasID='Field" & sUDFFld & "'")
                If oRs.EoF Then
                    ' Deleting any row that already carries this number keeps a single mapping row
                    ' per number and frees the Code that the insert below uses.
                    oRs.DoQuery("Delete from ""@IXVINOR_DVT_OITM_P"" where U_UDT_ZU=" & sUDFFld)
                    ' Code and Name are the number padded to eight digits, for example 58 becomes
                    ' "00000058". Single quotes in the property name are doubled so the SQL
                    ' literal stays intact.
                    oRs.DoQuery("Insert into ""@IXVINOR_DVT_OITM_P"" (Code, Name, U_UDT_ZU, U_UDT_Prop) Values ('" & sUDFFld.PadLeft(8, "0"c) & "','" &
                                sUDFFld.PadLeft(8, "0"c) & "'," & sUDFFld & ",'" & sUDTFld.Replace("'", "''") & "')")
                    ' The recordset is released before the field metadata Add below.
                    If System.Runtime.InteropServices.Marshal.IsComObject(oRs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                    ' A second existence check, through SBOTools, guards the creation of the
                    ' column.
                    If Not SBOTools.UDFExists("IXVINOR_DVT_OITM", "Field" & sUDFFld) Then
                        oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                        oUDF.TableName = "IXVINOR_DVT_OITM"
                        oUDF.Name = "Field" & sUDFFld
                        ' The description is the property name cut to its first 30 characters; a
                        ' 35-character name loses its last five.
                        oUDF.Description = Left(sUDTFld, 30)
                        ' The column type follows the .NET type recorded for the property. Int32
                        ' becomes a 10-digit numeric, Double a float with the sum subtype, and
                        ' DateTime a date.
                        sUDTType = oOITMFields(sUDTFld)
                        Select Case sUDTType
                            Case "System.Int32"
                                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                                oUDF.EditSize = 10
                            Case "System.String"
                                ' User_Text is the only string property stored as a memo; every
                                ' other string gets a 254-character alphanumeric column.
                                If sUDTFld = "User_Text" Then
                                    oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Memo
                                Else
                                    oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                                    oUDF.Size = 254
                                End If
                            Case "System.Double"
                                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Float
                                oUDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
                            Case "System.DateTime"
                                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
                            ' Yes/no enums are stored as their numeric values, "0" for tNO and "1"
                            ' for tYES, not as the Y/N used by the Aff and REVERSE_MAP fields.
                            Case "SAPbobsCOM.BoYesNoEnum"
                                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                                oUDF.Size = 1
                                oUDF.ValidValues.Value = "0"
                                oUDF.ValidValues.Description = "Non"
                                oUDF.ValidValues.Add()
                                oUDF.ValidValues.Value = "1"
                                oUDF.ValidValues.Description = "Oui"
                            ' Any other enum type lands here and is stored as a numeric field of
                            ' up to 5 digits holding the enum's integer value.
                            Case Else
                                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                                oUDF.EditSize = 5
                        End Select
                        If oUDF.Add() <> 0 Then
                            sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                            LastErrorSource = "Création UDF " & sUDTFld & " pour IXVINOR_DVT_OITM"
                            Return False
                        End If
                        If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                        Modif = True
                    End If
                Else
                    If System.Runtime.InteropServices.Marshal.IsComObject(oRs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                End If
                ' For the ItemCode key, matched in any case, an index named IITEMCODE is created
                ' on its FieldN column if none exists. This check runs on every run, whether or
                ' not the column was just created.
                If sUDTFld.ToUpper = "ITEMCODE" Then
                    If Not SBOTools.IndexExists("@IXVINOR_DVT_OITM", "IITEMCODE") Then
                        ' CreateIndex signals failure with a nonzero result, which is handled like
                        ' a failed Add.
                        If SBOTools.CreateIndex("IXVINOR_DVT_OITM", "IITEMCODE", "Field" & sUDFFld.ToString, True) <> 0 Then
                            sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                            LastErrorSource = "Création Index pour ItemCode sur IXVINOR_DVT_OITM"
                            Return False
                        End If
                    End If
                End If
            Next 'Ajout des champs UDT pour gestion dynamique OITM
            ' Second mapping loop, over item user fields, using the same numbering sequence and
            ' the same parameter table. The loop starts only after the first one has finished, so
            ' on a first install a user field gets a number above all the property numbers. User
            ' field names carry the U_ prefix, so they do not match a property name in the lookup.
            For Each sUDTFld In oOWTQFields.Keys
                oRs = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' Same lookup by name as in the first loop.
                oRs.DoQuery("Select U_UDT_ZU from ""@IXVINOR_DVT_OITM_P"" where U_UDT_Prop='" + Objets.StrClean(sUDTFld, False) + "'")
                If oRs.EoF Then
                    oRs.DoQuery("Select MAx(U_UDT_ZU) from ""@IXVINOR_DVT_OITM_P""")
                    If oRs.EoF Then
                        sUDFFld = "1"
                    Else
                        sUDFFld = (oRs.Fields.Item(0).Value + 1).ToString
                    End If
                Else
                    sUDFFld = oRs.Fields.Item(0).Value.ToString
                End If
                ' Same CUFD check as in the first loop: the mapping row is only rewritten and the
                ' column only created when FieldN is absent.
                oRs.DoQuery("select 1 from CUFD where TableID='@IXVINOR_DVT_OITM' and AliasID='Field" & sUDFFld & "'")
                If oRs.EoF Then
                    oRs.DoQuery("Delete from ""@IXVINOR_DVT_OITM_P"" where U_UDT_ZU=" & sUDFFld)
                    ' Here Code and Name are the bare number, for example "58", not the
                    ' eight-digit padded form used for the properties.
                    oRs.DoQuery("Insert into ""@IXVINOR_DVT_OITM_P"" (Code, Name, U_UDT_ZU, U_UDT_Prop) Values ('" & sUDFFld & "','" &
                                sUDFFld & "'," & sUDFFld & ",'" & sUDTFld.Replace("'", "''") & "')")
                    If System.Runtime.InteropServices.Marshal.IsComObject(oRs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                    If Not SBOTools.UDFExists("IXVINOR_DVT_OITM", "Field" & sUDFFld) Then
                        oUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                        oUDF.TableName = "IXVINOR_DVT_OITM"
                        oUDF.Name = "Field" & sUDFFld
                        oUDF.Description = Left(sUDTFld, 30)
                        ' The column type follows the user field's own BoFieldTypes name. Numeric
                        ' becomes 10 digits, alphanumeric 254 characters, and float takes the sum
                        ' subtype.
                        sUDTType = oOWTQFields(sUDTFld)
                        ' Only these five type names set a type before Add.
                        Select Case sUDTType
                            Case "db_Numeric"
                                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                                oUDF.EditSize = 10
                            Case "db_Alpha"
                                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                                oUDF.Size = 254
                            Case "db_Float"
                                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Float
                                oUDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
                            Case "db_Memo"
                                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Memo
                            Case "db_Date"
                                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
                        End Select
                        If oUDF.Add() <> 0 Then
                            sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                            LastErrorSource = "Création UDF " & sUDTFld & " pour IXVINOR_DVT_OITM"
                            Return False
                        End If
                        If System.Runtime.InteropServices.Marshal.IsComObject(oUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                        Modif = True
                    End If
                Else
                    ' When the column already exists, the recordset is just released and the
                    ' mapping row is left untouched.
                    If System.Runtime.InteropServices.Marshal.IsComObject(oRs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                End If
            Next

            'SolriTix Base Reference
            Return CheckInstallOSPPRef(Modif)
        Catch ex As Exception
            ' Any exception, such as a duplicate Hashtable key or a COM error, is reported with
            ' code -1 together with the exception's message, source and stack trace, and the
            ' method returns False.
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = ex.Source
            LastStackTrace = ex.StackTrace
            Return False
        End Try
    End Function

End Class
