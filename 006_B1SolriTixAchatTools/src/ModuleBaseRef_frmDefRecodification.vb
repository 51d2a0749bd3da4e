' Edits one named recodification in SAP Business One: a table that maps file source values,
' matched strictly or by pattern, to imported target values, plus one default target. Everything
' is stored as rows of the user table @MG2S_DVT_RECOD_REF. Form_Load builds the form from an .srf
' XML definition, then LoadSelect fills the name combo, the "Values" grid and the default value
' for the current name. Item events select, add and delete grid rows and switch between search and
' new-name modes. They also merge keys from FileSourceValue into the grid and run SaveRecod, which
' validates the rows and then replaces all stored rows for the name. When parentform is set,
' saving passes the name back to that form and closes this one.
Imports System.Xml
Imports MG2S_SBOClass
Imports MG2S_SBOClass.SBOTools
Imports MG2S_ClassLib

Public Class ModuleBaseRef_frmDefRecodification
    Inherits clsSBOForms

    Public Enum enMode
        Concatenation = 0
        Recodification = 1
    End Enum

    Private Shared TypeCount As Integer = 0
    Public RecodName As String
    ''' <summary>
    ''' Only the keys are read, by LoadFileValues. When this is Nothing, Form_Load hides the
    ''' bFromFile button.
    ''' </summary>
    Public FileSourceValue As SortedDictionary(Of String, String)
    Public Mode As enMode
    ''' <summary>
    ''' When set, the name cannot be changed or searched, and SaveRecod reports back to this form
    ''' instead of reloading.
    ''' </summary>
    Public parentform As ModuleBaseRef_frmGenConcatenation = Nothing

    Public Overrides Sub Form_Load(Optional ByVal pformUid As String = "")
        Try
            Dim oXmlDoc As New XmlDocument
            ' The shared counter gives each open instance a distinct form UID, e.g. SYMETIX_DVRecod0,
            ' then SYMETIX_DVRecod1. It is never reset.
            FormUID = "SYMETIX_DVRecod" & TypeCount.ToString
            TypeCount += 1
            oXmlDoc.Load(MG2S_ClassLib.Objets.AppPath(True) & "ModuleBaseRef_frmDefRecod.srf")
            ' The UID in the XML is overwritten before loading, so each instance opens under its
            ' own counter-based UID.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID
            SBOForm = LoadFormWithSettings(clsModules.AppName, oXmlDoc, "")
            SBOForm.SupportedModes = 1
            If FileSourceValue Is Nothing Then
                SBOForm.Items.Item("bFromFile").Visible = False
            End If
            ' Opened from a parent, the recodification name is fixed by the caller, so the name
            ' combo and the search/new button are disabled.
            If Not parentform Is Nothing Then
                SBOForm.Items.Item("cRecodName").Enabled = False
                SBOForm.Items.Item("bFindAdd").Visible = False
            End If
            LoadSelect(RecodName)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("Erreur au chargement de l'assistant d'import : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    Private Sub LoadSelect(ByVal pRecodName As String)
        SBOForm.Freeze(True)
        ' RecodName is replaced by the looked-up value, so the branch below tests what is stored,
        ' not the argument as passed.
        RecodName = SBOTools.GetSelect("Select ""U_Name"" from ""@MG2S_DVT_RECOD_REF"" where ""U_Name""='" & Objets.StrClean(pRecodName, False) & "'")
        Dim oDT As SAPbouiCOM.DataTable = SBOForm.DataSources.DataTables.Item("Values")
        SBOTools.UI.ComboBox.LoadValidValuesByXML(FormUID, "cRecodName", "Select ""U_Name"" from ""@MG2S_DVT_RECOD_REF"" group by ""U_Name""", False)
        SBOForm.ActiveItem = "tDfltValue"
        ' A known name shows the combo and its non-default rows. Otherwise the text box is shown
        ' so a new name can be typed.
        If Not RecodName = "" Then
            SBOForm.DataSources.UserDataSources.Item("RecodName").ValueEx = RecodName

            oDT.ExecuteQuery("Select ""U_UseLike"" as ""Type valeur"", ""U_Source"" as ""Valeur Fichier"",  ""U_Target"" as ""Valeur Importée"" from ""@MG2S_DVT_RECOD_REF"" where ""U_IsDflt""='N' and ""U_Name""='" & Objets.StrClean(RecodName, False) & "'")
            SBOForm.Items.Item("cRecodName").Visible = True
            SBOForm.Items.Item("tRecodName").Visible = False
            SBOForm.Items.Item("bFindAdd").Specific.Caption = "Nouveau"
        Else
            ' The always-false 1=2 condition returns the three columns with no rows, so the grid
            ' keeps its layout while empty.
            oDT.ExecuteQuery("Select ""U_UseLike"" as ""Type valeur"", ""U_Source"" as ""Valeur Fichier"", ""U_Target"" as ""Valeur Importée"" from ""@MG2S_DVT_RECOD_REF"" where 1=2")
            SBOForm.Items.Item("cRecodName").Visible = False
            SBOForm.Items.Item("tRecodName").Visible = True
            SBOForm.Items.Item("bFindAdd").Specific.Caption = "Recherche"
        End If
        ' Type valeur carries U_UseLike. The combo shows N as a strict match and Y as an
        ' approximate pattern such as *ABC.
        CType(SBOForm.Items.Item("ZeValues").Specific, SAPbouiCOM.Grid).Columns.Item("Type valeur").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
        With CType(CType(SBOForm.Items.Item("ZeValues").Specific, SAPbouiCOM.Grid).Columns.Item("Type valeur"), SAPbouiCOM.ComboBoxColumn)
            .DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            .ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
            .ValidValues.Add("N", "Stricte")
            .ValidValues.Add("Y", "Approchante (Ex : *ABC)")
        End With
        ' The default target is stored as its own row flagged U_IsDflt='Y' with no source. It is
        ' kept apart from the grid rows, which the query above restricts to 'N'.
        SBOForm.DataSources.UserDataSources.Item("DfltValue").ValueEx = SBOTools.GetSelect("Select ""U_Target"" from ""@MG2S_DVT_RECOD_REF"" where ""U_IsDflt""='Y' and ""U_Name""='" & Objets.StrClean(RecodName, False) & "'")

        SBOForm.Freeze(False)
    End Sub

    Private Sub SaveRecod()
        RecodName = SBOForm.DataSources.UserDataSources.Item("RecodName").ValueEx
        Dim DfltValue As String = SBOForm.DataSources.UserDataSources.Item("DfltValue").ValueEx
        ' The name must be non-empty and free of braces. Nothing is written when this check fails.
        If RecodName = "" OrElse RecodName.Contains("{") OrElse RecodName.Contains("}") Then
            clsModules.sboapp.MessageBox("Veuillez définir un nom de recodification valide. (Non vide et ne contenant pas les caractères ""{"" et ""}"")")
            Exit Sub
        End If

        ' The duplicate check runs only in new-name mode, where the text box is visible. Saving a
        ' name picked in the combo replaces its existing rows.
        If SBOForm.Items.Item("tRecodName").Visible AndAlso SBOTools.GetSelect("SELECT 1 from ""@MG2S_DVT_RECOD_REF"" where ""U_Name""='" & Objets.StrClean(RecodName, False) & "'") = "1" Then
            clsModules.sboapp.MessageBox("La recodification """ & RecodName & """ existe déja.")
            Exit Sub
        End If

        ' Rows pushed here are only queued. Nothing reaches the table until Flush, after all
        ' validation and the delete.
        Dim oInsert As DI.UserTables.InsertManager =
                    New SBOTools.DI.UserTables.InsertManager("@MG2S_DVT_RECOD_REF", 0)

        If DfltValue.Trim = "" Then
            ' An empty default needs confirmation; answering "Non" (button 2) aborts the save. If
            ' confirmed, no default row is queued.
            If clsModules.sboapp.MessageBox("Attention, vous n'avez pas définis de valeur par défaut. Confirmer?", 1, "Oui", "Non") = 2 Then
                Exit Sub
            End If
        Else
            oInsert.Push("""U_Name"",""U_Target"",""U_IsDflt""", "'" & Objets.StrClean(RecodName, False) & "','" & Objets.StrClean(DfltValue, False) & "','Y'")
        End If

        Dim oDT As SAPbouiCOM.DataTable = SBOForm.DataSources.DataTables.Item("Values")
        Dim SourceValue, ImportValue As String
        Dim isMask As Boolean
        Dim Hash As New Hashtable

        ' Rows with a blank source are skipped. Strict sources must be unique, but pattern rows
        ' may repeat. For example, rows (N,"A"), (Y,"*A"), (N,"A"): the third aborts with a
        ' message, and the table is untouched because the delete comes later.
        For i As Integer = 0 To oDT.Rows.Count - 1
            SourceValue = oDT.GetValue("Valeur Fichier", i).ToString.Trim
            ImportValue = oDT.GetValue("Valeur Importée", i).ToString.Trim
            isMask = oDT.GetValue("Type valeur", i).ToString = "Y"
            If Not SourceValue = "" Then
                If isMask OrElse Not Hash.ContainsKey(SourceValue) Then
                    If Not isMask Then Hash.Add(SourceValue, SourceValue)
                    oInsert.Push("""U_Name"",""U_UseLike"",""U_Source"", ""U_Target""", "'" + Objets.StrClean(RecodName, False) + "','" + IIf(isMask, "Y", "N") + "','" + Objets.StrClean(SourceValue, False) + "','" + Objets.StrClean(ImportValue, False) + "'")
                Else
                    clsModules.sboapp.MessageBox("La valeur du ficher """ & SourceValue & """ ne peut pas être recodifier plusieurs fois.")
                    Exit Sub
                End If
            End If
        Next

        ' The stored rows for the name are removed only once every grid row has passed validation.
        ' The queued inserts then rebuild the full set.
        SQLExec("DELETE FROM ""@MG2S_DVT_RECOD_REF"" where ""U_Name""='" & Objets.StrClean(RecodName, False) & "'")

        oInsert.Flush(Nothing)
        SBOTools.SetStatusBarMessage("Recodification """ & RecodName & """ enregistrée.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
        ' With a parent, the parent reloads its recodification list and selects the saved name
        ' before this form closes. Otherwise the form reloads in combo mode showing what was
        ' saved.
        If Not parentform Is Nothing Then
            parentform.ReloadRecod()
            parentform.RecodName.ValueEx = RecodName
            SBOForm.Close()
        Else
            LoadSelect(RecodName)
        End If
    End Sub

    ''' <summary>
    ''' Appends each FileSourceValue key that is not already a strict source in the grid as a new
    ''' strict row. Pattern rows never suppress a key.
    ''' </summary>
    Private Sub LoadFileValues()
        If Not FileSourceValue Is Nothing Then
            Dim oDT As SAPbouiCOM.DataTable = SBOForm.DataSources.DataTables.Item("Values")
            Dim Hash As New Hashtable
            Dim Value As String
            For i As Integer = 0 To oDT.Rows.Count - 1
                If oDT.GetValue("Type valeur", i) = "N" Then
                    Value = oDT.GetValue("Valeur Fichier", i)
                    If Not Value = "" AndAlso Not Hash.ContainsKey(Value) Then Hash.Add(Value, Value)
                End If
            Next
            Dim key As String
            ' Keys are appended in the SortedDictionary's sorted key order.
            For Each key In FileSourceValue.Keys
                If Not Hash.ContainsKey(key) Then
                    ' A trailing row with an empty source is reused instead of adding another. For
                    ' example, with grid rows "A" and a blank last row and keys A, B, C: B fills
                    ' the blank row and C gets a new row.
                    If oDT.Rows.Count = 0 OrElse oDT.GetValue("Valeur Fichier", oDT.Rows.Count - 1) <> "" Then
                        oDT.Rows.Add()
                    End If
                    oDT.SetValue("Type valeur", oDT.Rows.Count - 1, "N")
                    oDT.SetValue("Valeur Fichier", oDT.Rows.Count - 1, key)
                End If
            Next
            SBOTools.SetStatusBarMessage("Données source du fichier chargées avec succés", SAPbouiCOM.BoMessageTime.bmt_Short, False)
        End If
    End Sub


    Public Overrides Sub Form_BeforeItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            With pEvent
                Select Case .EventType
                    Case SAPbouiCOM.BoEventTypes.et_CLICK
                        ' Clicking the grid keeps at most one selected row, the clicked one, and
                        ' enables bDelLine only while a row is selected.
                        If .ItemUID = "ZeValues" Then
                            With CType(SBOForm.Items.Item("ZeValues").Specific, SAPbouiCOM.Grid)
                                .Rows.SelectedRows.Clear()
                                If Not pEvent.Row < 0 Then
                                    .Rows.SelectedRows.Add(pEvent.Row)
                                End If
                                SBOForm.Items.Item("bDelLine").Enabled = .Rows.SelectedRows.Count > 0
                            End With
                            ' Clicks on the row header column or on a negative row are cancelled,
                            ' so the default grid selection does not override the single-row
                            ' selection made above.
                            If .ColUID = "RowsHeader" OrElse .Row < 0 Then
                                pBubbleEvent = False
                            End If
                        End If
                End Select
            End With
        Catch ex As Exception
            SBOTools.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : Form_BeforeItemEvent :" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    Public Overrides Sub Form_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            With pEvent
                Select Case .EventType
                    Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                        Select Case .ItemUID
                            Case "bDelLine"
                                With CType(SBOForm.Items.Item("ZeValues").Specific, SAPbouiCOM.Grid)
                                    If .Rows.SelectedRows.Count > 0 Then
                                        Dim SelectedLine As Integer = .Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)
                                        ' The grid row index is converted to the data-table index
                                        ' before removing, because the two can differ when the
                                        ' grid displays rows in another order.
                                        SelectedLine = .GetDataTableRowIndex(SelectedLine)
                                        SBOForm.DataSources.DataTables.Item("Values").Rows.Remove(SelectedLine)
                                    End If
                                    SBOForm.Items.Item("bDelLine").Enabled = .Rows.SelectedRows.Count > 0
                                End With
                            Case "bAddLine"
                                With SBOForm.DataSources.DataTables.Item("Values")
                                    .Rows.Add()
                                    ' New lines default to strict matching. Clicking the source
                                    ' cell of the last row puts the user straight into editing it.
                                    .SetValue("Type valeur", .Rows.Count - 1, "N")
                                End With
                                With CType(SBOForm.Items.Item("ZeValues").Specific, SAPbouiCOM.Grid)
                                    .Columns.Item("Valeur Fichier").Click(.Rows.Count - 1)
                                End With
                            Case "bFindAdd"
                                ' In new-name mode the text box is visible. LoadSelect("") clears
                                ' the form and shows the text box again, so the lines below switch
                                ' it back to the combo for searching.
                                If SBOForm.Items.Item("tRecodName").Visible Then
                                    LoadSelect("")
                                    SBOForm.ActiveItem = "tDfltValue"
                                    SBOForm.Items.Item("tRecodName").Visible = False
                                    SBOForm.Items.Item("cRecodName").Visible = True
                                    SBOForm.Items.Item("bFindAdd").Specific.Caption = "Nouveau"
                                    SBOForm.ActiveItem = "cRecodName"
                                Else
                                    ' In search mode, a blank LoadSelect shows the text box with
                                    ' an empty grid for entering a new name.
                                    LoadSelect("")
                                    SBOForm.ActiveItem = "tRecodName"
                                End If
                            Case "bFromFile"
                                ' Freezing around the merge avoids redrawing the grid for each
                                ' appended row.
                                SBOForm.Freeze(True)
                                LoadFileValues()
                                SBOForm.Freeze(False)
                            Case "bSave"
                                SaveRecod()
                        End Select
                    Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                        'LOAD UP
                        If .ItemUID = "cRecodName" Then
                            With CType(SBOForm.Items.Item("cRecodName").Specific, SAPbouiCOM.ComboBox)
                                ' Choosing a name in the combo reloads the grid and default value
                                ' from its stored rows.
                                If Not .Selected Is Nothing Then LoadSelect(CType(.Selected, SAPbouiCOM.ValidValue).Value)
                            End With
                            Exit Sub
                        End If
                End Select
            End With
        Catch ex As Exception
            SBOTools.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : Form_ItemEvent :" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

End Class
