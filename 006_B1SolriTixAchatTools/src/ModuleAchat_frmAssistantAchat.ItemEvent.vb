' Handles the UI events of a multi-pane purchase-assistant form in SAP Business One. Closing the
' form reopens the parent document. Button presses move the wizard between panes 1, 2 and 3 and
' flag purchase lines in ZeGridAchats for generation. Choose-from-list results write a supplier,
' target document, group, delivery partner or unit of measure into the selected leaf rows of
' ZeGridVtes. Most branches end with UpdateAvailableFunction, sometimes on a background thread, so
' the available buttons match the new grid state. Any exception is caught and shown in the status
' bar.
Imports MG2S_SBOClass
Imports MG2S_ClassLib

Partial Public Class ModuleAchat_frmAssistantAchat
    Inherits clsSBOForms


    ''' <summary>
    ''' Dispatches on the event type, then on the item UID. pBubbleEvent is never assigned, so every
    ''' event keeps the bubbling value it arrived with.
    ''' </summary>
    Public Overrides Sub Form_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        ' i and j index the loops. i is also the For Each variable over Collections of data-table
        ' row indexes, so each stored item is converted back to Integer.
        Dim i As Integer
        Dim j As Integer
        Dim vSelect As SAPbobsCOM.Recordset
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE

                    ' Reopens the document the assistant was launched from, using ParentDocType
                    ' and ParentDocEntry, before the form settings are saved.
                    sboapp.OpenForm(CType(ParentDocType, SAPbouiCOM.BoFormObjectEnum), Nothing, ParentDocEntry)
                    SBOTools.FormSaveSettings(AppName, FormUID, True, False, "")

                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE

                    formResize()

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED

                    Select Case pEvent.ItemUID
                        Case "bUpdateS"
                            Dim oBP As String = ""
                            ' Walks the selection in selection order and skips group header rows,
                            ' which are not leaves. Only the first selected leaf row's delivery
                            ' partner is used.
                            For j = 0 To ZeGridVtes.Rows.SelectedRows.Count - 1
                                If ZeGridVtes.Rows.IsLeaf(ZeGridVtes.Rows.SelectedRows.Item(j, SAPbouiCOM.BoOrderType.ot_SelectionOrder)) Then
                                    oBP = ZeGridVtes.DataTable.GetValue("Partenaire Livraison", ZeGridVtes.GetDataTableRowIndex(ZeGridVtes.Rows.SelectedRows.Item(j, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                                    Exit For
                                End If
                            Next
                            ' With no leaf row selected, or an empty partner on that row, the
                            ' handler returns before any address selector is built.
                            If oBP = "" Then Exit Sub

                            ' Prepares a selection list of the partner's ship-to addresses
                            ' (AdresType 'S') with country names from OCRY. The partner code
                            ' passes through StrClean before it goes into the SQL, and the
                            ' "Adresse" column is the key.
                            frmSel = New MG2S_SBOClass.frmSelect(pFormUID, False, "")
                            frmSel.SQL_Select(False, Nothing) = _
                              "SElect ""Address"" ""Adresse"" , ""Street"" ""Rue"", ""Block"" ""Batiment"", ""ZipCode"" ""Code Postal"", ""City"" ""Ville"", T1.""Name"" ""Pays"" from CRD1 T0 INNER JOIN OCRY T1 on T0.""Country""= T1.""Code"" Where T0.""AdresType""= 'S' and T0.""CardCode"" = '" & Objets.StrClean(oBP, False) & "'"
                            frmSel.title = "Sélectionner adresse de livraison"
                            frmSel.KeyColumn = "Adresse"


                        Case "chLinkGrp"
                            ' The group field is editable only while the "link group" checkbox is
                            ' ticked.
                            Me.SBOForm.Items.Item("tGroupe").Enabled = Me.SBOForm.Items.Item("chLinkGrp").Specific.checked

                        Case "bSelAll"
                            ' Selects every row from index 0, including group rows. The other
                            ' handlers filter those out again with IsLeaf.
                            ZeGridVtes.Rows.SelectedRows.AddRange(0, ZeGridVtes.Rows.Count)
                            UpdateAvailableFunction()

                        Case "bSuivant"
                            If Me.SBOForm.PaneLevel = 1 Then
                                ' Moves focus off the current field with a TAB keystroke before
                                ' the selected rows are saved.
                                sboapp.SendKeys("{TAB}")
                                SBOForm.Freeze(True)
                                SaveSelectedRows()

                                ' The wizard advances only when LoadDocuments returns True;
                                ' otherwise the form stays on pane 1. The PaneLevel field is set
                                ' to 2 before UpdateAvailableFunction runs, and the form's own
                                ' pane is changed after it.
                                If LoadDocuments() Then
                                    PaneLevel = 2
                                    UpdateAvailableFunction()
                                    Me.SBOForm.PaneLevel = 2
                                    loadselect(False)
                                    Me.SBOForm.Items.Item("bSuivant").Specific.Caption = "Terminer"
                                    ' Form settings are disabled while pane 2 is shown, and the
                                    ' caption "Terminer" marks the next press as the validation
                                    ' step.
                                    Me.SBOForm.Settings.Enabled = False
                                End If
                                SBOForm.Freeze(False)
                            ElseIf Me.SBOForm.PaneLevel = 2 Then

                                ' On pane 2, DoValidation runs on a new thread kept in TrdUpdate,
                                ' so the event returns at once. On pane 3 this button does
                                ' nothing.
                                TrdUpdate = New System.Threading.Thread(AddressOf DoValidation)
                                TrdUpdate.Start()

                            End If

                        Case "bGenereSel"
                            ' vAll skips the "already covered" question for later rows. vCancel
                            ' becomes True once the user answers "Ignorer" (button 2) to a
                            ' closed-line warning, and later closed lines then lose their flag
                            ' without a message.
                            Dim vAll As Boolean = False
                            Dim vCancel As Boolean = False
                            Dim iLine As Integer = 0
                            For i = 0 To ZeGridAchats.DataTable.Rows.Count - 1
                                ' Only rows the user has already flagged "Y" are considered here.
                                If ZeGridAchats.DataTable.GetValue("Créer Achat", i) = "Y" Then
                                    ' A closed line ("C") is always unflagged, whichever button is
                                    ' pressed, and is never counted in iLine.
                                    If ZeGridAchats.DataTable.GetValue("Statut ligne", i) = "C" Then
                                        If vCancel = False Then vCancel = sboapp.MessageBox("Attention. La ligne pour l'article '" & ZeGridAchats.DataTable.GetValue("Article", i) & "' est cloturé. Les achats ne seront pas générés?", 1, "Ok", "Ignorer", "") = 2
                                        ZeGridAchats.DataTable.SetValue("Créer Achat", i, "N")
                                    Else
                                        iLine += 1
                                        ' Asks only when open purchases already cover the sale
                                        ' quantity. For example, a sale of 10 with 10 on purchase
                                        ' triggers the question, while a sale of 12 with 10 on
                                        ' purchase is counted silently.
                                        If ZeGridAchats.DataTable.GetValue("Qte en vente (U. stock)", i) <= ZeGridAchats.DataTable.GetValue("Qte en achat (U. stock)", i) AndAlso vAll = False Then
                                            ' Button 1 "Non" unflags the row and takes back its
                                            ' count. Button 3 "Oui pour tout" keeps this row
                                            ' flagged and counted and skips this question for
                                            ' later rows.
                                            Select Case sboapp.MessageBox("Attention. La quantité des achats en cours couvre déja la quantité de la vente pour l'article '" & ZeGridAchats.DataTable.GetValue("Article", i) & "'. Confirmez-vous la génération de cet achat?", 1, "Non", "Oui", "Oui pour tout")
                                                Case 1
                                                    ZeGridAchats.DataTable.SetValue("Créer Achat", i, "N")
                                                    iLine -= 1
                                                Case 3
                                                    vAll = True
                                            End Select
                                        End If
                                    End If
                                End If
                            Next
                            ' When no row survives the checks, a message is shown and the pane
                            ' does not change.
                            If iLine = 0 Then
                                sboapp.MessageBox("Aucune ligne à générer")
                            Else
                                SBOForm.Freeze(True)
                                ' Returns to pane 1 and reloads the selection with
                                ' loadselect(True). If that returns False, the form jumps to pane
                                ' 3 and reports that no further purchases can be generated.
                                SBOForm.PaneLevel = 1
                                If Not loadselect(True) Then
                                    SBOForm.PaneLevel = 3
                                    sboapp.MessageBox("Impossible de générer des achats supplémentaires")
                                End If
                                UpdateAvailableFunction()
                                Me.SBOForm.Items.Item("bSuivant").Specific.Caption = "Suivant"
                                SBOForm.Freeze(False)
                            End If

                        ' Unlike bGenereSel, this ignores the current flags. It sets "Créer Achat"
                        ' itself on every line that is not closed and asks only where purchases
                        ' already cover the sale.
                        Case "bGenereAll"
                            Dim vAll As Boolean = False
                            Dim vCancel As Boolean = False
                            Dim iLine As Integer = 0
                            ' The form is frozen before the loop here, so the confirmation
                            ' messages appear while the form is frozen.
                            SBOForm.Freeze(True)
                            For i = 0 To ZeGridAchats.DataTable.Rows.Count - 1
                                If ZeGridAchats.DataTable.GetValue("Statut ligne", i) = "C" Then
                                    If vCancel = False Then vCancel = sboapp.MessageBox("Attention. La ligne pour l'article '" & ZeGridAchats.DataTable.GetValue("Article", i) & "' est cloturé. Les achats ne seront pas générés?", 1, "Ok", "Ignorer", "") = 2
                                    ZeGridAchats.DataTable.SetValue("Créer Achat", i, "N")
                                Else
                                    If ZeGridAchats.DataTable.GetValue("Qte en vente (U. stock)", i) <= ZeGridAchats.DataTable.GetValue("Qte en achat (U. stock)", i) AndAlso vAll = False Then
                                        Select Case sboapp.MessageBox("Attention. La quantité des achats en cours couvre déja la quantité de la vente pour l'article '" & ZeGridAchats.DataTable.GetValue("Article", i) & "'. Confirmez-vous la génération de cet achat?", 1, "Non", "Oui", "Oui pour tout")
                                            Case 1
                                                ZeGridAchats.DataTable.SetValue("Créer Achat", i, "N")
                                            ' "Oui" flags and counts only this row. "Oui pour
                                            ' tout" (button 3) also stops the question for the
                                            ' remaining rows. Any other return value leaves the
                                            ' row unchanged and uncounted.
                                            Case 2
                                                ZeGridAchats.DataTable.SetValue("Créer Achat", i, "Y")
                                                iLine += 1
                                            Case 3
                                                ZeGridAchats.DataTable.SetValue("Créer Achat", i, "Y")
                                                vAll = True
                                                iLine += 1
                                        End Select
                                    Else
                                        ZeGridAchats.DataTable.SetValue("Créer Achat", i, "Y")
                                        iLine += 1
                                    End If
                                End If
                            Next
                            If iLine = 0 Then
                                ' The freeze is released before the message so the form is usable
                                ' again. On the other path it is released after loadselect.
                                SBOForm.Freeze(False)
                                sboapp.MessageBox("Aucune ligne à générer")
                            Else
                                SBOForm.PaneLevel = 1
                                If Not loadselect(True) Then
                                    SBOForm.PaneLevel = 3
                                    sboapp.MessageBox("Impossible de générer des achats supplémentaires")
                                End If
                                UpdateAvailableFunction()
                                Me.SBOForm.Items.Item("bSuivant").Specific.Caption = "Suivant"
                                SBOForm.Freeze(False)
                            End If

                        Case "bPrecedent"
                            ' From pane 2 or 3 this returns to pane 1. From pane 1 it reloads the
                            ' articles with no argument and shows pane 3.
                            If Me.SBOForm.PaneLevel <> 1 Then
                                Me.SBOForm.PaneLevel = 1
                                Me.SBOForm.Items.Item("bSuivant").Specific.Caption = "Suivant"
                                UpdateAvailableFunction()

                            Else
                                SBOForm.Freeze(True)
                                LoadArticle(Nothing)
                                Me.SBOForm.PaneLevel = 3
                                loadselect(False)
                                SBOForm.Freeze(False)
                            End If

                    End Select

                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Select Case pEvent.ItemUID
                        ' Changing the purchase document type reloads the selection and the
                        ' enabled functions under one freeze.
                        Case "cAchDocTyp"

                            SBOForm.Freeze(True)
                            loadselect(False)
                            UpdateAvailableFunction()
                            SBOForm.Freeze(False)
                    End Select


                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST

                    Select Case pEvent.ItemUID
                        ' Supplier chosen from a choose-from-list. Only a single selected supplier
                        ' is applied.
                        Case "bUpdateF"
                            Dim oCFLEvento As SAPbouiCOM.ChooseFromListEvent
                            oCFLEvento = pEvent
                            Dim orec As SAPbobsCOM.Recordset

                            SBOForm.Freeze(True)

                            If Not oCFLEvento.SelectedObjects Is Nothing Then
                                If oCFLEvento.SelectedObjects.Rows.Count = 1 Then
                                    orec = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                    ' Looks for the chosen supplier in OCRD with frozenFor = 'Y'.
                                    ' An empty result means the supplier is active.
                                    orec.DoQuery("Select 1 from OCRD where ""CardCode""='" & Objets.StrClean(oCFLEvento.SelectedObjects.GetValue(0, 0), False) & "' and ""frozenFor""='Y'")
                                    ' The rows are updated when the supplier is not frozen, or
                                    ' when the user answers "Oui". "Non" returns 2 and leaves the
                                    ' grid untouched.
                                    If orec.EoF OrElse sboapp.MessageBox("Le fournisseur '" & oCFLEvento.SelectedObjects.GetValue(0, 0) & "' est inactif. Continuer?", 2, "Oui", "Non", "") <> 2 Then


                                        ' Collects the data-table indexes of the selected leaf
                                        ' rows before writing. GetDataTableRowIndex maps each grid
                                        ' row to its data-table row, which can differ once the
                                        ' grid is grouped or sorted.
                                        Dim oCol As New Collection
                                        For j = 0 To ZeGridVtes.Rows.SelectedRows.Count - 1
                                            If ZeGridVtes.Rows.IsLeaf(ZeGridVtes.Rows.SelectedRows.Item(j, SAPbouiCOM.BoOrderType.ot_SelectionOrder)) Then
                                                oCol.Add(ZeGridVtes.GetDataTableRowIndex(ZeGridVtes.Rows.SelectedRows.Item(j, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                                            End If
                                        Next
                                        For Each i In oCol

                                            ' Selection column 0 is the supplier code and column 1
                                            ' its name. "Ajouter à" is reset to "0" so the row no
                                            ' longer points at an existing document.
                                            ZeGridVtes.DataTable.SetValue("Fournisseur", i, oCFLEvento.SelectedObjects.GetValue(0, 0))
                                            ZeGridVtes.DataTable.SetValue("Nom", i, oCFLEvento.SelectedObjects.GetValue(1, 0))
                                            ZeGridVtes.DataTable.SetValue("Ajouter à", i, "0")
                                            ' For the document type held as "540000006" in
                                            ' AchDocTyp, the group is also cleared.
                                            If Me.SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx = "540000006" Then ZeGridVtes.DataTable.SetValue("Groupe", i, "")
                                        Next
                                    End If
                                End If
                            End If

                            ' This runs even when nothing was selected. UpdateAvailableFunction
                            ' runs on its own thread while RefreshGridVtes redraws the grid on the
                            ' event thread.
                            Dim oUp As New System.Threading.Thread(AddressOf UpdateAvailableFunction)
                            oUp.Start()
                            RefreshGridVtes()
                            SBOForm.Freeze(False)

                        ' Attaches the selected leaf rows to an existing document chosen in the
                        ' list by writing its DocNum into "Ajouter à".
                        Case "bAddToApp", "bAddToCde"
                            Dim oCFLEvento As SAPbouiCOM.ChooseFromListEvent
                            oCFLEvento = pEvent
                            If Not oCFLEvento.SelectedObjects Is Nothing AndAlso oCFLEvento.SelectedObjects.Rows.Count = 1 Then
                                Dim oCol As New Collection
                                For i = 0 To ZeGridVtes.Rows.SelectedRows.Count - 1
                                    If ZeGridVtes.Rows.IsLeaf(ZeGridVtes.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)) Then
                                        oCol.Add(ZeGridVtes.GetDataTableRowIndex(ZeGridVtes.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                                    End If
                                Next

                                ' LinkGrp stays 0 for bAddToCde, or when OPQT has no row with that
                                ' DocNum.
                                Dim LinkGrp As Integer = 0
                                If pEvent.ItemUID = "bAddToApp" Then


                                    vSelect = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                    vSelect.DoQuery("Select ""PQTGrpNum"" from OPQT where ""DocNum""='" & Objets.StrClean(oCFLEvento.SelectedObjects.GetValue("DocNum", 0).ToString, False) & "'")
                                    If Not vSelect.EoF Then
                                        ' The group number is read as text and converted
                                        ' implicitly into the Integer LinkGrp.
                                        LinkGrp = vSelect.Fields.Item(0).Value.ToString
                                    End If
                                End If

                                For Each i In oCol

                                    ' Columns are found by name. The group column is written only
                                    ' for bAddToApp.
                                    For Each iCol As SAPbouiCOM.DataColumn In ZeGridVtes.DataTable.Columns
                                        If iCol.Name = "Ajouter à" Then
                                            iCol.Cells(i).Value = oCFLEvento.SelectedObjects.GetValue("DocNum", 0)
                                        End If
                                        If pEvent.ItemUID = "bAddToApp" AndAlso iCol.Name = "Groupe" Then
                                            iCol.Cells(i).Value = LinkGrp
                                        End If

                                    Next
                                Next

                                ' The link-group checkbox is ticked and tGroupe shows LinkGrp for
                                ' both buttons, so bAddToCde writes 0 there.
                                Me.SBOForm.DataSources.UserDataSources.Item("LinkGrp").ValueEx = "Y"
                                Me.SBOForm.Items.Item("tGroupe").Specific.String = LinkGrp
                                SBOForm.Update()
                                Dim oUp As New System.Threading.Thread(AddressOf UpdateAvailableFunction)
                                oUp.Start()

                            End If
                        Case "tGroupe"
                            Dim oCFLEvento As SAPbouiCOM.ChooseFromListEvent
                            oCFLEvento = pEvent
                            If Not oCFLEvento.SelectedObjects Is Nothing AndAlso oCFLEvento.SelectedObjects.Rows.Count = 1 Then
                                ' Stores the chosen group number in the "Groupe" data source
                                ' behind tGroupe.
                                Me.SBOForm.DataSources.UserDataSources.Item("Groupe").ValueEx = oCFLEvento.SelectedObjects.GetValue("PQTGrpNum", 0).ToString
                            End If

                        ' Sets the delivery partner on each selected leaf row, together with that
                        ' partner's default ship-to address.
                        Case "bUpdateL"
                            Dim oCFLEvento As SAPbouiCOM.ChooseFromListEvent
                            oCFLEvento = pEvent
                            If Not oCFLEvento.SelectedObjects Is Nothing AndAlso oCFLEvento.SelectedObjects.Rows.Count = 1 Then
                                Dim oCol As New Collection
                                For i = 0 To ZeGridVtes.Rows.SelectedRows.Count - 1
                                    If ZeGridVtes.Rows.IsLeaf(ZeGridVtes.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)) Then
                                        oCol.Add(ZeGridVtes.GetDataTableRowIndex(ZeGridVtes.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                                    End If
                                Next
                                Dim vBP As String = oCFLEvento.SelectedObjects.GetValue("CardCode", 0).ToString
                                ' ShipToDef is read from OCRD for the chosen partner, and the same
                                ' address goes to every selected row.
                                Dim vBPA As String = SBOTools.GetSelect("SELECT ""ShipToDef"" from OCRD where ""CardCode"" = '" & Objets.StrClean(vBP, False) & "'")
                                For Each i In oCol
                                    ZeGridVtes.DataTable.SetValue("Partenaire Livraison", i, vBP)
                                    ZeGridVtes.DataTable.SetValue("Adresse Livraison", i, vBPA)
                                Next
                                Dim oUp As New System.Threading.Thread(AddressOf UpdateAvailableFunction)
                                oUp.Start()
                            End If

                        Case "ZeLinesVte"
                            'Articles
                            If pEvent.ColUID = "Code UM" Then
                                Dim oCFLEvento As SAPbouiCOM.ChooseFromListEvent
                                oCFLEvento = pEvent
                                If Not oCFLEvento.SelectedObjects Is Nothing AndAlso oCFLEvento.SelectedObjects.Rows.Count = 1 Then
                                    ' pEvent.Row is a grid row, so it is mapped to the data-table
                                    ' row before any value is read or written.
                                    Dim vDTRowIndex As Integer = ZeGridVtes.GetDataTableRowIndex(pEvent.Row)
                                    Dim vOUMEntry As Integer = oCFLEvento.SelectedObjects.GetValue("UomEntry", 0)
                                    Dim v As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                    ' T2 is the item's inventory-unit line in its unit group and
                                    ' T3 is the chosen unit's line. BuyPerMsr =
                                    ' (T2.AltQty*T3.BaseQty)/(T2.BaseQty*T3.AltQty) gives
                                    ' inventory units per chosen unit. For example, inventory 1/1
                                    ' and box 1/12 give (1*12)/(1*1) = 12.
                                    v.DoQuery("Select T4.*, (T2.""AltQty"" * T3.""BaseQty"") / (T2.""BaseQty"" *T3.""AltQty"" ) ""BuyPerMsr"" from OITM T0 " & vbNewLine &
                                              "Inner JOIN OUGP T1 on T0.""UgpEntry""= T1.""UgpEntry""" & vbNewLine &
                                              "Inner Join UGP1 T2 on T2.""UgpEntry""= T0.""UgpEntry"" and T0.""IUoMEntry""= T2.""UomEntry""" & vbNewLine &
                                              "Inner Join UGP1 T3 on T3.""UgpEntry""= T0.""UgpEntry"" " & vbNewLine &
                                              "Inner Join OUOM T4 on T4.""UomEntry""= T3.""UomEntry"" " & vbNewLine &
                                              "where ""ItemCode"" = '" & Objets.StrClean(ZeGridVtes.DataTable.GetValue("Article", vDTRowIndex), False) & "' and  T3.""UomEntry"" = " & vOUMEntry.ToString)
                                    ' When the unit is not in the item's group, the three columns
                                    ' keep their old values, but UpdateQtyAndPrice still runs.
                                    If Not v.EoF Then
                                        ZeGridVtes.DataTable.SetValue("Code UM", vDTRowIndex, v.Fields.Item("UomCode").Value.ToString)
                                        ZeGridVtes.DataTable.SetValue("Unité de création", vDTRowIndex, v.Fields.Item("UomName").Value.ToString)
                                        ZeGridVtes.DataTable.SetValue("Article par unité", vDTRowIndex, v.Fields.Item("BuyPerMsr").Value)
                                    End If

                                    ' Recomputes the row's quantity and price from the unit values
                                    ' just written.
                                    UpdateQtyAndPrice(vDTRowIndex)
                                End If
                            End If

                    End Select

                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                    ' Leaving the "Article par unité" cell recomputes that row's quantity and
                    ' price.
                    If pEvent.ItemUID = "ZeLinesVte" AndAlso pEvent.ColUID = "Article par unité" Then
                        Dim vDTRowIndex As Integer = ZeGridVtes.GetDataTableRowIndex(pEvent.Row)
                        ' A negative index means the grid row maps to no data-table row, so
                        ' nothing is recomputed.
                        If vDTRowIndex >= 0 Then
                            UpdateQtyAndPrice(vDTRowIndex)
                        End If
                    End If

            End Select

        Catch ex As Exception
            ' Any exception from the handlers ends up here as a status-bar message prefixed with
            ' the form's name.
            SBOTools.SetStatusBarMessage("Assistant d'achat : ItemEvent : " & ex.Message, 5, True)
        End Try
    End Sub

End Class
