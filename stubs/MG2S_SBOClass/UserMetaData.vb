' Stand-in for the maker's MG2S_SBOClass.SBOTools.DI.UserMetaDataDefinitionsManager: collects definitions of
' user tables, user fields and user keys, and installs the missing ones through the DI API (UserTablesMD,
' UserFieldsMD, UserKeysMD) of SBOTools.SBOcomp. SBOTools.CheckInstall reads them from a .o1umd file.
'
' The .o1umd format (this project's own install file): plain XML, one element per object; enum values are the
' SAPbobsCOM member names (or their numbers); attributes left out take the default shown.
'   <o1umd>
'     <table name="MG2S_DVTC_ASR_ENT" description="Assistant réception" type="bott_NoObject">
'                                     (name without "@"; type: BoUTBTableType, default bott_NoObject)
'       <field name="DocDate" description="Date" type="db_Date" subtype="st_None" size="10" mandatory="N"
'              default="" linkedtable="">
'                                     (name without "U_"; type: BoFieldTypes, default db_Alpha; subtype:
'                                      BoFldSubTypes, default st_None; size: EditSize, default 10;
'                                      mandatory Y/N, default N)
'         <validvalue value="Y" description="Oui"/>     (any number)
'       </field>
'       <key name="IDX_ENTRY" unique="Y"><column alias="Entry"/></key>   (alias without "U_")
'     </table>
'     <table name="OITM" system="Y">     (a system table: only its user fields are added)
'       <field name="MyField" description="..." type="db_Alpha" size="20"/>
'     </table>
'   </o1umd>
' Install: a missing table, field or key is created; an existing field gets the file's description, size,
' default, mandatory flag, linked table and valid values when they differ (pUpdate).
Namespace MG2S_SBOClass
    Partial Public Module SBOTools
        Partial Public Class DI
            Partial Public Class UserMetaDataDefinitionsManager
                Private ReadOnly _Tables As New List(Of SAPbobsCOM.UserTablesMD)
                Private ReadOnly _Fields As New List(Of SAPbobsCOM.UserFieldsMD)
                Private ReadOnly _Keys As New List(Of SAPbobsCOM.UserKeysMD)

                Public Sub AddDef_UserTableMD(ByVal pDef As SAPbobsCOM.UserTablesMD)
                    _Tables.Add(pDef)
                End Sub

                Public Sub AddDef_UserFieldMD(ByVal pDef As SAPbobsCOM.UserFieldsMD)
                    _Fields.Add(pDef)
                End Sub

                Public Sub AddDef_UserKeyMD(ByVal pDef As SAPbobsCOM.UserKeysMD)
                    _Keys.Add(pDef)
                End Sub

                Private Shared Function A(ByVal n As Xml.XmlElement, ByVal name As String, ByVal dflt As String) As String
                    Return If(n.HasAttribute(name), n.GetAttribute(name), dflt)
                End Function

                Private Shared Function E(Of T)(ByVal n As Xml.XmlElement, ByVal name As String, ByVal dflt As T) As T
                    Dim s As String = A(n, name, "")
                    If s = "" Then Return dflt
                    Return CType([Enum].Parse(GetType(T), s, True), T)
                End Function

                ''' <summary>Adds the definitions of a .o1umd file (format at the top of this file).</summary>
                Public Sub LoadFile(ByVal pFile As String)
                    Dim doc As New Xml.XmlDocument
                    doc.Load(pFile)
                    For Each t As Xml.XmlElement In doc.DocumentElement.SelectNodes("table")
                        Dim tname As String = A(t, "name", "").TrimStart("@"c)
                        Dim isSystem As Boolean = A(t, "system", "N") = "Y"
                        If Not isSystem Then
                            Dim ut As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                            ut.TableName = tname
                            ut.TableDescription = A(t, "description", tname)
                            ut.TableType = E(t, "type", SAPbobsCOM.BoUTBTableType.bott_NoObject)
                            AddDef_UserTableMD(ut)
                        End If
                        For Each f As Xml.XmlElement In t.SelectNodes("field")
                            Dim uf As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                            uf.TableName = If(isSystem, tname, "@" & tname)
                            uf.Name = A(f, "name", "")
                            uf.Description = A(f, "description", uf.Name)
                            uf.Type = E(f, "type", SAPbobsCOM.BoFieldTypes.db_Alpha)
                            uf.SubType = E(f, "subtype", SAPbobsCOM.BoFldSubTypes.st_None)
                            uf.EditSize = CInt(A(f, "size", "10"))
                            uf.Mandatory = If(A(f, "mandatory", "N") = "Y", SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
                            uf.DefaultValue = A(f, "default", "")
                            uf.LinkedTable = A(f, "linkedtable", "")
                            Dim first As Boolean = True
                            For Each v As Xml.XmlElement In f.SelectNodes("validvalue")
                                If Not first Then uf.ValidValues.Add()
                                first = False
                                uf.ValidValues.Value = A(v, "value", "")
                                uf.ValidValues.Description = A(v, "description", "")
                            Next
                            AddDef_UserFieldMD(uf)
                        Next
                        For Each k As Xml.XmlElement In t.SelectNodes("key")
                            Dim uk As SAPbobsCOM.UserKeysMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
                            uk.TableName = tname
                            uk.KeyName = A(k, "name", "")
                            uk.Unique = If(A(k, "unique", "N") = "Y", SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
                            Dim first As Boolean = True
                            For Each c As Xml.XmlElement In k.SelectNodes("column")
                                If Not first Then uk.Elements.Add()
                                first = False
                                uk.Elements.ColumnAlias = A(c, "alias", "")
                            Next
                            AddDef_UserKeyMD(uk)
                        Next
                    Next
                End Sub

                Private Shared Sub Check(ByVal ret As Integer, ByVal what As String)
                    If ret <> 0 Then Throw New Exception(what & " : " & SBOcomp.GetLastErrorDescription & " (" & ret & ")")
                End Sub

                Private Shared Function Lookup(ByVal sql As String, ParamArray values As Object()) As String
                    Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    rs.DoQuery(sql, values)
                    Return If(rs.EoF, "", rs.Fields.Item(0).Value.ToString)
                End Function

                Private Shared Sub Progress(ByVal pShow As Boolean, ByVal msg As String)
                    If pShow AndAlso SBOapp IsNot Nothing Then SBOapp.SetStatusBarMessage(msg, SAPbouiCOM.BoMessageTime.bmt_Short, False)
                End Sub

                ''' <summary>Installs the definitions (those of pFile too, when given); True when anything was created or changed.</summary>
                Public Function DoCheckInstall(ByVal pFile As String, Optional ByVal pCreate As Boolean = True, Optional ByVal pRemove As Boolean = False, Optional ByVal pUpdate As Boolean = True, Optional ByVal pShowProgress As Boolean = True, Optional ByVal pProgress As Object = Nothing, Optional ByVal pLog As Object = Nothing) As Boolean
                    If pFile <> "" Then LoadFile(pFile)
                    Dim modif As Boolean = False
                    For Each t As SAPbobsCOM.UserTablesMD In _Tables
                        Dim cur As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                        If Not cur.GetByKey(t.TableName) AndAlso pCreate Then
                            Progress(pShowProgress, "Création de la table @" & t.TableName)
                            Check(t.Add(), "@" & t.TableName)
                            modif = True
                        End If
                    Next
                    For Each f As SAPbobsCOM.UserFieldsMD In _Fields
                        Dim tid As String = f.TableName
                        If Not tid.StartsWith("@") AndAlso Lookup("SELECT COUNT(*) FROM OUTB WHERE ""TableName""=@p0", tid) <> "0" Then tid = "@" & tid
                        Dim id As String = Lookup("SELECT ""FieldID"" FROM CUFD WHERE ""TableID""=@p0 AND ""AliasID""=@p1", tid, f.Name)
                        If id = "" Then
                            If pCreate Then
                                Progress(pShowProgress, "Création du champ " & tid & ".U_" & f.Name)
                                Check(f.Add(), tid & ".U_" & f.Name)
                                modif = True
                            End If
                        ElseIf pUpdate Then
                            Dim cur As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                            cur.GetByKey(tid, CInt(id))
                            Dim same As Boolean = cur.Description = f.Description AndAlso cur.EditSize = f.EditSize AndAlso cur.DefaultValue = f.DefaultValue AndAlso cur.Mandatory = f.Mandatory AndAlso cur.LinkedTable = f.LinkedTable AndAlso cur.ValidValues.Count = f.ValidValues.Count
                            For i As Integer = 0 To f.ValidValues.Count - 1
                                If Not same Then Exit For
                                cur.ValidValues.SetCurrentLine(i) : f.ValidValues.SetCurrentLine(i)
                                same = cur.ValidValues.Value = f.ValidValues.Value AndAlso cur.ValidValues.Description = f.ValidValues.Description
                            Next
                            If Not same Then
                                Progress(pShowProgress, "Mise à jour du champ " & tid & ".U_" & f.Name)
                                cur.Description = f.Description : cur.EditSize = f.EditSize : cur.DefaultValue = f.DefaultValue
                                cur.Mandatory = f.Mandatory : cur.LinkedTable = f.LinkedTable
                                CopyValidValues(f.ValidValues, cur.ValidValues)
                                Check(cur.Update(), tid & ".U_" & f.Name)
                                modif = True
                            End If
                        End If
                    Next
                    For Each k As SAPbobsCOM.UserKeysMD In _Keys
                        If Lookup("SELECT COUNT(*) FROM OUKD WHERE ""TableName""=@p0 AND ""KeyName""=@p1", k.TableName.TrimStart("@"c), k.KeyName) = "0" AndAlso pCreate Then
                            Progress(pShowProgress, "Création de la clé " & k.KeyName & " de @" & k.TableName.TrimStart("@"c))
                            Check(k.Add(), k.KeyName)
                            modif = True
                        End If
                    Next
                    Return modif
                End Function

                Private Shared Sub CopyValidValues(ByVal src As SAPbobsCOM.ValidValuesMD, ByVal dst As SAPbobsCOM.ValidValuesMD)
                    ' Lines left over in dst are emptied: a valid value without value is not kept.
                    For i As Integer = 0 To Math.Max(src.Count, dst.Count) - 1
                        If i >= dst.Count Then dst.Add()
                        dst.SetCurrentLine(i)
                        If i < src.Count Then
                            src.SetCurrentLine(i)
                            dst.Value = src.Value
                            dst.Description = src.Description
                        Else
                            dst.Value = "" : dst.Description = ""
                        End If
                    Next
                End Sub
            End Class
        End Class
    End Module
End Namespace
