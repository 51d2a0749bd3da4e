' Recomputes which purchasing-assistant buttons and fields are enabled or visible, based on the
' rows selected in the sales grid. It waits briefly for this form to become active, then scans the
' selected leaf rows. For those rows it compares vendor, delivery partner and delivery address,
' and records direct delivery, "Ajouter à" and group values. The results set the ShipToCode and
' ShipToCard user data sources to a shared value or "Multiple", then drive item states for the
' current pane. Any exception is shown on the status bar instead of being raised.
Imports System.Threading
Imports SAPbouiCOM

Partial Public Class ModuleAchat_frmAssistantAchat
    Inherits clsSBOForms

    Private Sub UpdateAvailableFunction()
        Try
            Dim PaneCur As Integer
            Dim iwait As Integer
            Dim SameVndr As Boolean
            Dim SameAddr As Boolean
            Dim SamePVndr As Boolean
            Dim TheGridSelected As Boolean
            Dim GroupDO As Boolean
            Dim GroupDODef As Boolean
            Dim LivraisonDirect As Boolean
            Dim CrDate As Boolean
            Dim DispoDO, DispoDOPVndr As String
            Dim DispoDOAdr As String
            Dim tmpadr As String
            Dim pvndr As String
            Dim dtcur As SAPbouiCOM.DataTable
            Dim rwidx As Integer
            Dim rwiddt As Integer

            ' The pane stored in PaneLevel is read once and reset to -1, so a later call falls
            ' back to the form's own pane unless PaneLevel is set again.
            PaneCur = PaneLevel
            PaneLevel = -1

            ' The loop sleeps at most six times (iwait 5 down to 0), about 900 ms. If another form
            ' is still active after that, the method exits and leaves every item unchanged.
            iwait = 5
            While (clsModules.sboforms.ActiveForm.UniqueID <> SBOForm.UniqueID) And (iwait >= 0)
                System.Threading.Thread.Sleep(150)
                iwait = iwait - 1
            End While

            If clsModules.sboforms.ActiveForm.UniqueID <> SBOForm.UniqueID Then
                Exit Sub
            End If

            SameVndr = False
            SameAddr = False
            SamePVndr = False
            TheGridSelected = False
            CrDate = False
            GroupDO = False
            ' Decides whether the grouping controls and bAddToApp are shown, or bAddToCde instead.
            GroupDODef = SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx = "540000006"
            LivraisonDirect = False
            ' "#N/A" means no selected row has been seen yet. If nothing is selected, this value
            ' is written to both data sources.
            DispoDOPVndr = "#N/A"
            DispoDO = "#N/A"
            DispoDOAdr = "#N/A"


            dtcur = ZeGridVtes.DataTable
            ' Only selected leaf rows count. Grid row indexes are mapped to data table rows
            ' because grouped grid rows do not line up with data table rows.
            For rwidx = 0 To ZeGridVtes.Rows.Count - 1
                If ZeGridVtes.Rows.IsLeaf(rwidx) Then
                    If ZeGridVtes.Rows.IsSelected(rwidx) Then
                        TheGridSelected = True
                        rwiddt = ZeGridVtes.GetDataTableRowIndex(rwidx)
                        If (DispoDO = "#N/A") OrElse (DispoDO = dtcur.GetValue("Fournisseur", rwiddt)) Then
                            DispoDO = dtcur.GetValue("Fournisseur", rwiddt)
                        Else
                            ' Despite its name, SameVndr becomes True when a selected row's vendor
                            ' differs from the first one, meaning the vendors are mixed.
                            SameVndr = True
                        End If
                        ' The address is taken only when a delivery partner is set. For example,
                        ' an empty partner with address "X" gives tmpadr "Standard" and pvndr "".
                        tmpadr = "Standard"
                        pvndr = ""
                        If dtcur.GetValue("Partenaire Livraison", rwiddt) <> "" Then
                            pvndr = dtcur.GetValue("Partenaire Livraison", rwiddt)
                            If dtcur.GetValue("Adresse Livraison", rwiddt) <> "" Then
                                tmpadr = dtcur.GetValue("Adresse Livraison", rwiddt)
                            End If
                        End If
                        If dtcur.GetValue("Livraison Directe", rwiddt) = "Y" Then
                            LivraisonDirect = True
                        End If
                        If (DispoDOAdr = "#N/A") OrElse (DispoDOAdr = tmpadr) Then
                            DispoDOAdr = tmpadr
                        Else
                            SameAddr = True
                        End If
                        If (DispoDOPVndr = "#N/A") OrElse (DispoDOPVndr = pvndr) Then
                            DispoDOPVndr = pvndr
                        Else
                            SamePVndr = True
                        End If
                        ' The first row with "Ajouter à" above 0 sets both flags, and later rows
                        ' skip this check.
                        If Not CrDate Then
                            If dtcur.GetValue("Ajouter à", rwiddt) > 0 Then
                                CrDate = True
                                GroupDO = True
                            End If
                        End If
                        If Not GroupDO Then
                            If dtcur.GetValue("Groupe", rwiddt) <> "" Then
                                GroupDO = True
                            End If
                        End If
                    End If
                End If
            Next rwidx
            dtcur = Nothing

            ' The data sources get "Multiple" when the selected rows disagree, and the single
            ' shared value otherwise.
            If SameAddr Then
                SBOForm.DataSources.UserDataSources.Item("ShipToCode").ValueEx = "Multiple"
            Else
                SBOForm.DataSources.UserDataSources.Item("ShipToCode").ValueEx = DispoDOAdr
            End If

            If SamePVndr Then
                SBOForm.DataSources.UserDataSources.Item("ShipToCard").ValueEx = "Multiple"
            Else
                SBOForm.DataSources.UserDataSources.Item("ShipToCard").ValueEx = DispoDOPVndr
            End If

            If PaneCur = -1 Then PaneCur = SBOForm.PaneLevel
            Select Case PaneCur
                Case 1
                    SBOForm.Items.Item("tLivDate").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    SBOForm.Items.Item("bUpdateF").Enabled = TheGridSelected
                    SBOForm.Items.Item("bUpdateL").Enabled = TheGridSelected And Not LivraisonDirect And Not CrDate
                    ' bUpdateS also needs exactly one non-empty delivery partner across the
                    ' selection.
                    SBOForm.Items.Item("bUpdateS").Enabled = TheGridSelected And Not LivraisonDirect And Not SamePVndr And DispoDOPVndr <> "" And Not CrDate

                    ' The add buttons need one vendor, one address and one delivery partner among
                    ' the selected rows.
                    SBOForm.Items.Item("bAddToApp").Enabled = TheGridSelected And Not SameVndr And Not SameAddr And Not SamePVndr
                    SBOForm.Items.Item("bAddToApp").Visible = GroupDODef
                    SBOForm.Items.Item("bAddToCde").Enabled = TheGridSelected And Not SameVndr And Not SameAddr And Not SamePVndr
                    SBOForm.Items.Item("bAddToCde").Visible = Not GroupDODef

                    SBOForm.Items.Item("chLinkGrp").Visible = GroupDODef
                    SBOForm.Items.Item("tGroupe").Visible = GroupDODef
                    SBOForm.Items.Item("chLinkGrp").Enabled = TheGridSelected And Not CrDate
                    SBOForm.Items.Item("chLinkGrp").Specific.Checked = GroupDO
                    SBOForm.Items.Item("tGroupe").Enabled = GroupDO And Not CrDate
                    SBOForm.Items.Item("tValDate").Enabled = Not CrDate

                    If Not GroupDODef Then
                        ' Within this branch Not GroupDODef is True, so both columns are shown.
                        ' Columns are resized only when Devise actually changes visibility.
                        ZeGridVtes.Columns.Item("Prix").Visible = Not GroupDODef
                        If ZeGridVtes.Columns.Item("Devise").Visible <> Not GroupDODef Then
                            ZeGridVtes.Columns.Item("Devise").Visible = Not GroupDODef
                            ZeGridVtes.AutoResizeColumns()
                        End If
                    End If

                    SBOForm.ActiveItem = "tLivDate"
                    SBOForm.Items.Item("cAchDocTyp").Enabled = AllowSelectTargetType
                Case 2
                    SBOForm.ActiveItem = "tLivDate"
                    ' In pane 2 the target document type is always locked.
                    SBOForm.Items.Item("cAchDocTyp").Enabled = False
            End Select

        Catch ex As Exception
            ' Severity 20 and True are passed as given, and the message is prefixed with the
            ' method name.
            MG2S_SBOClass.SBOTools.SetStatusBarMessage("Assistant d'achat : UpdateAvailableFunction : " & ex.Message, 20, True)
        End Try
    End Sub

End Class
