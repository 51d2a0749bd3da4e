' Installs and extends the add-on's metadata. CheckInstall applies two metadata definition files,
' copies ItemCode into empty U_SYMETIX_DVT_ItemCode values between them, and then calls
' CheckInstallITM_Dynamic for OITM and then ITM10. Each of those calls finds item properties (by
' reflection on the DI API interface) and, for OITM, item user fields that have no working column
' in the @MG2S_DVT_<table>_P mapping table. It gives each one a numeric index and queues a FieldN
' user field definition on the shared MetadataManager. The queued definitions are passed to the
' database only afterwards, by MetadataManager.DoCheckInstall.
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.Data.Odbc
Imports MG2S_SBOClass
Imports System.Runtime.InteropServices
Imports MG2S_ClassLib
Imports System.Reflection


Partial Public Class clsModuleBaseReference
    Inherits clsModules


    ''' <summary>
    ''' Modif is only ever ORed, so it stays True once any step reports a change. The function
    ''' returns True when every step succeeds; on any exception it fills the Last* error members and
    ''' returns False.
    ''' </summary>
    Public Overrides Function CheckInstall(ByRef Modif As Boolean) As Boolean
        Try
            Dim dicADDOn As New Hashtable
            Dim dicOk As New Hashtable
            Modif = Modif Or SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\dvtc_BaseRef.o1umd", True, False, True, True, Nothing, Nothing)


            'Migration de lancienne version de lADDON 
            SBOTools.SQLExec("UPDATE OITM SET ""U_SYMETIX_DVT_ItemCode""= ""ItemCode"" where COALESCE (""U_SYMETIX_DVT_ItemCode"",'')=''")

            ' This file is applied only after empty U_SYMETIX_DVT_ItemCode values have been filled
            ' with ItemCode by the UPDATE above.
            Modif = Modif Or SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\dvtc_BaseRef_IDX.o1umd", True, False, True, True, Nothing, Nothing)

            ' One manager collects the field and key definitions from both dynamic calls, so they
            ' are all handed to DoCheckInstall in a single call below.
            Dim MetadataManager As New SBOTools.DI.UserMetaDataDefinitionsManager


            CheckInstallITM_Dynamic(MetadataManager, "OITM")
            CheckInstallITM_Dynamic(MetadataManager, "ITM10")

            Modif = Modif Or MetadataManager.DoCheckInstall("", True, False, True, True, Nothing, Nothing)

            CheckInstall = True

        Catch ex As Exception
            ' The exception is not rethrown; callers learn of the failure only through the False
            ' result and these members.
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = ex.Source
            LastStackTrace = ex.StackTrace
            CheckInstall = False
        End Try
    End Function

    Private Function CheckInstallITM_Dynamic(ByRef MetadataManager As SBOTools.DI.UserMetaDataDefinitionsManager, ByVal pTableName As String)


        Dim dicADDOn As New Hashtable
        Dim dicADDOnN As Hashtable
        Dim dicOk As New Hashtable
        Dim dicOkN As Hashtable
        Dim pInterface As Type
        Dim pType As Type

        'On cree les udt de la structure OITM
        Dim objItem As SAPbobsCOM.Items = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)


        Dim SQLSelect As String
        Dim objRS As SAPbobsCOM.Recordset


        ' Only OITM and ITM10 are handled; any other name throws before a query runs.
        Select Case pTableName
            Case "OITM"
                pType = Type.GetType("SAPbobsCOM.Items,Interop.SAPbobsCOM", False, True)
                pInterface = pType.GetInterface("IItems")
            Case "ITM10"
                pType = Type.GetType("SAPbobsCOM.ItemIntrastatExtension,Interop.SAPbobsCOM", False, True)
                pInterface = pType.GetInterface("IItemIntrastatExtension")
            Case Else
                Throw New Exception("ObjectType non géré")


        End Select

        ' The seed SELECT returns no rows (1=2) and only fixes the UDTPROP column name and type
        ' for the UNION branches added below. When isB1HVersion is set, every branch gets FROM
        ' DUMMY.
        SQLSelect = "SELECT cast(''  as nvarchar(100)) as ""UDTPROP"" " & IIf(isB1HVersion, "FROM DUMMY ", "") & " where 1=2"

        Dim propInfo As PropertyInfo
        For Each propInfo In pInterface.GetProperties()
            ' Skips properties whose type is a SAPbobsCOM object type, but keeps SAPbobsCOM types
            ' that start with "Bo" or whose name ends in "Enum", such as SAPbobsCOM.BoYesNoEnum.
            If propInfo.PropertyType.ToString().StartsWith("SAPbobsCOM") AndAlso Not propInfo.PropertyType.ToString().StartsWith("SAPbobsCOM.Bo") AndAlso Not propInfo.PropertyType.ToString().Substring("SAPbobsCOM.".Length).EndsWith("Enum") Then
                Continue For
            End If
            ' Only writable properties are mirrored. The indexed Properties member is excluded;
            ' for OITM it is replaced by Property1 to Property64 below.
            If propInfo.CanWrite And propInfo.Name <> "Properties" Then
                SQLSelect &= vbCrLf & "union " & vbCrLf & "SELECT cast('" & StrClean(propInfo.Name, False) & "' as nvarchar(100))  " & IIf(isB1HVersion, "FROM DUMMY ", "")
                ' Maps the property name to its CLR type name; the first creation loop picks the
                ' field type from this name.
                dicADDOn.Add(propInfo.Name, propInfo.PropertyType.ToString())
            End If
        Next
        If pTableName = "OITM" Then
            ' Adds the 64 item properties as yes/no entries, named Property1 to Property64.
            For x As Integer = 1 To 64
                SQLSelect &= vbCrLf & "union " & vbCrLf & "SELECT cast('" & ("Property" & x.ToString()) & "' as nvarchar(100)) " & IIf(isB1HVersion, "FROM DUMMY ", "")
                dicADDOn.Add("Property" & x.ToString(), "SAPbobsCOM.BoYesNoEnum")
            Next
        End If
        objRS = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Keeps only the pending names: those with no mapping row, or whose mapped column is
        ' missing from CUFD. For example, a property mapped to U_UDT_ZU = 7 is returned when CUFD
        ' has no AliasID 'Field7' for the table. The string concatenation operator depends on
        ' isB1HVersion.
        objRS.DoQuery("Select V.""UDTPROP"" from (" & SQLSelect & ") V " & _
                               "LEFT JOIN ""@MG2S_DVT_" & pTableName & "_P"" T1 on T1.""U_UDT_Prop""=V.""UDTPROP"" " & _
                               "WHERE T1.""Code"" is null OR 'Field' " & IIf(isB1HVersion, "||", "+") & _
                               "Cast(T1.""U_UDT_ZU"" as nvarchar(10)) Not in (SELECT ""AliasID"" from CUFD where ""TableID""='@MG2S_DVT_" & pTableName & "') ")

        dicADDOnN = New Hashtable
        While Not objRS.EoF
            ' Rebuilds the dictionary with only the pending names, each keeping its type name from
            ' the full dictionary.
            dicADDOnN.Add(objRS.Fields.Item(0).Value.ToString, dicADDOn.Item(objRS.Fields.Item(0).Value.ToString))
            objRS.MoveNext()

        End While
        dicADDOn = dicADDOnN

        'dictionnaire des zable pour le moment identique pour toutes
        If pTableName = "OITM" Then


            SQLSelect = "SELECT cast(''  as nvarchar(100)) as ""UDTPROP""  " & IIf(isB1HVersion, "FROM DUMMY ", "") & " where 1=2"


            Dim objUF As SAPbobsCOM.Field
            ' Each item user field is mirrored under its own name, with its BoFieldTypes name (for
            ' example "db_Alpha") as the type.
            For Each objUF In objItem.UserFields.Fields
                ' U_SYMETIX_DVT_ItemCode is not mirrored as a user field.
                If objUF.Name <> "U_SYMETIX_DVT_ItemCode" Then
                    SQLSelect &= vbCrLf & "union " & vbCrLf & "SELECT cast('" & StrClean(objUF.Name, False) & "' as nvarchar(100))  " & IIf(isB1HVersion, "FROM DUMMY ", "") & ""
                    dicOk.Add(objUF.Name, objUF.Type.ToString())
                End If
            Next

            objRS.DoQuery("Select V.""UDTPROP"" from (" & SQLSelect & ") V " & _
                                   "LEFT JOIN ""@MG2S_DVT_" & pTableName & "_P"" T1 on T1.""U_UDT_Prop""=V.""UDTPROP"" " & _
                                   "WHERE T1.""Code"" is null OR 'Field' " & IIf(isB1HVersion, "||", "+") & _
                                   "Cast(T1.""U_UDT_ZU"" as nvarchar(10)) Not in (SELECT ""AliasID"" from CUFD where ""TableID""='@MG2S_DVT_" & pTableName & "') ")

            dicOkN = New Hashtable
            While Not objRS.EoF
                dicOkN.Add(objRS.Fields.Item(0).Value.ToString, dicOk.Item(objRS.Fields.Item(0).Value.ToString))
                objRS.MoveNext()

            End While
            dicOk = dicOkN
        Else
            ' ITM10 has no user fields here, so the second creation loop does nothing for it.
            dicOk = New Hashtable
        End If
        If System.Runtime.InteropServices.Marshal.IsComObject(objRS) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objRS)
        objRS = Nothing


        If System.Runtime.InteropServices.Marshal.IsComObject(objItem) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objItem)
        objItem = Nothing

        'Creation des CHAMPS
        Dim ch As New clsChrono(True, True)

        Dim objUDF As SAPbobsCOM.UserFieldsMD
        Dim sKey As String
        Dim Indx As String
        ' For each pending property, reuses its mapped index if a row exists; otherwise it takes
        ' the next index after the current maximum.
        For Each sKey In dicADDOn.Keys
            objRS = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            objRS.DoQuery("Select ""U_UDT_ZU"" from ""@MG2S_DVT_" & pTableName & "_P"" where ""U_UDT_Prop""='" & StrClean(sKey, False) & "'")
            If objRS.EoF Then
                'Generer l'index
                objRS.DoQuery("Select MAx(""U_UDT_ZU"") from ""@MG2S_DVT_" & pTableName & "_P""")
                If objRS.EoF Then
                    Indx = "1"
                Else
                    ' Example: if the highest U_UDT_ZU is 12, the new index is 13.
                    Indx = (objRS.Fields.Item(0).Value + 1).ToString
                End If

            Else
                Indx = objRS.Fields.Item(0).Value.ToString()
            End If
            ' If column FieldN is already defined in CUFD, no field is queued and the mapping row
            ' is left as it is.
            objRS.DoQuery("select 1 from CUFD where ""TableID""='@MG2S_DVT_" & pTableName & "' and ""AliasID""='Field" & Indx & "'")
            If objRS.EoF Then


                ' Removes any row that already holds this index before inserting the new mapping.
                ' Code and Name are zero-padded to 8 characters, so index 13 becomes '00000013'.
                objRS.DoQuery("Delete from ""@MG2S_DVT_" & pTableName & "_P"" where ""U_UDT_ZU""=" & Indx & "")
                objRS.DoQuery("Insert into ""@MG2S_DVT_" & pTableName & "_P"" (""Code"", ""Name"", ""U_UDT_ZU"", ""U_UDT_Prop"") " & _
                                "Values ('" & (Indx.PadLeft(8, "0")) & "','" & (Indx.PadLeft(8, "0")) & "'," & Indx & ",'" & StrClean(sKey, False) & "')")

                If System.Runtime.InteropServices.Marshal.IsComObject(objRS) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objRS)



                objUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

                With objUDF
                    .TableName = "MG2S_DVT_" & pTableName & ""
                    .Name = "Field" & Indx
                    ' The description takes the first 30 characters of the property name.
                    .Description = Left(sKey, 30)

                    Dim zType As String
                    zType = dicADDOn.Item(sKey)

                    ' Int32 becomes a 10-digit numeric field. String becomes a 254-character alpha
                    ' field, except User_Text, which becomes memo. Double becomes a float with the
                    ' sum subtype, and DateTime becomes a date. BoYesNoEnum becomes a
                    ' one-character alpha field with valid values 0 and 1. Any other type, in
                    ' practice other SAPbobsCOM enums, becomes a 5-digit numeric field.
                    Select Case zType
                        Case "System.Int32"

                            .Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                            .EditSize = 10
                        Case "System.String"
                            'UDT BOX TEXT 
                            If sKey = "User_Text" Then
                                .Type = SAPbobsCOM.BoFieldTypes.db_Memo
                            Else
                                .Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                                .Size = 254
                            End If
                        Case "System.Double"

                            .Type = SAPbobsCOM.BoFieldTypes.db_Float
                            .SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
                        Case "System.DateTime"


                            .Type = SAPbobsCOM.BoFieldTypes.db_Date

                        Case "SAPbobsCOM.BoYesNoEnum"


                            .Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                            .Size = 1
                            ' The first valid value pair is committed with Add before the second
                            ' pair is filled in.
                            .ValidValues.Value = "0"
                            .ValidValues.Description = "Non"
                            .ValidValues.Add()
                            .ValidValues.Value = "1"
                            .ValidValues.Description = "Oui"

                        Case Else
                            .Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                            .EditSize = 5
                    End Select
                End With

                ' Only queued here; the column is created when DoCheckInstall runs.
                MetadataManager.AddDef_UserFieldMD(objUDF)
            Else
                If System.Runtime.InteropServices.Marshal.IsComObject(objRS) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objRS)
            End If

            ' The property named ItemCode (matched case-insensitively) gets the unique key
            ' IITEMCODE on its FieldN column. This key definition is queued on every run, even
            ' when the column already existed.
            If sKey.ToUpper = "ITEMCODE" Then
                Dim objUKEY As SAPbobsCOM.UserKeysMD = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)

                With objUKEY
                    .TableName = "MG2S_DVT_" & pTableName & ""
                    .KeyName = "IITEMCODE"
                    .Unique = SAPbobsCOM.BoYesNoEnum.tYES
                    .Elements.ColumnAlias = "Field" & Indx.ToString()
                End With
                MetadataManager.AddDef_UserKeysMD(objUKEY)
                If System.Runtime.InteropServices.Marshal.IsComObject(objUKEY) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objUKEY)
            End If

        Next

        'CREATION DES FIELDS della seconda diagnol

        For Each sKey In dicOk.Keys
            ' Works like the first loop but for item user fields. Here Code and Name hold the
            ' index without zero padding.
            objRS = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            objRS.DoQuery("Select ""U_UDT_ZU"" from ""@MG2S_DVT_" & pTableName & "_P"" where ""U_UDT_Prop""='" & StrClean(sKey, False) & "'")
            If objRS.EoF Then
                'Generer l'index
                objRS.DoQuery("Select MAx(""U_UDT_ZU"") from ""@MG2S_DVT_" & pTableName & "_P""")
                If objRS.EoF Then
                    Indx = "1"
                Else
                    Indx = (objRS.Fields.Item(0).Value + 1).ToString
                End If

            Else
                Indx = objRS.Fields.Item(0).Value.ToString()
            End If
            objRS.DoQuery("select 1 from CUFD where ""TableID""='@MG2S_DVT_" & pTableName & "' and ""AliasID""='Field" & Indx & "'")
            If objRS.EoF Then

                objRS.DoQuery("Delete from ""@MG2S_DVT_" & pTableName & "_P"" where ""U_UDT_ZU""=" & Indx & "")
                objRS.DoQuery("Insert into ""@MG2S_DVT_" & pTableName & "_P"" (""Code"", ""Name"", ""U_UDT_ZU"", ""U_UDT_Prop"") " & _
                                "Values ('" & (Indx) & "','" & (Indx) & "'," & Indx & ",'" & StrClean(sKey, False) & "')")

                If System.Runtime.InteropServices.Marshal.IsComObject(objRS) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objRS)

                objUDF = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                With objUDF

                    .TableName = "MG2S_DVT_" & pTableName & ""
                    .Name = "Field" & Indx
                    .Description = Left(sKey, 30)

                    Dim zType As String
                    zType = dicOk.Item(sKey)
                    ' Matches the BoFieldTypes names. Any other type name leaves the type unset on
                    ' the definition.
                    Select Case zType
                        Case "db_Numeric"

                            .Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                            .EditSize = 10

                        Case "db_Alpha"
                            .Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                            .Size = 254

                        Case "db_Float"
                            .Type = SAPbobsCOM.BoFieldTypes.db_Float
                            .SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
                        Case "db_Memo"
                            .Type = SAPbobsCOM.BoFieldTypes.db_Memo
                        Case "db_Date"
                            .Type = SAPbobsCOM.BoFieldTypes.db_Date
                    End Select
                End With
                MetadataManager.AddDef_UserFieldMD(objUDF)
                ' This definition object is released once it has been queued on the manager.
                If System.Runtime.InteropServices.Marshal.IsComObject(objUDF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objUDF)
            Else
                If System.Runtime.InteropServices.Marshal.IsComObject(objRS) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objRS)
            End If

        Next
    End Function

End Class
