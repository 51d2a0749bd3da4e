' Intercepts SAP Business One item events on the purchase assistant form before their default
' handling, and cancels them by setting pBubbleEvent to False. Closing is refused while the
' TrdUpdate background thread is still alive. Clicks keep selections in step across the sales
' grid, the purchases grid and the purchase-details grid. Choose From List events get conditions
' that limit open documents by supplier, validity date and ship-to, and limit units of measure to
' the item's purchase units. Any exception is reported on the status bar and is not rethrown.
Imports System.Timers
Imports System.Threading

Imports SAPbobsCOM
Imports SAPbouiCOM

Imports MG2S_SBOClass
Imports MG2S_ClassLib
Imports IXVINOR_Waiter
Imports B1_SolriTix_BaseReflib

Partial Public Class ModuleAchat_frmAssistantAchat
    Inherits B1_SolriTix_Achat_Tools.clsSBOForms

    ''' <summary>
    ''' Every branch leaves pBubbleEvent untouched unless it must stop SAP's default processing;
    ''' setting it to False cancels the event for this click, close or choose-from-list.
    ''' </summary>
    Public Overrides Sub Form_BeforeItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' TrdUpdate is Nothing until a creation run has started, so it is tested
                    ' before IsAlive; once that thread ends, closing is allowed again.
                    If (Not (TrdUpdate Is Nothing)) Then
                        If (TrdUpdate.IsAlive) Then
                            sboTools.SetStatusBarMessage("La création des achats est toujours en cours, fermeture de l'assistant impossible.", 20, True)
                            pBubbleEvent = False
                            Exit Sub
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Sales grid clicks run inside Freeze(True)/Freeze(False) so the grid is
                    ' redrawn once, after the selection and check boxes have changed.
                    If pEvent.ItemUID = "ZeLinesVte" Then
                        SBOForm.Freeze(True)

                        ' Called before the selection is changed, and paired with LoadSelectedRows
                        ' after UpdateAvailableFunction below.
                        SaveSelectedRows()


                        ' A negative row is a header click: it is cancelled and the whole
                        ' selection is cleared.
                        If (pEvent.Row < 0) Then
                            pBubbleEvent = False
                            ZeGridVtes.Rows.SelectedRows.Clear()

                        Else

                            sboTools.SelectGridRow(ZeGridVtes, pEvent)

                            ' The clicked row's new selected state is passed down so that its
                            ' child rows follow a group row.
                            sboTools.SelectGridRow_Recurs(ZeGridVtes, pEvent.Row, ZeGridVtes.Rows.IsSelected(pEvent.Row))

                            ' Clicking "Créer" on a group row toggles the check box of that
                            ' group's direct children, using GetParent, not just the group row.
                            If pEvent.ColUID = "Créer" Then
                                If Not ZeGridVtes.Rows.IsLeaf(pEvent.Row) Then
                                    Dim cbox As String = ""
                                    For i As Integer = 0 To ZeGridVtes.Rows.Count - 1
                                        If ZeGridVtes.Rows.GetParent(i) = pEvent.Row Then
                                            ' Grid rows include group rows, so the grid index is
                                            ' turned into a DataTable index before reading or
                                            ' writing values.
                                            Dim upRow As Integer = ZeGridVtes.GetDataTableRowIndex(i)
                                            If cbox = "" Then
                                                ' The new value comes from the first child only, and
                                                ' all children get it. For example, children Y, N, Y
                                                ' give cbox = "N", so all three become N.
                                                cbox = IIf(ZeGridVtes.DataTable.GetValue("Créer", upRow) = "Y", "N", "Y")
                                            End If
                                            ZeGridVtes.DataTable.SetValue("Créer", upRow, cbox)
                                        End If
                                    Next
                                End If
                            End If
                        End If

                        UpdateAvailableFunction()
                        LoadSelectedRows()

                        SBOForm.Freeze(False)
                        ' A rows-header click is cancelled only after the code above has run, so
                        ' SAP's own row-header selection does not override the selection just set.
                        If (pEvent.ColUID = "RowsHeader") Then
                            pBubbleEvent = False
                        End If
                    End If
                    If pEvent.ItemUID = "ZeGridAch" Then
                        ' A data-row click on the purchases grid forces single selection of that
                        ' row before loadselect(False) refreshes.
                        If pEvent.Row >= 0 Then
                            SBOForm.Freeze(True)
                            ZeGridAchats.Rows.SelectedRows.Clear()
                            ZeGridAchats.Rows.SelectedRows.Add(pEvent.Row)
                            loadselect(False)
                            SBOForm.Freeze(False)
                        Else
                            ' A column-header click on pane 3 loads the article named by that
                            ' column. Header clicks are always cancelled, whether or not an
                            ' article is loaded.
                            If pEvent.ColUID <> "RowsHeader" And SBOForm.PaneLevel = 3 Then
                                SBOForm.Freeze(True)
                                LoadArticle(pEvent.ColUID)
                                SBOForm.Freeze(False)
                            End If
                            pBubbleEvent = False
                        End If
                    End If
                    If pEvent.ItemUID = "ZeGridAchD" Then
                        ' The details grid is kept to one selected row; header clicks are
                        ' cancelled.
                        If pEvent.Row >= 0 Then
                            ZeGridDetailsAchats.Rows.SelectedRows.Clear()
                            ZeGridDetailsAchats.Rows.SelectedRows.Add(pEvent.Row)
                        Else
                            pBubbleEvent = False
                        End If

                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' Any "bAddTo..." button builds one condition set and gives it to the
                    ' quotation and order lists at the end.
                    If pEvent.ItemUID.StartsWith("bAddTo") Then

                        Dim k As Integer

                        Dim Conds As SAPbouiCOM.Conditions
                        Dim Cond As SAPbouiCOM.Condition

                        Conds = sboapp.CreateObject(BoCreatableObjectType.cot_Conditions)
                        Cond = Conds.Add()

                        Cond.Alias = "DocStatus"
                        Cond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                        Cond.CondVal = "O"
                        ' CFL_PQTG receives the set while it holds only the open-status condition.
                        SBOForm.ChooseFromLists.Item("CFL_PQTG").SetConditions(Conds)
                        ' A condition's Relationship joins it to the condition added next, so it
                        ' is set just before each Conds.Add.
                        Cond.Relationship = BoConditionRelationship.cr_AND

                        Cond = Conds.Add()
                        Cond.Operation = BoConditionOperation.co_EQUAL
                        Cond.Alias = "CardCode"


                        ' The supplier comes from the first selected leaf row in row order. Group
                        ' rows are skipped. If no leaf is selected, the CardCode condition gets no
                        ' value here.
                        For k = 0 To ZeGridVtes.Rows.SelectedRows.Count - 1
                            If ZeGridVtes.Rows.IsLeaf(ZeGridVtes.Rows.SelectedRows.Item(k, BoOrderType.ot_RowOrder)) Then
                                Dim x As Integer = ZeGridVtes.GetDataTableRowIndex(ZeGridVtes.Rows.SelectedRows.Item(k, BoOrderType.ot_RowOrder))
                                Cond.CondVal = CStr(ZeGridVtes.DataTable.GetValue("Fournisseur", x))
                                Exit For
                            End If
                        Next

                        Cond.Relationship = BoConditionRelationship.cr_AND

                        Cond = Conds.Add()
                        Cond.Operation = BoConditionOperation.co_GRATER_EQUAL
                        Cond.Alias = "U_IXVINOR_ValDate"
                        ' Only documents whose validity date is today or later are offered.
                        Cond.CondVal = Date2SQL(Now, False, False)

                        ' For a specific ship-to, both the card and the code must match exactly.
                        ' For "Standard", the else branch brackets (card = '' OR card IS NULL) AND
                        ' (code = '' OR code IS NULL).
                        If SBOForm.DataSources.UserDataSources.Item("ShipToCode").ValueEx <> "Standard" Then
                            Cond.Relationship = BoConditionRelationship.cr_AND
                            Cond = Conds.Add()
                            Cond.Operation = BoConditionOperation.co_EQUAL
                            Cond.Alias = "U_IXVINOR_ShipToCard"
                            Cond.CondVal = SBOForm.DataSources.UserDataSources.Item("ShipToCard").ValueEx
                            Cond.Relationship = BoConditionRelationship.cr_AND
                            Cond = Conds.Add()
                            Cond.Operation = BoConditionOperation.co_EQUAL
                            Cond.Alias = "U_IXVINOR_ShipToCode"
                            Cond.CondVal = SBOForm.DataSources.UserDataSources.Item("ShipToCode").ValueEx


                        Else
                            Cond.Relationship = BoConditionRelationship.cr_AND
                            Cond = Conds.Add()
                            Cond.BracketOpenNum = 1
                            Cond.Operation = BoConditionOperation.co_EQUAL
                            Cond.Alias = "U_IXVINOR_ShipToCard"
                            Cond.CondVal = ""
                            Cond.Relationship = BoConditionRelationship.cr_OR
                            Cond = Conds.Add()
                            Cond.Operation = BoConditionOperation.co_IS_NULL
                            Cond.Alias = "U_IXVINOR_ShipToCard"
                            Cond.BracketCloseNum = 1
                            Cond.Relationship = BoConditionRelationship.cr_AND
                            Cond = Conds.Add()
                            Cond.BracketOpenNum = 1
                            Cond.Operation = BoConditionOperation.co_EQUAL
                            Cond.Alias = "U_IXVINOR_ShipToCode"
                            Cond.CondVal = ""
                            Cond.Relationship = BoConditionRelationship.cr_OR
                            Cond = Conds.Add()
                            Cond.Operation = BoConditionOperation.co_IS_NULL
                            Cond.Alias = "U_IXVINOR_ShipToCode"
                            Cond.BracketCloseNum = 1
                        End If

                        ' Both lists get the same conditions. Exit Sub keeps the later ItemUID
                        ' tests from running.
                        SBOForm.ChooseFromLists.Item("CFL_OPQT1").SetConditions(Conds)
                        SBOForm.ChooseFromLists.Item("CFL_OPOR1").SetConditions(Conds)
                        Exit Sub
                    End If
                    ' The group field offers only open documents in CFL_PQTG.
                    If pEvent.ItemUID = "tGroupe" Then
                        Dim Conds As SAPbouiCOM.Conditions
                        Dim Cond As SAPbouiCOM.Condition

                        Conds = sboapp.CreateObject(BoCreatableObjectType.cot_Conditions)
                        Cond = Conds.Add()

                        Cond.Alias = "DocStatus"
                        Cond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                        Cond.CondVal = "O"
                        SBOForm.ChooseFromLists.Item("CFL_PQTG").SetConditions(Conds)
                        Exit Sub
                    End If
                    ' The unit-of-measure list for a sales line is limited to the units the line's
                    ' item allows for purchasing.
                    If pEvent.ItemUID = "ZeLinesVte" And pEvent.ColUID = "Code UM" Then
                        Dim Art As String
                        Dim i As Integer


                        i = ZeGridVtes.GetDataTableRowIndex(pEvent.Row)
                        ' A negative index means there is no DataTable row behind the clicked grid
                        ' row, so the list is left as it is.
                        If i < 0 Then
                            Exit Sub
                        End If
                        Art = CStr(ZeGridVtes.DataTable.GetValue("Article", i))


                        Dim conlis As SAPbouiCOM.Conditions
                        Dim conli As SAPbouiCOM.Condition

                        Dim Rset As SAPbobsCOM.Recordset
                        Rset = sbocomp.GetBusinessObject(BoObjectTypes.BoRecordset)

                        conlis = sboapp.CreateObject(BoCreatableObjectType.cot_Conditions)

                        ' The item code is passed through StrClean before it is joined into the
                        ' SQL text. UomType 'P' keeps only purchasing units from ITM12.
                        Rset.DoQuery("Select ""UomEntry"" from ITM12 where ""ItemCode""='" & StrClean(Art, False) & "' and ""UomType"" = 'P'")
                        ' Each returned UomEntry adds one equality condition. OR is set only when
                        ' another row follows, so the last condition has no trailing relationship.
                        ' For example, entries 1 and 3 give UomEntry=1 OR UomEntry=3.
                        While Not Rset.EoF
                            conli = conlis.Add
                            conli.Alias = "UomEntry"
                            conli.Operation = BoConditionOperation.co_EQUAL
                            conli.CondVal = Rset.Fields.Item(0).Value.ToString
                            Rset.MoveNext
                            If Not Rset.EoF Then conli.Relationship = BoConditionRelationship.cr_OR
                        End While

                        ' The recordset is a COM object and is released explicitly once its rows
                        ' have been read.
                        If System.Runtime.InteropServices.Marshal.IsComObject(Rset) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Rset)
                        SBOForm.ChooseFromLists.Item("CFL_UOM").SetConditions(conlis)
                    End If

                ' Before SAP follows a link arrow, the column's LinkedObjectType is set from the
                ' row's Type, so the link opens the right document kind for that row.
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    If pEvent.ItemUID = "ZeGridAchD" Then
                        If pEvent.ColUID = ">" Then
                            If pEvent.Row >= 0 Then
                                ' Only leaf rows get the link type set; group rows are left
                                ' unchanged.
                                If ZeGridDetailsAchats.Rows.IsLeaf(pEvent.Row) Then
                                    CType(ZeGridDetailsAchats.Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = CType(ZeGridDetailsAchats.Columns.Item("Type"), SAPbouiCOM.ComboBoxColumn).GetSelectedValue(pEvent.Row).Value.Trim
                                End If
                            End If
                        End If
                    End If
                    If pEvent.ItemUID = "ZeGridAch" Then
                        If pEvent.ColUID = "Doc Achat" Then
                            If pEvent.Row >= 0 Then
                                ' In the purchases grid, Type is an edit column, so its text is
                                ' used where the details grid reads a combo box value.
                                CType(ZeGridAchats.Columns.Item("Doc Achat"), SAPbouiCOM.EditTextColumn).LinkedObjectType = CType(ZeGridAchats.Columns.Item("Type"), SAPbouiCOM.EditTextColumn).GetText(pEvent.Row)
                            End If
                        End If
                    End If

            End Select
        Catch ex As Exception
            sboTools.SetStatusBarMessage("Assistant d'achat : BeforeItemEvent : " & ex.Message, 5, True)
        End Try
    End Sub

End Class
