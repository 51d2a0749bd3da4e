' A dialog that builds an expression from file field references and literal text, then writes it
' into one row of the parent import assistant's mapping grid. Each button press appends to the
' expression held in SourceVal, so pieces appear in the order they were added. In Recodification
' mode the result is wrapped with the chosen recodification name. Mode, parentform and parentdtrow
' must be set before OK is pressed, because OK writes to parentform's "ZeMapRules" grid at row
' parentdtrow. The recodification button opens a definition form that points back to this one.
Partial Public Class ModuleBaseRef_frmGenConcatenation : Inherits clsSBOForms
    Public fileVals As SAPbouiCOM.ComboBox
    Public SourceVal As SAPbouiCOM.UserDataSource
    Public RecodName As SAPbouiCOM.UserDataSource
    Public Enum enMode
        Concatenation
        Recodification
    End Enum
    Public Mode As enMode
    Public parentform As ModuleBaseRef_frmAssistantImport
    Public parentdtrow As Integer
    Private Shared TypeCount As Integer = 0
    Public Sub New()
    End Sub
    Public Overrides Sub Form_BeforeItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    Select Case pEvent.ItemUID
                        Case "cRecodName"
                            ' This runs in the before-event, so the combo's values are refreshed
                            ' from the table on each click, before the list is shown.
                            ReloadRecod()
                    End Select
            End Select
        Catch ex As Exception
            MG2S_SBOClass.SBOTools.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : Form_BeforeItemEvent :" & ex.Message, CType(5, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub
    Public Sub ReloadRecod()
        ' Grouping by U_Name lists each recodification name once.
        MG2S_SBOClass.SBOTools.UI.ComboBox.LoadValidValuesByXML(FormUID, "cRecodName", "Select ""U_Name"" from ""@MG2S_DVT_RECOD_REF"" group by ""U_Name""", False)
        ' The "{new}" entry is checked for again when the definition form is opened.
        CType(SBOForm.Items.Item("cRecodName").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("{new}", "Nouveau")
    End Sub
    Public Overrides Sub Form_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "bAddField"
                            If SBOForm.DataSources.UserDataSources.Item("FileValue").ValueEx <> "" Then
                                ' A field is stored as a $[...] reference. For example, field Nom
                                ' followed by the value "-" gives "$[Nom]-". An empty selection
                                ' adds nothing.
                                SourceVal.ValueEx += "$[" + SBOForm.DataSources.UserDataSources.Item("FileValue").ValueEx + "]"
                            End If
                        Case "bAddVal"
                            If SBOForm.DataSources.UserDataSources.Item("UserValue").ValueEx <> "" Then
                                SourceVal.ValueEx += SBOForm.DataSources.UserDataSources.Item("UserValue").ValueEx
                            End If
                        Case "bOK"
                            If Mode = enMode.Concatenation Then
                                CType(parentform.SBOForm.Items.Item("ZeMapRules").Specific, SAPbouiCOM.Grid).DataTable.SetValue("Valeur", parentdtrow, SourceVal.ValueEx)
                            Else
                                ' For example, name PAYS with expression "$[Code]" writes
                                ' "PAYS{$[Code]}" into the Valeur column.
                                CType(parentform.SBOForm.Items.Item("ZeMapRules").Specific, SAPbouiCOM.Grid).DataTable.SetValue("Valeur", parentdtrow, RecodName.ValueEx + "{" + SourceVal.ValueEx + "}")
                            End If
                            SBOForm.Close()
                        Case "bDefRecod"
                            Dim newdef As New ModuleBaseRef_frmDefRecodification
                            Dim FileVal As SortedDictionary(Of String, String) = parentform.Import_Tools.GetFileValues("Concat", SourceVal.ValueEx)
                            ' File values are handed over only when the lookup returns entries;
                            ' otherwise the new form keeps its own default.
                            If FileVal.Count > 0 Then
                                newdef.FileSourceValue = FileVal
                            End If
                            ' Choosing "{new}" leaves RecodName unset on the new form, so no
                            ' existing name is preselected.
                            If RecodName.ValueEx <> "{new}" Then
                                newdef.RecodName = RecodName.ValueEx
                            End If
                            newdef.parentform = Me
                            newdef.Form_Load("")
                            ModuleBaseRef_frmAssistantImport.MyModule.ColSboForms.Add(newdef)
                    End Select
            End Select
        Catch ex As Exception
            ' Any failure in a handler is shown in the status bar instead of being raised to the
            ' caller.
            MG2S_SBOClass.SBOTools.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : Form_ItemEvent :" & ex.Message, CType(5, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub
End Class
