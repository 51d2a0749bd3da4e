' Fills a parameter table that maps the properties of a reference user table onto the columns of a
' SAP Business One item table, and builds SQL column lists from it. Init_BaseRef_ParamTable fills
' U_OITMNAME in "@MG2S_DVT_<table>_P" from a mapping text file and the company's column catalogue,
' then clears and deletes rows that don't match. PreBuildBaseRefViews reads those rows joined to
' the user-field definitions (CUFD), lists the table's fields through LoadTableFieldsDescrAndType,
' and appends one column expression per field to TheVueSAP and TheVueRef. isB1HVersion picks
' between two SQL dialects (concatenation operator and catalogue query).
Imports System.Reflection

Imports MG2S_ClassLib
Imports MG2S_ClassLib.Objets

Partial Public Class clsModuleBaseReference
    Inherits clsModules


    ''' <summary>
    ''' Fills mappings first from the file, then by identity for user fields, then clears names that
    ''' are not real columns. Deletes and forced nulls come last so they apply to the final state.
    ''' </summary>
    Private Sub Init_BaseRef_ParamTable(ByVal pTableName As String)

        ' The file sits beside the application and holds one "pattern;column" pair per line.
        Dim FiltreParamFicChps As String = Objets.FileRead(My.Application.Info.DirectoryPath & "\" & "Correspondance " & pTableName & "-DI.txt", False, True, Nothing, True)
        Dim LinesList() As String = FiltreParamFicChps.Split(vbCrLf)
        Dim rs As SAPbobsCOM.Recordset
        Dim k As Integer
        Dim line As String
        rs = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        For k = 0 To LinesList.Length - 1
            ' Trimming CR, LF and spaces keeps each line clean whichever break characters the
            ' split leaves behind.
            line = LinesList(k).Trim(vbCr, vbLf, " ")
            ' Lines with no semicolon, such as blank lines, are skipped.
            If line.Contains(";") Then
                ' The first field is a LIKE pattern matched case-insensitively against U_UDT_Prop.
                ' Only rows still null or empty are set, so existing values are kept and the first
                ' matching file line wins. For example "Desc%;ItemName" maps every property
                ' starting with DESC to ItemName.
                rs.DoQuery("update ""@MG2S_DVT_" & pTableName & "_P"" set U_OITMNAME= '" & StrClean(line.Split(";")(1), False) & "' where UPPER(""U_UDT_Prop"") like(UPPER('" & StrClean(line.Split(";")(0), False) & "')) and coalesce(U_OITMNAME,'')=''")
            End If
        Next

        ' Any property starting with U_ that is still unmapped is mapped to the column of the same
        ' name.
        rs.DoQuery("update ""@MG2S_DVT_" & pTableName & "_P"" set U_OITMNAME= ""U_UDT_Prop"" where UPPER(""U_UDT_Prop"") like('U_%') and coalesce(U_OITMNAME,'')=''")
        'Purge table paramètres
        If isB1HVersion Then
            ' Mapped names that are not columns of the table are reset to null, whether they came
            ' from the file or from the step above.
            rs.DoQuery("update ""@MG2S_DVT_" & pTableName & "_P"" set U_OITMNAME= null where U_OITMNAME not in (select column_name from sys.columns t1 where Table_name ='" & pTableName & "' and Schema_name = '" & Objets.StrClean(sbocomp.CompanyDB, False) & "') ")
        Else
            rs.DoQuery("update ""@MG2S_DVT_" & pTableName & "_P"" set U_OITMNAME= null where U_OITMNAME not in (select name from sys.columns t1 where  T1.object_id =object_id('" & pTableName & "')) ")
        End If

        ' User-field rows whose mapping isn't their own name are deleted. This includes rows
        ' nulled above, since COALESCE turns null into '' and '' never equals a U_ name.
        rs.DoQuery("DELETE FROM ""@MG2S_DVT_" & pTableName & "_P"" where UPPER(COALESCE(""U_OITMNAME"",''))<>UPPER(""U_UDT_Prop"") AND LEFT(""U_UDT_Prop"", 2)='U_'  ")
        ' These properties are always left unmapped, whatever the file said.
        rs.DoQuery("Update ""@MG2S_DVT_" & pTableName & "_P"" set ""U_OITMNAME"" = null Where ""U_UDT_Prop"" in ('NoDiscounts', 'DeactivateAfterUsefulLife', 'Cession', 'Excisable', 'SpProdType', 'StatisticalAsset')")

        If pTableName = "OITM" Then
            ' Defaults are written only when no row is flagged translatable yet, so a flag set
            ' later by hand is not overwritten.
            rs.DoQuery("SELECT 1 from ""@MG2S_DVT_OITM_P"" where ""U_TradEnabled""='Y'")
            If rs.EoF Then
                rs.DoQuery("Update ""@MG2S_DVT_OITM_P"" set ""U_TradEnabled""='Y' where ""U_OITMNAME"" in ('ItemName', 'FrgnName','SWW','SalUnitMsr','BuyUnitMsr', 'PurPackMsr', 'SalPackMsr','InvntryUom','UserText')")
                ' Also flags OITM user fields of type A or M that have no edit type, no linked
                ' table and no valid values in UFD1. Their names get the U_ prefix to match
                ' U_OITMNAME.
                rs.DoQuery("Update ""@MG2S_DVT_OITM_P"" set ""U_TradEnabled""='Y' where ""U_OITMNAME"" in (SELECT 'U_'" + IIf(clsModules.isB1HVersion, "||", "+") + """AliasID"" from CUFD Where ""TableID"" = 'OITM' and ""TypeID"" in ('A','M') and COALESCE(""EditType"",'')='' and COALESCE(""RTable"",'')='' and ""FieldID"" not in (SELECT ""FieldID"" from UFD1 where ""TableID"" = 'OITM' ))")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Keys both dictionaries by field name. Add throws on a duplicate key, so the caller passes
    ''' new, empty dictionaries, as PreBuildBaseRefViews does.
    ''' </summary>
    Private Sub LoadTableFieldsDescrAndType(ByRef pTableName As String, ByRef FieldDesc As Dictionary(Of String, String), ByRef FieldType As Dictionary(Of String, SAPbobsCOM.BoFieldTypes))
        Dim RstTmp As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oSbobob As SAPbobsCOM.SBObob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        ' The recordset created just above is replaced by the one GetTableFieldList returns.
        RstTmp = oSbobob.GetTableFieldList(pTableName)
        While RstTmp.EoF = False

            FieldDesc.Add(RstTmp.Fields.Item("FieldName").Value.ToString(), RstTmp.Fields.Item("FieldDesc").Value.ToString())
            FieldType.Add(RstTmp.Fields.Item("FieldName").Value.ToString(), RstTmp.Fields.Item("FieldType").Value)
            RstTmp.MoveNext()
        End While
    End Sub

    ''' <summary>
    ''' Appends to the TheVueSAP and TheVueRef strings the caller passes in. ItemCodeField is set
    ''' only when a field maps to the ItemCode property.
    ''' </summary>
    Private Sub PreBuildBaseRefViews(ByVal pTableName As String, ByRef ItemCodeField As String, ByRef TheVueSAP As String, ByRef TheVueRef As String)
        Dim FieldDesc As New Dictionary(Of String, String)
        Dim FieldType As New Dictionary(Of String, SAPbobsCOM.BoFieldTypes)
        LoadTableFieldsDescrAndType(pTableName, FieldDesc, FieldType)
        Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oSbobob As SAPbobsCOM.SBObob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Dim Query As String
        If Not isB1HVersion Then
            ' Columns: 0 is the source column, 1 the property, 2 the reference user-field alias,
            ' built as 'Field' plus U_UDT_ZU (for example 5 gives Field5). The inner join with the
            ' catalogue drops mappings to columns that don't exist.
            Query = "Select T1.U_OITMNAME,  U_UDT_Prop as 'Prop' , T2.AliasID 'REF_Field',v.name 'OITM_Field' from ""@MG2S_DVT_" & pTableName & "_P"" T1 " &
           "inner join CUFD T2 on  T2.AliasID = 'Field'+cast(T1.U_UDT_ZU as nvarchar(10)) and T2.TableID='@MG2S_DVT_" & pTableName & "' " &
           "inner join (select name from sys.columns t1 where  T1.object_id =object_id('" & pTableName & "')) V on T1.U_OITMNAME = V.name "
        Else
            Query = "Select  T1.""U_OITMNAME"", ""U_UDT_Prop"" as ""Prop"" , T2.""AliasID"" ""REF_Field"",v.name ""OITM_Field"" " & vbCrLf &
           "from ""@MG2S_DVT_" & pTableName & "_P"" T1 " & vbCrLf &
           "inner join CUFD T2 on T2.""TableID""='@MG2S_DVT_" & pTableName & "' AND T2.""AliasID"" = 'Field' " + IIf(isB1HVersion, "||", "+") & " T1.""U_UDT_ZU"" " & vbCrLf &
           "inner join (select column_name as name from sys.columns t1 where Table_name ='" & pTableName & "' and Schema_name = '" & StrClean(sbocomp.CompanyDB, False) & "')  V on T1.""U_OITMNAME"" = V.name "
        End If
        rs.DoQuery(Query)
        Dim Ref, Oitm As New Hashtable
        Dim def, ref2, oitmf As String
        While rs.EoF = 0
            ' If two rows map the same source column, only the first is kept. Ref maps column to
            ' property, Oitm maps column to reference alias.
            If Not Ref.ContainsKey(rs.Fields.Item(0).Value) Then
                Ref.Add(rs.Fields.Item(0).Value, rs.Fields.Item(1).Value) 'dico Intern/Ref
                Oitm.Add(rs.Fields.Item(0).Value, rs.Fields.Item(2).Value)
            End If
            rs.MoveNext()
        End While

        Dim oitm_vue As Object
        Dim theOITMType, theREFType As Type
        ' A new Items object (or its intrastat extension) supplies default property values for the
        ' ELSE branch of the enum CASE expressions.
        oitm_vue = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
        If pTableName = "OITM" Then
            ' The DI interface type is used by reflection to read the declared type of each mapped
            ' property.
            theREFType = Type.GetType("SAPbobsCOM.Items,Interop.SAPbobsCOM", False, True)
            theOITMType = theREFType.GetInterface("IItems")
        Else
            theREFType = Type.GetType("SAPbobsCOM.ItemIntrastatExtension,Interop.SAPbobsCOM", False, True)
            theOITMType = theREFType.GetInterface("IItemIntrastatExtension")
            oitm_vue = oitm_vue.IntrastatExtension
        End If

        For Each item In FieldDesc.Keys
            ''GET FIELDS CODE Variables
            If item.ToUpper = "ITEMCODE" Then
                If pTableName = "OITM" Then

                    If Ref.ContainsKey(item) Then
                        ref2 = Ref(item) 'item intr
                        oitmf = """U_" & Oitm(item) & """" 'Field Intr
                        If ref2 = "ItemCode" Then ItemCodeField = oitmf
                    Else
                        'OitmNotFound
                        Throw New Exception("Impossible de générer la vue article : Zone code article introuvable")
                    End If

                End If

            Else

                ' Separators go into both strings together, so TheVueSAP and TheVueRef keep the
                ' same column order.
                If TheVueSAP <> "" Then
                    TheVueSAP += "," & vbCrLf
                    TheVueRef += "," & vbCrLf
                End If
                Select Case FieldType.Item(item)
                    Case SAPbobsCOM.BoFieldTypes.db_Alpha
                        ' Alphanumeric fields turn empty strings into null.
                        TheVueSAP += "case when coalesce( T0.""" & item & """,'') = '' then null else T0.""" & item & """ end as " & """" + StrClean(item.ToString, False) + """"
                    Case Else
                        TheVueSAP += "T0.""" & item & """ as " & """" + StrClean(item.ToString, False) + """"
                End Select

                ' Mapped fields read the reference column T0."U_<alias>". For example alias Field5
                ' gives T0."U_Field5".
                If Ref.ContainsKey(item) Then
                    def = Ref(item)
                    oitmf = """U_" & Oitm(item) & """"
                    If def = "ItemCode" Then ItemCodeField = oitmf

                    oitmf = "T0." & oitmf

                    If def.StartsWith("U_") Then
                        TheVueRef += oitmf + " as " & """" + StrClean(item.ToString, False) + """"
                    ElseIf def.StartsWith("Property") Then
                        Dim thetype As Type = Type.GetType("SAPbobsCOM.BoYesNoEnum,Interop.SAPbobsCOM", False, True)
                        TheVueRef += "Case " + oitmf
                        For i As Integer = 0 To System.Enum.GetValues(thetype).Length - 1
                            Dim valEnt = CType(System.Enum.GetValues(thetype)(i), Integer)
                            TheVueRef += " when '" + valEnt.ToString + "' then '" & oSbobob.ConvertEnumValueToValidValue("BoYesNoEnum", valEnt) & "' "
                        Next
                        TheVueRef += " else 'N'" + " end as " + """" + StrClean(item.ToString, False) + """"
                    ElseIf def = "ItemsGroupCode" Then
                        ' A null group code falls back to the first item group ordered by name.
                        TheVueRef += "coalesce(" + oitmf
                        TheVueRef += ", (SELECT TOP 1 ""ItmsGrpCod"" from OITB order by ""ItmsGrpNam"") ) "
                        TheVueRef += " as " + """" + StrClean(item.ToString, False) + """"
                    Else
                        ' def has to name a property of the interface chosen above, because its
                        ' declared type decides the conversion.
                        Dim pProperty = theOITMType.GetProperty(def)
                        Dim prType As Type = pProperty.PropertyType
                        Select Case prType.FullName
                            Case "System.Int32", "System.Double", "System.DateTime", "SAPbobsCOM.BoMaterialTypes", "SAPbobsCOM.IssuePrimarilyByEnum"

                                ' Numbers and dates are cast to text when the source column is
                                ' alphanumeric.
                                If FieldType.Item(item) = SAPbobsCOM.BoFieldTypes.db_Alpha Then
                                    TheVueRef += "Cast(" + oitmf + " as nvarchar(255)) as " & """" + StrClean(item.ToString, False) + """"
                                Else
                                    TheVueRef += oitmf + " as " + """" + StrClean(item.ToString, False) + """"
                                End If
                            Case "System.String"
                                ' String properties become an integer, 0 when null, for numeric
                                ' columns. Otherwise null becomes ''.
                                If FieldType.Item(item) = SAPbobsCOM.BoFieldTypes.db_Numeric Then
                                    TheVueRef += "case when " + oitmf + " is null then 0 else cast(" + oitmf + " as integer) end as " & """" + StrClean(item.ToString, False) + """"
                                Else
                                    TheVueRef += "case when " + oitmf + " is null then '' else " + oitmf + " end as " & """" + StrClean(item.ToString, False) + """"

                                End If

                            Case "SAPbobsCOM.BoTaxTypes"
                                ' A constant 'Y' is written; the mapped column is not read.
                                TheVueRef += " 'Y' as " + """" + StrClean(item.ToString, False) + """"
                            Case "SAPbobsCOM.TypeOfAdvancedRulesEnum"
                                TheVueRef += "Case " + oitmf

                                For i As Integer = 0 To System.Enum.GetValues(prType).Length - 1
                                    Dim valEnt = CType(System.Enum.GetValues(prType)(i), Integer)
                                    ' Only values 0, 2 and 1 get a WHEN branch, giving A, C and W.
                                    ' Other values fall to 'A'.
                                    Select Case valEnt
                                        Case 0
                                            TheVueRef += " when " + valEnt.ToString + " then 'A' "
                                        Case 2
                                            TheVueRef += " when " + valEnt.ToString + " then 'C' "
                                        Case 1
                                            TheVueRef += " when " + valEnt.ToString + " then 'W' "
                                    End Select
                                Next
                                TheVueRef += " else 'A' "
                                TheVueRef += " end as " & """" + StrClean(item.ToString, False) + """"
                            Case "SAPbobsCOM.ItemTypeEnum"
                                TheVueRef += "Case " + oitmf
                                For i As Integer = 0 To System.Enum.GetValues(prType).Length - 1
                                    Dim valEnt = CType(System.Enum.GetValues(prType)(i), Integer)
                                    ' Value 3 is forced to 'F'. Other values use the DI
                                    ' valid-value conversion.
                                    If valEnt = 3 Then
                                        TheVueRef += " when " + valEnt.ToString + " then 'F' "
                                    Else
                                        TheVueRef += " when " + valEnt.ToString + " then '" & oSbobob.ConvertEnumValueToValidValue(prType.Name.Replace("SAPbobsCOM.", ""), valEnt) & "' "
                                    End If
                                Next
                                ' The ELSE result is the default that a new object reports for
                                ' this property.
                                Dim ProvItmType = CInt(pProperty.GetValue(oitm_vue, Nothing))
                                TheVueRef += " else '" + oSbobob.ConvertEnumValueToValidValue(prType.Name.Replace("SAPbobsCOM.", ""), ProvItmType) & "'"
                                TheVueRef += " end as " & """" + StrClean(item.ToString, False) + """"
                            Case Else
                                TheVueRef += "Case " + oitmf
                                For i As Integer = 0 To System.Enum.GetValues(prType).Length - 1
                                    Dim valEnt = CType(System.Enum.GetValues(prType)(i), Integer)
                                    TheVueRef += " when " + valEnt.ToString + " then '" & oSbobob.ConvertEnumValueToValidValue(prType.Name.Replace("SAPbobsCOM.", ""), valEnt) & "' "
                                Next

                                Dim ProvItmType = CInt(pProperty.GetValue(oitm_vue, Nothing))
                                ' For ProductSrc a default of 0 is replaced by 1 before
                                ' conversion.
                                If item = "ProductSrc" AndAlso ProvItmType = 0 Then
                                    ProvItmType = 1
                                End If

                                TheVueRef += " else '" + oSbobob.ConvertEnumValueToValidValue(prType.Name.Replace("SAPbobsCOM.", ""), ProvItmType) + "'"
                                TheVueRef += " end as " & """" + StrClean(item.ToString, False) + """"
                        End Select
                    End If

                Else
                    ' Unmapped fields are read under the same name from alias T1, so the query
                    ' that uses TheVueRef has to define T1.
                    TheVueRef += " T1." & """" + item.ToString + """ as " + """" + StrClean(item.ToString, False) + """"
                End If
            End If
        Next

    End Sub
End Class
