' Runs an SAP Business One wizard that lists reference-catalogue rows not yet present as items.
' The user can narrow them with up to eight field filters, choose which catalogue columns to show,
' and create or remove the checked rows. Form_Load opens the form and passes the rest of the setup
' to a background thread running LoadCombos, which fills the filter combos, builds the
' property-to-column map CorrespOFProps, restores saved filters and runs the first search;
' LoadDone keeps the action buttons idle until that finishes. Loadselect builds the search SQL
' from the displayed-column settings and from the filters, whose edit boxes FilterSelected binds
' to typed user data sources. A second pane edits the displayed columns through the Params grid,
' which SaveDisplayParams writes back before the result pane returns.
Imports System.Text
Imports MG2S_SBOClass
Imports MG2S_SBOClass.SBOTools
Imports MG2S_ClassLib.Objets
Imports System.Reflection
Imports SAPbobsCOM
Imports B1_SolriTix_BaseRefLib


Public Class ModuleBaseRef_frmAssistantCreation
    Inherits clsSBOForms

    ''' <summary>
    ''' Result grid. Its first column is a check box marking rows for creation or removal; the other
    ''' columns come from the displayed-column settings.
    ''' </summary>
    Dim Articles As SAPbouiCOM.Grid
    ''' <summary>
    ''' Display-settings grid on pane 2. It has one row per shown column, with Colonne (mapping
    ''' code), Affichage (caption) and Ordre (position), plus a trailing blank row for a new entry.
    ''' </summary>
    Dim Params As SAPbouiCOM.Grid
    ''' <summary>
    ''' Maps each property name of the mapping table to the catalogue column holding it, as "U_"
    ''' plus the joined field alias; a property stored in field number 3 maps to "U_Field3". Filled
    ''' once by LoadCombos and read by Loadselect, the filters and the item buttons. Property names
    ''' must be unique, since Hashtable.Add throws on a repeat.
    ''' </summary>
    Private CorrespOFProps As New Hashtable
    ''' <summary>
    ''' Holds the answer to the over-1000-rows question: Nothing before any search, "Y" once the
    ''' count was run and accepted, "N" when the list is capped at 1000 rows. Loadselect(True)
    ''' reuses it instead of asking again.
    ''' </summary>
    Private LastAnswers As String = Nothing
    ''' <summary>
    ''' UsedDataSource and AvailableDataSource both map a user data source alias to its BoDataType.
    ''' FilterSelected moves aliases between them so a released source can be rebound to another
    ''' filter of the same type instead of adding a new one.
    ''' </summary>
    Private UsedDataSource As New Hashtable
    Private AvailableDataSource As New Hashtable


    ''' <summary>
    ''' Shared across instances so each opened wizard gets its own form UID: the first gets suffix
    ''' 0, the next 1, and so on.
    ''' </summary>
    Private Shared TypeCount As Integer = 0
    ''' <summary>
    ''' Set at the end of LoadCombos even after a failed load, so the buttons are never blocked for
    ''' good.
    ''' </summary>
    Private LoadDone As Boolean = False

    ''' <summary>
    ''' Returns True while the background load is still running, after telling the user to wait;
    ''' button handlers exit early on True.
    ''' </summary>
    Private Function LoadPending() As Boolean
        If LoadDone Then Return False
        SetStatusBarMessage("Chargement en cours, veuillez patienter", SAPbouiCOM.BoMessageTime.bmt_Short, False)
        Return True
    End Function

    Public Overrides Sub Form_Load(Optional ByVal pformUid As String = "")  'Load par default d'une form

        Try
            Dim xDoc As New System.Xml.XmlDocument


            ' The UID is taken before the counter is incremented and is then written into the form
            ' XML below, so two open wizards never share a UID.
            FormUID = "IXVINOR_FAssCre" & TypeCount.ToString
            TypeCount += 1

            ' charge le Xml de la form
            xDoc.Load(MG2S_ClassLib.Objets.AppPath(True) & "ModuleBaseRef_frmAssistantCreation.srf")

            ' Overwrites the uid attribute of the form definition so the loaded form carries the
            ' per-instance UID.
            xDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID

            SBOForm = LoadFormWithSettings(AppName, xDoc)

            SBOForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Ok


            Articles = SBOForm.Items.Item("gSelection").Specific
            Params = SBOForm.Items.Item("ZeParams").Specific

            ' The remaining setup runs on a separate thread, so Form_Load returns at once. Until
            ' LoadCombos ends, LoadDone stays False and LoadPending holds back the search and item
            ' buttons.
            Dim LoadTh As New System.Threading.Thread(AddressOf LoadCombos)
            LoadTh.Start()

        Catch ex As Exception
            SetStatusBarMessage("Erreur au chargement de l'assistant de création : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the eight filter combos and CorrespOFProps from the mapping table, then restores saved
    ''' filters and shows the first result page. The form is unfrozen and LoadDone is set after the
    ''' Try block, so both happen even if a step throws.
    ''' </summary>
    Private Sub LoadCombos()
        Dim rsetList As SAPbobsCOM.Recordset
        Dim SqlCom As String
        Dim MyTime1 As Date
        Try
            FormLoadSettings(AppName, FormUID, True, False)
            rsetList = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The join keeps only mapping rows whose catalogue user field exists, matching AliasID
            ' to "Field" plus U_UDT_ZU. IIf picks "||" when isB1HVersion is set and "+" otherwise
            ' as the string concatenation operator. Sorting by property name sets the combo order.
            rsetList.DoQuery("Select T1.""U_UDT_Prop"" ""Prop"", T2.""AliasID"" as ""ZU_NAME"" from ""@MG2S_DVT_OITM_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@MG2S_DVT_OITM' and T2.""AliasID""='Field'" + IIf(isB1HVersion, "||", "+") + "cast(T1.""U_UDT_ZU"" as varchar(10)) order by 1")

            ' One ValidValues XML fragment per filter combo, each starting with an empty value so
            ' a filter can be cleared.
            Dim Props(7) As String
            For i As Integer = 1 To 8
                Props(i - 1) = "<ValidValue value=""" & """ description=""""/>"
            Next
            MyTime1 = Now

            SBOForm.Freeze(True)
            While Not (rsetList.EoF)
                For i As Integer = 1 To 8
                    ' The property name serves as both value and description, and the same list
                    ' goes to all eight combos.
                    Props(i - 1) &= "<ValidValue value=""" & rsetList.Fields.Item(0).Value.ToString & """ description=""" & rsetList.Fields.Item(0).Value.ToString & """/>"
                Next
                CorrespOFProps.Add(rsetList.Fields.Item(0).Value.ToString, "U_" & rsetList.Fields.Item(1).Value.ToString)

                rsetList.MoveNext()
            End While


            ' All valid values go in through one batch XML update of the combos cTypeF1 to
            ' cTypeF8, rather than one ValidValues.Add call per value and combo.
            SqlCom = ("<?xml version=""1.0"" encoding=""UTF-16"" ?>")
            SqlCom &= "<Application><forms><action type=""update""><form uid=""" & FormUID & """ >"
            SqlCom &= "<items><action type=""update"">"
            For i As Integer = 1 To 8
                SqlCom &= "<item uid=""" & "cTypeF" & i.ToString & """><specific><ValidValues><action type=""add"">" & Props(i - 1) & "</action></ValidValues></specific></item>"
            Next
            SqlCom &= "</action></items></form></action></forms></Application>"
            sboapp.LoadBatchActions(SqlCom)

            For i As Integer = 1 To 8
                CType(SBOForm.Items.Item("cTypeF" & i.ToString).Specific, SAPbouiCOM.ComboBox).ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
            Next

            ' The order matters. LoadParams selects saved values, which must already be valid
            ' values of the combos. Setting LastAnswers to "N" makes the first Loadselect(True)
            ' cap the list at 1000 rows without asking.
            LoadParams()
            LastAnswers = "N"
            Loadselect(True)
        Catch ex As Exception
            SetStatusBarMessage("LoadParams : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
        SBOForm.Freeze(False)
        LoadDone = True

    End Sub

    ''' <summary>
    ''' Writes the Params grid back to the mapping table as the displayed columns, then renumbers
    ''' them. Returns False on error so the caller stays on the settings pane.
    ''' </summary>
    Private Function SaveDisplayParams() As Boolean
        Dim rsetList As SAPbobsCOM.Recordset
        Dim WSet As SAPbobsCOM.Recordset
        Dim Order As Integer
        Try
            rsetList = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            WSet = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Every column is hidden first, so a row removed from the grid stops being displayed;
            ' each grid row then marks its code as shown, with its order and caption.
            rsetList.DoQuery("Update  ""@MG2S_DVT_OITM_P"" set ""U_Aff""='N'")
            For Line As Integer = 0 To Params.DataTable.Rows.Count - 1
                rsetList.DoQuery("Update  ""@MG2S_DVT_OITM_P""" & _
                 "  Set ""U_Aff""='Y' , ""U_OrdreAff""='" & StrClean(Params.DataTable.GetValue("Ordre", Line).ToString, False) & _
                 "', ""U_AffName""='" & StrClean(Params.DataTable.GetValue("Affichage", Line), False) & _
                 "' where ""Code""='" & StrClean(Params.DataTable.GetValue("Colonne", Line), False) & "'")
            Next
            ' Renumbers the shown columns 1, 2, 3 in saved order, using WSet for the updates while
            ' rsetList is being read. Rows with orders 2, 5 and 9 get 1, 2 and 3.
            rsetList.DoQuery("Select ""Code"" from ""@MG2S_DVT_OITM_P"" where ""U_Aff"" ='Y' order by ""U_OrdreAff""")
            Order = 1
            While Not (rsetList.EoF)
                WSet.DoQuery("Update  ""@MG2S_DVT_OITM_P""" & _
                 "  Set ""U_OrdreAff""='" & Order.ToString & _
                 "' where ""Code""='" & StrClean(rsetList.Fields.Item("Code").Value.ToString, False) & "'")
                Order += 1
                rsetList.MoveNext()
            End While
            ' Forces the ItemCode column to be shown, with order 0 so it comes first, because the
            ' create and delete buttons read the item code from the result grid.
            rsetList.DoQuery("Update ""@MG2S_DVT_OITM_P"" Set ""U_Aff""='Y' , ""U_OrdreAff""=0, ""U_AffName""='Code Article'  where Upper(""U_UDT_Prop"")='ITEMCODE' and ""U_Aff""<>'Y' ")
            ' A shown column without a caption gets its property name as caption.
            rsetList.DoQuery("Update ""@MG2S_DVT_OITM_P"" Set  ""U_AffName""=""U_UDT_Prop"" where ""U_Aff""='Y' and coalesce(""U_AffName"",'')=''")
        Catch ex As Exception
            SetStatusBarMessage("SaveDisplayParams : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Fills the settings pane from the mapping table and turns Colonne into a combo listing every
    ''' mapping code by property name.
    ''' </summary>
    Private Sub LoadDisplayParams()

        SBOForm.Freeze(True)
        Try
            Dim rsetList As SAPbobsCOM.Recordset
            rsetList = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' When no column is shown at all, ItemCode, ItemName and ItemsGroupCode are seeded as
            ' the first three shown columns.
            rsetList.DoQuery("Select 1 from ""@MG2S_DVT_OITM_P"" T1 Where T1.""U_Aff""='Y' ")
            If rsetList.EoF Then
                rsetList.DoQuery("Update ""@MG2S_DVT_OITM_P"" Set ""U_Aff""='Y' , ""U_OrdreAff""=1, ""U_AffName""='Code Article'  where Upper(""U_UDT_Prop"")='ITEMCODE' ")
                rsetList.DoQuery("Update ""@MG2S_DVT_OITM_P"" Set ""U_Aff""='Y' , ""U_OrdreAff""=2, ""U_AffName""='Désignation' where Upper(""U_UDT_Prop"")='ITEMNAME' ")
                rsetList.DoQuery("Update ""@MG2S_DVT_OITM_P"" Set ""U_Aff""='Y' , ""U_OrdreAff""=3, ""U_AffName""='Groupe Article' where Upper(""U_UDT_Prop"")='ITEMSGROUPCODE' ")
            End If

            Params.DataTable.ExecuteQuery("Select T1.""Code"" ""Colonne"", ""U_AffName"" ""Affichage"", T1.""U_OrdreAff"" ""Ordre"" from ""@MG2S_DVT_OITM_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@MG2S_DVT_OITM' and T2.""AliasID""='Field'" + IIf(isB1HVersion, "||", "+") + "cast(T1.""U_UDT_ZU"" as varchar(10)) Where T1.""U_Aff""='Y' order by T1.""U_OrdreAff"" ")

            Params.Columns.Item("Colonne").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            Dim Combo As SAPbouiCOM.ComboBoxColumn
            Combo = Params.Columns.Item("Colonne")
            Combo.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            rsetList.DoQuery("Select ""Code"", ""U_UDT_Prop"" from ""@MG2S_DVT_OITM_P""  order by 2 ")
            ' The blank entry lets a row be cleared; clearing sets its order to 0 in
            ' Form_ItemEvent.
            Combo.ValidValues.Add("", "")
            While Not (rsetList.EoF)
                Combo.ValidValues.Add(rsetList.Fields.Item(0).Value.ToString, rsetList.Fields.Item(1).Value.ToString)
                rsetList.MoveNext()
            End While
            Combo.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
            ' Adds the blank row used to pick a new column.
            Params.DataTable.Rows.Add(1)
        Catch ex As Exception
            SetStatusBarMessage("LoadDisplayParams : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
        SBOForm.Freeze(False)

    End Sub
    ''' <summary>
    ''' Saves only combos that have a value, numbered from 1 without gaps. Filters set in combos 1
    ''' and 3 are saved as ParamType1 and ParamType2, with their texts as ParamVal1 and ParamVal2.
    ''' The remaining type slots up to 8 are emptied, which is where LoadParams stops reading.
    ''' </summary>
    Private Sub SaveParams()
        Try
            Dim ParamCO As SAPbouiCOM.ComboBox
            Dim ParamTX As SAPbouiCOM.EditText
            Dim Count As Integer = 1

            For i As Integer = 1 To 8
                ParamCO = SBOForm.Items.Item("cTypeF" & i.ToString).Specific
                If ParamCO.Selected.Value <> "" Then
                    LocalSaveSetting(AppName, "FormCreate", "ParamType" & Count.ToString, ParamCO.Selected.Value)
                    ParamTX = SBOForm.Items.Item("tValF" & i.ToString).Specific
                    LocalSaveSetting(AppName, "FormCreate", "ParamVal" & Count.ToString, ParamTX.String)
                    Count += 1
                End If
            Next
            For i As Integer = Count To 8
                LocalSaveSetting(AppName, "FormCreate", "ParamType" & i.ToString, "")

            Next

        Catch ex As Exception
            SetStatusBarMessage("SaveParams : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try

    End Sub
    ''' <summary>
    ''' Restores filters saved by SaveParams into consecutive combos, stopping at the first empty
    ''' type slot. A slot that fails to restore is skipped and does not use up a combo.
    ''' </summary>
    Private Sub LoadParams()
        Dim CompChamp As Integer = 1
        Dim ParamCO As SAPbouiCOM.ComboBox
        Dim ParamTX As SAPbouiCOM.EditText
        For i As Integer = 1 To 8


            If LocalGetSetting(AppName, "FormCreate", "ParamType" & i.ToString, "") <> "" Then
                Try
                    ParamCO = SBOForm.Items.Item("cTypeF" & CompChamp.ToString).Specific
                    ParamCO.Select(LocalGetSetting(AppName, "FormCreate", "ParamType" & i.ToString, ""))
                    ParamTX = SBOForm.Items.Item("tValF" & CompChamp.ToString).Specific
                    ParamTX.String = LocalGetSetting(AppName, "FormCreate", "ParamVal" & i.ToString, "")
                    CompChamp += 1
                Catch ex As Exception

                End Try
            Else
                Exit For
            End If

        Next
    End Sub

    ''' <summary>
    ''' Builds and runs the search on the catalogue table. The select list follows the shown columns
    ''' and their property kind, and the where clause follows the filled filters. UseLastAnswers
    ''' decides whether the over-1000 check is reused or run again; afterwards the grid columns get
    ''' captions, sorting and enum combos.
    ''' </summary>
    Public Sub Loadselect(Optional ByVal UseLastAnswers As Boolean = False)
        SBOForm.Freeze(True)
        Try

            Dim ParamCO As SAPbouiCOM.ComboBox
            ' Reflection on the interop Items type gives the .NET type of a standard item
            ' property, used to tell enum columns from plain ones.
            Dim MyType As Type = Type.GetType("SAPbobsCOM.Items,Interop.SAPbobsCOM", False, True)
            Dim MyItm As SAPbobsCOM.Items = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
            Dim ReqQuery As New System.Text.StringBuilder("Select 'N' as ""Sélectionner""  ")
            ' Corresps maps a result column to a table of enum number (as text) to enum name, for
            ' combo display; CorrespName maps it to its caption.
            Dim Corresps As New Hashtable
            Dim CorrespName As New Hashtable
            Dim rset As SAPbobsCOM.Recordset
            rset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            rset.DoQuery("Select T1.""Code"" ""Colonne"", ""U_AffName"" ""Affichage"", T2.""AliasID"", T1.""U_UDT_Prop"" from ""@MG2S_DVT_OITM_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@MG2S_DVT_OITM' and T2.""AliasID""='Field'" + IIf(isB1HVersion, "||", "+") + "cast(T1.""U_UDT_ZU"" as varchar(10)) Where T1.""U_Aff""='Y' order by T1.""U_OrdreAff"" ")
            While Not (rset.EoF)
                ' Shown columns whose property is not in CorrespOFProps are left out of the query.
                If CorrespOFProps.ContainsKey(rset.Fields.Item("U_UDT_Prop").Value.ToString) Then
                    Dim RSPropVal As String = rset.Fields.Item("U_UDT_Prop").Value.ToString
                    ' "Property" entries all take the enum type of Items.Properties(1). The column
                    ' is cast to text so its values can match the string keys of PropValues.
                    If RSPropVal.ToString.StartsWith("Property") Then
                        Try
                            ReqQuery.Append(", cast(T1.""U_" & rset.Fields.Item("AliasID").Value.ToString & """ as varchar(10)) ""U_" & rset.Fields.Item("AliasID").Value.ToString & """")
                            CorrespName.Add("U_" & rset.Fields.Item("AliasID").Value.ToString, rset.Fields.Item("Affichage").Value.ToString)
                            Dim PropValues As New Hashtable
                            Dim MySubType As Type = Type.GetType(MyItm.Properties(1).GetType.ToString & ",Interop.SAPbobsCOM", False, True)
                            For Each val As Object In [Enum].GetValues(MySubType)
                                PropValues.Add(CInt(val).ToString, [Enum].GetName(MySubType, val))
                            Next

                            Corresps.Add("U_" & rset.Fields.Item("AliasID").Value.ToString, PropValues)
                        Catch ex As Exception

                        End Try
                    ElseIf Not RSPropVal.ToString.StartsWith("U_") Then
                        ' Standard item fields are looked up by name on the IItems interface.
                        ' Enum-like ones (type name containing Enum or starting with Bo) are cast
                        ' to text, like the Property columns.
                        Dim MyProp As PropertyInfo = MyType.GetInterface("IItems").GetProperty(RSPropVal)
                        If MyProp.PropertyType.Name.ToString.Contains("Enum") Or MyProp.PropertyType.Name.ToString.StartsWith("Bo") Then
                            ReqQuery.Append(", cast(T1.""U_" & rset.Fields.Item("AliasID").Value.ToString & """ as varchar(10)) ""U_" & rset.Fields.Item("AliasID").Value.ToString & """")
                        Else
                            ReqQuery.Append(", T1.""U_" & rset.Fields.Item("AliasID").Value.ToString & """ ")
                        End If
                        CorrespName.Add("U_" & rset.Fields.Item("AliasID").Value.ToString, rset.Fields.Item("Affichage").Value.ToString)
                        ' Enum.GetValues throws for a non-enum type, and the empty catch then
                        ' skips the value table, so only enum-typed properties get combos.
                        Try
                            Dim PropValues As New Hashtable
                            Dim MySubType As Type = MyProp.PropertyType

                            For Each val As Object In [Enum].GetValues(MySubType)
                                PropValues.Add(CInt(val).ToString, [Enum].GetName(MySubType, val))
                            Next
                            Corresps.Add("U_" & rset.Fields.Item("AliasID").Value.ToString, PropValues)
                        Catch ex As Exception

                        End Try
                    Else
                        ' User fields, whose names start with "U_", are selected as stored, with
                        ' no enum lookup.
                        ReqQuery.Append(", T1.""U_" & rset.Fields.Item("AliasID").Value.ToString & """ ")
                        CorrespName.Add("U_" & rset.Fields.Item("AliasID").Value.ToString, rset.Fields.Item("Affichage").Value.ToString)

                    End If
                End If

                rset.MoveNext()
            End While

            ' Both left joins must find nothing. The list therefore holds only catalogue items
            ' not yet in OITM, either under the same ItemCode or linked through
            ' U_SYMETIX_DVT_ItemCode. Items created here drop out of the list on the next
            ' reload.
            ReqQuery.Append(" From ""@MG2S_DVT_OITM"" T1 Left Join OITM T2 on T2.""ItemCode""=T1.""" + CorrespOFProps("ItemCode") + """  " + _
                            "LEFT JOIN OITM T3 on T3.""U_SYMETIX_DVT_ItemCode""=T1.""" + CorrespOFProps("ItemCode") + """  " + _
                            "Where T3.""ItemCode"" is null and T2.""ItemCode"" is null")

            ' The bridge object converts a date typed in the form's display format for the SQL
            ' condition.
            Dim MyDate As SAPbobsCOM.SBObob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            Dim Value As SAPbouiCOM.EditText
            For i As Integer = 1 To 8
                ParamCO = SBOForm.Items.Item("cTypeF" & i.ToString).Specific
                If ParamCO.Selected.Value <> "" Then
                    Value = SBOForm.Items.Item("tValF" & i.ToString).Specific
                    If Value.String <> "" Then

                        ' The comparison follows the type of the user data source that
                        ' FilterSelected bound to the edit box. Text is a case-insensitive prefix
                        ' match with * as wildcard, so "ab*c" gives LIKE UPPER('ab%c%'). Dates
                        ' become an equality on the converted date; other types an equality on the
                        ' value read by SBOVal.
                        Select Case SBOForm.DataSources.UserDataSources.Item(Value.DataBind.Alias).DataType
                            Case SAPbouiCOM.BoDataType.dt_LONG_TEXT
                                ReqQuery.Append(" And UPPER(T1.""" + CorrespOFProps.Item(ParamCO.Selected.Value) + """)")

                                ReqQuery.Append(" like (UPPER('" & StrClean(SBOForm.DataSources.UserDataSources.Item(Value.DataBind.Alias).ValueEx.Replace("*", "%"), False) & "%'))")

                            Case SAPbouiCOM.BoDataType.dt_DATE
                                ReqQuery.Append(" And T1.""" + CorrespOFProps.Item(ParamCO.Selected.Value) + """")
                                ReqQuery.Append("='" & Date2SQL(MyDate.Format_StringToDate(Value.String).Fields.Item(0).Value, False, False) & "'")

                            Case Else
                                ReqQuery.Append(" And T1.""" + CorrespOFProps.Item(ParamCO.Selected.Value) + """")
                                ReqQuery.Append("='" & Str(SBOVal(Value.String)) & "'")

                        End Select
                    End If
                End If
            Next
            ' With UseLastAnswers and a known answer, no count runs: "N" caps the list and "Y"
            ' shows all. Otherwise the query is counted as a subquery; above 1000 rows the user
            ' decides, and the second button ("Non") adds TOP 1000 and stores "N".
            If UseLastAnswers AndAlso LastAnswers IsNot Nothing Then
                If LastAnswers = "N" Then
                    ReqQuery.Replace("Select 'N' as ""Sélectionner""", "Select TOP 1000 'N' as ""Sélectionner""")
                    SetStatusBarMessage("Affichage des 1000 premier enregistrements", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                End If
            Else
                rset.DoQuery("Select count(*) from (" + ReqQuery.ToString + ")V")
                LastAnswers = "Y"
                If Not rset.EoF Then

                    If rset.Fields.Item(0).Value > 1000 Then
                        If sboapp.MessageBox("Attention, le nombre d'enregistrement depasse 1000. L'affichage d'un nombre important d'enregistrement peut engendrer une perte de performance. Confirmer?", 1, "Oui", "Non") = 2 Then
                            LastAnswers = "N"
                            SetStatusBarMessage("Affichage des 1000 premier enregistrements", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ReqQuery.Replace("Select 'N' as ""Sélectionner""", "Select TOP 1000 'N' as ""Sélectionner""")
                        End If
                    End If
                End If
            End If

            Articles.DataTable.ExecuteQuery(ReqQuery.ToString)
            SBOForm.Settings.Enabled = False
            ' The check box column is the only editable one. The rest are read-only and sortable,
            ' take their captions from CorrespName and, for enum columns, get a description-only
            ' combo built from Corresps.
            For Each col As SAPbouiCOM.GridColumn In Articles.Columns
                If col.UniqueID = "Sélectionner" Then
                    col.Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
                    col.Editable = True
                Else
                    col.Editable = False
                    col.TitleObject.Sortable = True

                    If CorrespName.ContainsKey(col.UniqueID) Then
                        col.TitleObject.Caption = CorrespName.Item(col.UniqueID)
                    End If
                    If Corresps.ContainsKey(col.UniqueID) Then
                        col.Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                        Dim SubCorresp As Hashtable = Corresps.Item(col.UniqueID)
                        Dim CombCol As SAPbouiCOM.ComboBoxColumn = Articles.Columns.Item(col.UniqueID)
                        CombCol.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                        For Each Key As String In SubCorresp.Keys
                            CombCol.ValidValues.Add(Key, SubCorresp.Item(Key))
                        Next
                    End If


                End If

            Next
        Catch ex As Exception
            SetStatusBarMessage("Loadselect: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
        SBOForm.Freeze(False)

    End Sub

    ''' <summary>
    ''' Handles ordering in the settings grid, the filter combos, the pane and item buttons, and
    ''' saves settings on close.
    ''' </summary>
    Public Overrides Sub Form_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    If (pEvent.ItemUID = "ZeParams") Then
                        If pEvent.Row >= 0 Then

                            Dim NewLine As Boolean = True
                            ' Picking a column in a settings row gives it the next order after the
                            ' highest one, so with orders 1, 2 and 3 the row gets 4; clearing the
                            ' column sets 0. A blank row is added only when no row has an empty
                            ' Colonne, so a free row stays available.
                            Dim Line As Integer = Params.GetDataTableRowIndex(pEvent.Row)
                            Dim MaxOrdre As Integer = 0
                            For i As Integer = 0 To Params.DataTable.Rows.Count - 1
                                If Params.DataTable.GetValue("Colonne", i) = "" Then
                                    NewLine = False
                                End If
                                If MaxOrdre < Params.DataTable.GetValue("Ordre", i) Then
                                    MaxOrdre = Params.DataTable.GetValue("Ordre", i)
                                End If
                            Next

                            If Params.DataTable.GetValue("Colonne", Line) <> "" Then
                                Params.DataTable.SetValue("Ordre", Line, MaxOrdre + 1)
                            Else
                                Params.DataTable.SetValue("Ordre", Line, 0)
                            End If
                            If NewLine Then
                                Params.DataTable.Rows.Add(1)
                            End If
                        End If
                    Else
                        ' Any other combo selection is handled as a filter combo, cTypeF1 to
                        ' cTypeF8.
                        FilterSelected(pEvent.ItemUID)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "bRecherche"
                            If LoadPending() Then Exit Sub
                            ' A plain Loadselect counts the rows again and may ask about the
                            ' 1000-row limit.
                            Loadselect()

                        Case "bGoSel"
                            If LoadPending() Then Exit Sub
                            ' Leaves the settings pane only when the save succeeded; the reload
                            ' reuses the last 1000-row answer.
                            If SaveDisplayParams() Then
                                SBOForm.PaneLevel = 1
                                Loadselect(True)
                            End If
                        Case "bGoAff"
                            ' Pane 2 is the display-settings pane; this button is not held back by
                            ' LoadPending.
                            SBOForm.PaneLevel = 2
                            LoadDisplayParams()
                        Case "bCreer", "bDelete"
                            If LoadPending() Then Exit Sub
                            Dim Action As String = "A" 'A pour Add et D pour Delete
                            If pEvent.ItemUID = "bDelete" Then

                                If sboapp.MessageBox("Confirmez-vous la suppression des articles sélectionnés de la base de référence?", 1, "Oui", "Non") = 2 Then
                                    Exit Sub
                                End If
                                Action = "D"
                            End If

                            ' Each checked row is handled by its item code, read from the result
                            ' column that CorrespOFProps maps to ItemCode, which is why that
                            ' column is always shown.
                            Dim WorkData As New clsSBOFormsReader
                            WorkData.ReadDataTable(SBOForm.DataSources.DataTables.Item(Articles.DataTable.UniqueID))
                            For i As Integer = 0 To WorkData.DataTable_Count - 1
                                If WorkData.DataTable_Value(i, "Sélectionner") = "Y" Then
                                    Dim ArtCode As String = ""
                                    Select Case Action
                                        Case "A"
                                            ' A True return counts as failure: the text from
                                            ' LastImportErrors is shown and the loop stops,
                                            ' leaving later checked rows untouched. ArtCode
                                            ' receives the code of the created item.
                                            If SharedTools_ImportArticle.ImportFromBaseRef(WorkData.DataTable_Value(i, CorrespOFProps.Item("ItemCode")), Nothing, ArtCode) Then

                                                SetStatusBarMessage("Erreur à la création de l'article '" + WorkData.DataTable_Value(i, CorrespOFProps.Item("ItemCode")) + "' : " + SharedTools_ImportArticle.LastImportErrors, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                Exit For
                                            Else

                                                SetStatusBarMessage("Article créer : '" & ArtCode & "'", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                            End If
                                        Case "D"
                                            ' Removal from the catalogue follows the same rule:
                                            ' True stops the loop with the error text.
                                            If SharedTools_ImportArticle.DropFromBaseRef(WorkData.DataTable_Value(i, CorrespOFProps.Item("ItemCode"))) Then

                                                SetStatusBarMessage("Erreur à la suppression de l'article '" + WorkData.DataTable_Value(i, CorrespOFProps.Item("ItemCode")) + "' : " + SharedTools_ImportArticle.LastImportErrors, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                Exit For
                                            Else

                                                SetStatusBarMessage("Article supprimé de la base référence : '" + WorkData.DataTable_Value(i, CorrespOFProps.Item("ItemCode")) + "'", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                            End If
                                    End Select

                                End If

                            Next
                            ' Reloading with the last answer drops created items from the list,
                            ' since the query excludes codes already in OITM.
                            Loadselect(True)
                    End Select

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE

                    ' Saves the form settings and the filter choices so LoadParams can restore
                    ' them next time.
                    FormSaveSettings(AppName, FormUID, True, False)
                    SaveParams()


            End Select


        Catch ex As Exception
            SetStatusBarMessage("Form_ItemEvent: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try

    End Sub
    ''' <summary>
    ''' Reacts to a change in a filter combo. It reveals the next filter row and rebinds the value
    ''' box to a user data source matching the chosen field's type, which decides how Loadselect
    ''' compares the value.
    ''' </summary>
    Private Sub FilterSelected(ByVal pitemUid As String)
        Dim ParamCO As SAPbouiCOM.ComboBox = SBOForm.Items.Item(pitemUid).Specific
        Dim Index As Integer
        Dim MyItm As SAPbobsCOM.Items = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
        ' The filter number comes from the item UID, so "cTypeF3" gives 3. A value in filter 3
        ' shows filter 4, up to filter 8, and filters are never hidden again.
        Index = pitemUid.Replace("cTypeF", "")
        Dim MyType As Type = Type.GetType("SAPbobsCOM.Items,Interop.SAPbobsCOM", False, True)

        If (ParamCO.Selected.Value <> "" AndAlso Index < 8) Then
            SBOForm.Items.Item("lF" & ((Index + 1).ToString)).Visible = True
            SBOForm.Items.Item("cTypeF" & ((Index + 1).ToString)).Visible = True
            SBOForm.Items.Item("tValF" & ((Index + 1).ToString)).Visible = True
        End If
        Dim Value As SAPbouiCOM.EditText = SBOForm.Items.Item("tValF" & Index.ToString).Specific

        If ParamCO.Selected.Value <> "" Then

            Dim DBType As SAPbouiCOM.BoDataType
            ' Any previous binding goes back to the pool first, so the box can take a source of
            ' another type.
            If (Value.DataBind.DataBound) Then
                UsedDataSource.Remove(Value.DataBind.Alias)
                AvailableDataSource.Add(Value.DataBind.Alias, SBOForm.DataSources.UserDataSources.Item(Value.DataBind.Alias).DataType)
                Value.DataBind.UnBind()
            End If
            ' User fields take their type from the DI API field definition, and "Property" entries
            ' are text. Standard fields map by .NET type: String and BoYesNoEnum to text, Date to
            ' date, Integer to short number, anything else to quantity.
            If ParamCO.Selected.Value.StartsWith("U_") Then
                Select Case MyItm.UserFields.Fields.Item(ParamCO.Selected.Value).Type
                    Case SAPbobsCOM.BoFieldTypes.db_Alpha
                        DBType = SAPbouiCOM.BoDataType.dt_LONG_TEXT
                    Case SAPbobsCOM.BoFieldTypes.db_Memo
                        DBType = SAPbouiCOM.BoDataType.dt_LONG_TEXT
                    Case SAPbobsCOM.BoFieldTypes.db_Numeric
                        DBType = SAPbouiCOM.BoDataType.dt_SHORT_NUMBER
                    Case SAPbobsCOM.BoFieldTypes.db_Date
                        DBType = SAPbouiCOM.BoDataType.dt_DATE
                    Case SAPbobsCOM.BoFieldTypes.db_Float
                        DBType = SAPbouiCOM.BoDataType.dt_QUANTITY
                End Select

            ElseIf ParamCO.Selected.Value.StartsWith("Property") Then
                DBType = SAPbouiCOM.BoDataType.dt_LONG_TEXT
            Else

                Dim Myprop As PropertyInfo = MyType.GetInterface("IItems").GetProperty(ParamCO.Selected.Value)
                Select Case Myprop.PropertyType.ToString()
                    Case GetType(String).ToString, GetType(SAPbobsCOM.BoYesNoEnum).ToString
                        DBType = SAPbouiCOM.BoDataType.dt_LONG_TEXT
                    Case GetType(Date).ToString
                        DBType = SAPbouiCOM.BoDataType.dt_DATE
                    Case GetType(Integer).ToString
                        DBType = SAPbouiCOM.BoDataType.dt_SHORT_NUMBER
                    Case Else
                        DBType = SAPbouiCOM.BoDataType.dt_QUANTITY
                End Select
            End If
            ' The first pooled source of the same type is reused and moved to the used list; Exit
            ' For leaves the loop right after the pool changes.
            For Each SrcName As String In AvailableDataSource.Keys
                If CInt(AvailableDataSource.Item(SrcName)) = DBType Then
                    Value.DataBind.SetBound(True, "", SrcName)
                    AvailableDataSource.Remove(Value.DataBind.Alias)
                    UsedDataSource.Add(Value.DataBind.Alias, SBOForm.DataSources.UserDataSources.Item(Value.DataBind.Alias).DataType)
                    Exit For
                End If

            Next

            ' With no matching pooled source, a new one of length 254 is added, named "DT" plus
            ' the current count of user data sources, e.g. "DT2" when two exist.
            If Not Value.DataBind.DataBound Then
                Dim Alias1 As String = "DT" & SBOForm.DataSources.UserDataSources.Count.ToString
                SBOForm.DataSources.UserDataSources.Add(Alias1, DBType, 254)
                UsedDataSource.Add(Alias1, DBType)
                Value.DataBind.SetBound(True, "", Alias1)
            End If
            ' The text is cleared because the old value may not fit the new type.
            Value.String = ""
        Else
            ' An emptied combo releases its source to the pool and clears the value, so Loadselect
            ' ignores that filter.
            If (Value.DataBind.DataBound) Then
                UsedDataSource.Remove(Value.DataBind.Alias)
                AvailableDataSource.Add(Value.DataBind.Alias, SBOForm.DataSources.UserDataSources.Item(Value.DataBind.Alias).DataType)
                Value.DataBind.UnBind()
                Value.String = ""
            End If
        End If
    End Sub
End Class
