' Runs the purchase assistant's validation step. It first checks whether any row marked for
' creation still lacks an "OK" status. If so, it creates documents for those rows one at a time
' through the per-row DoValidation overload and writes each returned status back into the grid.
' Navigation buttons and item "2" are disabled throughout and re-enabled on both the normal path
' and in the Catch. When every marked row already reads "OK", or creation succeeds with the
' OpeGenDoc option set, the form is frozen, reloaded through LoadArticle and loadselect, and moved
' to pane 3.
Partial Public Class ModuleAchat_frmAssistantAchat
    Inherits clsSBOForms

    Private Sub DoValidation()
        Dim Waiter As IXVINOR_Waiter.clsWaiter = Nothing
        Try
            ' Despite its name, Erreurs starts True and stays True only while every status
            ' returned reads "OK". Cancelled becomes True when at least one marked row still needs
            ' processing.
            Dim Cancelled, Erreurs, OpeCreerCommandes, GenDefDoc As Boolean
            Dim DestinationDocType As String = "QUT"
            Dim CurRow, ZeObjectKey As Integer
            Dim Statut As String

            SBOForm.ActiveItem = "tVteDocNum"

            SBOForm.Items.Item("bPrecedent").Enabled = False
            SBOForm.Items.Item("bSuivant").Enabled = False
            SBOForm.Items.Item("2").Enabled = False
            ZeGridAchats.Columns.Item("Créer").Editable = False
            ZeGridAchats.Columns.Item("Statut").Visible = True

            Cancelled = False
            Erreurs = True

            'Check that document are actually valid
            For CurRow = 0 To ZeGridAchats.Rows.Count - 1
                ZeGridAchats.Columns.Item("Doc Achat").Visible = True
                ' Grid rows can be sorted, so the visible row index is mapped to its DataTable row
                ' before any value is read or written.
                ZeObjectKey = ZeGridAchats.GetDataTableRowIndex(CurRow)
                If ZeGridAchats.DataTable.GetValue("Créer", ZeObjectKey) = "Y" Then
                    If ZeGridAchats.DataTable.GetValue("Statut", ZeObjectKey) <> "OK" Then
                        Cancelled = True
                        Exit For
                    End If
                End If
            Next

            ' Reaching this branch means every row with Créer = "Y" already has status "OK", so
            ' nothing is created and the form only moves on to pane 3.
            If Not Cancelled Then
                ' les documents sont déjà bons, mais on recharge la matrice
                SBOForm.Freeze(True)
                LoadArticle(Nothing)
                SBOForm.PaneLevel = 3
                loadselect(False)
                SBOForm.Freeze(False)
            Else
                ' Both option flags are read before the settings are saved and before the
                ' confirmation, so the run uses the options shown at that moment.
                OpeCreerCommandes = SBOForm.DataSources.UserDataSources.Item("OpeGenDoc").ValueEx = "Y"
                GenDefDoc = SBOForm.DataSources.UserDataSources.Item("GenDefDoc").ValueEx = "Y"

                ' sauvegarde de la dernière sélection d'éléments par option postée
                MG2S_ClassLib.Objets.LocalSaveSetting(clsModules.AppName, "Config", "GenDefDoc", SBOForm.DataSources.UserDataSources.Item("GenDefDoc").ValueEx)
                MG2S_ClassLib.Objets.LocalSaveSetting(clsModules.AppName, "Config", "OpeGenDoc", SBOForm.DataSources.UserDataSources.Item("OpeGenDoc").ValueEx)

                ' The MessageBox returns the 1-based index of the button clicked, so 2 means "Non"
                ' and any other result goes ahead.
                If clsModules.sboapp.MessageBox("Confirmez-vous la création des documents sélectionnés?", 1, "Oui", "Non", "") <> 2 Then
                    Waiter = New IXVINOR_Waiter.clsWaiter
                    Waiter.Show("Traitement en cours..." & Chr(13) & Chr(10) & "Merci de bien vouloir patienter...", "CC")

                    ' A parent document type of "23" leads to QUT. Any other value, including
                    ' empty, leads to RDR.
                    If ParentDocType = "23" Then
                        DestinationDocType = "QUT"
                    Else
                        DestinationDocType = "RDR"
                    End If

                    For CurRow = 0 To ZeGridAchats.Rows.Count - 1
                        ZeGridAchats.Columns.Item("Doc Achat").Visible = True
                        ZeObjectKey = ZeGridAchats.GetDataTableRowIndex(CurRow)
                        If ZeGridAchats.DataTable.GetValue("Créer", ZeObjectKey) = "Y" Then
                            If ZeGridAchats.DataTable.GetValue("Statut", ZeObjectKey) <> "OK" Then
                                ' Selecting only the current row before loadselect keeps the
                                ' form's detail view on the row being processed.
                                ZeGridAchats.Rows.SelectedRows.Clear()
                                ZeGridAchats.Rows.SelectedRows.Add(CurRow)
                                loadselect(False)
                                ' Setting "En cours" first means the grid shows which row was
                                ' being worked on if the call throws.
                                ZeGridAchats.DataTable.SetValue("Statut", ZeObjectKey, "En cours")
                                Statut = DoValidation(ZeObjectKey, Waiter, OpeCreerCommandes, DestinationDocType, GenDefDoc)
                                ' Once one status differs from "OK", Erreurs stays False for the
                                ' rest of the loop. For example, the statuses OK, then an error
                                ' text, then OK leave Erreurs False.
                                If Erreurs Then
                                    Erreurs = (Statut = "OK")
                                End If
                                ' Only the first 250 characters of the status are kept in the grid
                                ' cell.
                                ZeGridAchats.DataTable.SetValue("Statut", ZeObjectKey, Left(Statut, 250))
                            End If
                        End If
                    Next CurRow

                    Waiter.Close()

                    ' The success message depends on GenDefDoc: without it, the documents are only
                    ' pre-recorded and still need validating.
                    If Erreurs Then
                        If Not GenDefDoc Then
                            MG2S_SBOClass.SBOTools.SetStatusBarMessage("Documents pré-enregistrés, veuillez les valider.", CType(20, SAPbouiCOM.BoMessageTime), False)
                        Else
                            MG2S_SBOClass.SBOTools.SetStatusBarMessage("Création des documents effectuée.", CType(20, SAPbouiCOM.BoMessageTime), False)
                        End If

                        If OpeCreerCommandes Then
                            SBOForm.Freeze(True)
                            LoadArticle(Nothing)
                            SBOForm.PaneLevel = 3
                            loadselect(False)
                            SBOForm.Freeze(False)
                        End If
                    Else
                        clsModules.sboapp.MessageBox("Des erreurs se sont produites lors de la génération des documents", 1, "Ok", "", "")
                        ' After a failure, "Créer" is made editable again so that rows can be
                        ' reselected and the run retried. Rows already marked "OK" are skipped
                        ' next time.
                        ZeGridAchats.Columns.Item("Créer").Editable = True
                    End If
                End If
            End If

            ' These items were disabled at the start and are enabled again here, or in the Catch.
            SBOForm.Items.Item("bPrecedent").Enabled = True
            SBOForm.Items.Item("bSuivant").Enabled = True
            SBOForm.Items.Item("2").Enabled = True
            SBOForm.Update()

        Catch ex As Exception
            ' Any exception ends the whole run, leaving rows that were not processed with their
            ' previous status.
            MG2S_SBOClass.SBOTools.SetStatusBarMessage(clsModules.AppName & " DoValidation : " & ex.Message, CType(20, SAPbouiCOM.BoMessageTime), True)
            If Not Waiter Is Nothing Then Waiter.Close()
            ' The form is unfrozen here because the exception may have occurred between a
            ' Freeze(True) and its matching Freeze(False).
            SBOForm.Freeze(False)
            SBOForm.Items.Item("bPrecedent").Enabled = True
            SBOForm.Items.Item("bSuivant").Enabled = True
            SBOForm.Items.Item("2").Enabled = True
        End Try
    End Sub

End Class
