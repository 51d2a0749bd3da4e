' Maintains the free-goods rules in the user table @IXVINOR_SELRETIA_GRATUITS through one editable
' grid on a Business One form. Form_Load builds the form from its SRF file under a fresh unique
' ID. It then starts LoadTables on a separate thread, which fills the grid from a query, adds a
' blank input row and sets up the lookup columns through initGridColonne. While the user edits,
' AjoutLigneGrid adds a new blank row once the last one is complete, and ChooseFromListCol writes
' the picked code and name into the row. A click on item "1" runs saveGratuite, which replaces the
' table contents in one transaction and lets the click continue only on success.
Imports MG2S_SBOClass.SBOTools

Public Class ModuleVente_frmGratuits
    Inherits clsSBOForms

    ''' <summary>
    ''' Set once in Form_Load from item gGratuit and read by every handler. Its DataTable columns
    ''' are named after the AS aliases of the LoadTables query, and all cell access here uses those
    ''' names.
    ''' </summary>
    Private gGratuits As SAPbouiCOM.Grid

    ''' <summary>
    ''' Shared by all instances, so each opened form gets its own UID suffix: the first load gives
    ''' IXVINOR_GRT0, the next IXVINOR_GRT1, and so on.
    ''' </summary>
    Private Shared TypeCount As Integer = 0
    ''' <summary>
    ''' Shared gate for resizeForm: resize events reach it only while this is True.
    ''' </summary>
    Private Shared resizable As Boolean = False

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Builds the form from the SRF file in the application folder and hands the grid filling to a
    ''' background thread. Failures are only reported in the status bar.
    ''' </summary>
    Public Overrides Sub Form_Load(Optional pformUid As String = "")
        Try

            Dim oXml As New Xml.XmlDocument
            Dim oThread As System.Threading.Thread

            ' Reads the counter before incrementing it, so the UID written into the SRF below
            ' differs from every earlier load in the session.
            FormUID = "IXVINOR_GRT" + TypeCount.ToString
            TypeCount += 1

            'Chargement du fichier SRF
            oXml.Load(MG2S_ClassLib.Objets.AppPath(True) & "ModuleVente_frmGratuits.srf")
            ' Rewrites the form uid attribute in the XML so the form created from it carries
            ' FormUID rather than the ID stored in the file.
            oXml.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID

            ' Settings are keyed by clsModules.AppName, the same name FormSaveSettings receives
            ' when the form closes.
            SBOForm = LoadFormWithSettings(clsModules.AppName, CleanSRF(oXml), "")

            ' Restricts the form to OK mode. The item "1" handler forces update mode when a save
            ' fails.
            SBOForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Ok

            ' Disables a set of standard menu entries for this form by their numeric IDs.
            SBOForm.EnableMenu("1281", False)
            SBOForm.EnableMenu("1291", False)
            SBOForm.EnableMenu("1282", False)
            SBOForm.EnableMenu("1289", False)
            SBOForm.EnableMenu("1290", False)
            SBOForm.EnableMenu("1288", False)

            ' Must be assigned before the thread starts, because LoadTables reads it at once.
            gGratuits = SBOForm.Items.Item("gGratuit").Specific

            ' Form_Load returns before the grid is filled. LoadTables freezes and unfreezes the
            ' form itself.
            oThread = New System.Threading.Thread(AddressOf LoadTables)
            oThread.Start()
        Catch ex As Exception
            SetStatusBarMessage("Erreur au chargement du paramétrage des gratuits : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    ''' <summary>
    ''' Before-event handler. A click on item "1" goes through only if saveGratuite returns True,
    ''' and closing the form stores its settings.
    ''' </summary>
    Public Overrides Sub Form_BeforeItemEvent(pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    Select Case pEvent.ItemUID
                        Case "1"
                            ' The save result becomes the bubble flag, so a failed save stops the
                            ' click from continuing.
                            pBubbleEvent = saveGratuite()
                            If pBubbleEvent = False Then
                                SetStatusBarMessage(clsModules.AppName & " : saveGratuite : La sauvegarde a été annulée car il doit y avoir des champs manquants", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                ' Puts the form back in update mode after the cancelled save.
                                SBOForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            End If
                    End Select
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    FormSaveSettings(clsModules.AppName, pFormUID, True, False, "")
            End Select

        Catch ex As Exception
            SetStatusBarMessage("frmGratuits: beforeItemEvent: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' After-event handler for grid focus loss, lookups and form resizing.
    ''' </summary>
    Public Overrides Sub Form_ItemEvent(pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                    Select Case pEvent.ItemUID
                        Case "gGratuit"
                            ' Leaving the grid may add a new empty row; see AjoutLigneGrid for the
                            ' condition.
                            AjoutLigneGrid(gGratuits)
                    End Select


                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Select Case pEvent.ItemUID
                        Case "gGratuit"
                            Select Case pEvent.ColUID
                                ' Only these columns get a choose-from-list in initGridColonne.
                                ' Lookups from other columns are ignored.
                                Case "Article référent", "Article gratuit", "Client", "Groupement", "Sous-Groupement", "Division"
                                    ChooseFromListCol(pEvent)

                            End Select
                    End Select


                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    If resizable = True Then
                        resizeForm()
                    End If

            End Select

        Catch ex As Exception
            SetStatusBarMessage("frmGratuits: itemEvent: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Configures the columns after LoadTables has run its query, because the column names it
    ''' addresses are the query aliases. Each code column gets a link type and a choose-from-list,
    ''' and the name column beside it becomes read-only.
    ''' </summary>
    Private Sub initGridColonne(ByVal gGrid As SAPbouiCOM.Grid)
        Dim oCFLs As SAPbouiCOM.ChooseFromListCollection
        Dim oCons As SAPbouiCOM.Conditions
        Dim oCon As SAPbouiCOM.Condition
        Dim oColumns As SAPbouiCOM.GridColumns
        Dim oColColumns As SAPbouiCOM.EditTextColumn
        Dim sSQL As String = ""
        Dim rs As SAPbobsCOM.Recordset
        rs = clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            oColumns = gGrid.Columns
            Select Case gGrid.Item.UniqueID
                Case "gGratuit"
                    ' Item columns use link type 4 with the ItemCode alias.
                    CType(oColumns.Item("Article référent"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "4"

                    oColColumns = oColumns.Item("Article référent")
                    ' CFL_2 is not created here, so it must already exist on the form loaded from
                    ' the SRF. The same holds for CFL_1 and CFL_3 to CFL_6.
                    oColColumns.ChooseFromListUID = "CFL_2"
                    oColColumns.ChooseFromListAlias = "ItemCode"
                    oColumns.Item("Désignation du référent").Editable = False

                    CType(oColumns.Item("Article gratuit"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "4"

                    oColColumns = oColumns.Item("Article gratuit")
                    oColColumns.ChooseFromListUID = "CFL_3"
                    oColColumns.ChooseFromListAlias = "ItemCode"
                    oColumns.Item("Désignation du gratuit").Editable = False

                    gGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_None

                    ' The Client, Groupement, Sous-Groupement and Division columns all use link
                    ' type 2 with CardCode, each through its own list.
                    CType(oColumns.Item("Client"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"

                    oColColumns = oColumns.Item("Client")
                    oColColumns.ChooseFromListUID = "CFL_1"
                    oColColumns.ChooseFromListAlias = "CardCode"
                    oColumns.Item("Nom Client").Editable = False

                    CType(oColumns.Item("Groupement"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"

                    oColColumns = oColumns.Item("Groupement")
                    oColColumns.ChooseFromListUID = "CFL_4"
                    oColColumns.ChooseFromListAlias = "CardCode"
                    oColumns.Item("Nom Groupement").Editable = False

                    CType(oColumns.Item("Sous-Groupement"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"

                    oColColumns = oColumns.Item("Sous-Groupement")
                    oColColumns.ChooseFromListUID = "CFL_5"
                    oColColumns.ChooseFromListAlias = "CardCode"
                    oColumns.Item("Nom Sous-Groupement").Editable = False

                    CType(oColumns.Item("Division"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"

                    oColColumns = oColumns.Item("Division")
                    oColColumns.ChooseFromListUID = "CFL_6"
                    oColColumns.ChooseFromListAlias = "CardCode"
                    oColumns.Item("Nom Division").Editable = False

            End Select

            oColumns = Nothing
            ' Sizes the columns once every column has been configured.
            gGrid.AutoResizeColumns()
            If System.Runtime.InteropServices.Marshal.IsComObject(rs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
        Catch ex As Exception
            If System.Runtime.InteropServices.Marshal.IsComObject(rs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            SetStatusBarMessage(clsModules.AppName & " : frmGratuits : initGridColonne : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the chosen code and its description into the event's row. For example, a pick in
    ''' Client also fills Nom Client. The code cell is cleared first, so a selection with no rows
    ''' leaves it blank.
    ''' </summary>
    Private Sub ChooseFromListCol(ByRef pEvent As SAPbouiCOM.ItemEvent)
        Dim sType As String
        Dim sNameCol As String
        Dim lRow As Integer

        Try
            ' CObj makes the SelectedObjects lookup late-bound on the ItemEvent. When it is
            ' Nothing, the row is left unchanged.
            If Not pEvent Is Nothing AndAlso CObj(pEvent).SelectedObjects IsNot Nothing Then
                'Initialise la ligne
                gGratuits.DataTable.SetValue(pEvent.ColUID, pEvent.Row, "")

                For lRow = 0 To CType(pEvent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.Rows.Count - 1
                    sType = ""
                    sNameCol = ""

                    Select Case pEvent.ColUID
                        Case "Article référent", "Article gratuit"
                            sType = "Item"
                            ' Derives the name column from the code column, for example Article
                            ' référent becomes Désignation du référent, matching the alias in
                            ' LoadTables.
                            sNameCol = pEvent.ColUID.Replace("Article", "Désignation du")

                        Case "Client", "Groupement", "Sous-Groupement", "Division"
                            sType = "Card"
                            ' For example, Sous-Groupement becomes Nom Sous-Groupement.
                            sNameCol = "Nom " & pEvent.ColUID
                    End Select

                    ' sType picks the ItemCode/ItemName or CardCode/CardName fields of the chosen
                    ' object.
                    gGratuits.DataTable.SetValue(pEvent.ColUID, pEvent.Row, CType(pEvent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue(sType & "Code", 0))
                    gGratuits.DataTable.SetValue(sNameCol, pEvent.Row, CType(pEvent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue(sType & "Name", 0))

                Next

            End If

        Catch ex As Exception
            SetStatusBarMessage(clsModules.AppName & " : ChooseFromListCol : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Refits the grid columns, but only while the form shows pane level 4.
    ''' </summary>
    Private Sub resizeForm()
        Dim width As Integer
        Dim height As Integer

        Try
            height = MG2S_ClassLib.Objets.Max(Me.SBOForm.ClientHeight, Me.SBOForm.MaxHeight)
            width = MG2S_ClassLib.Objets.Max(Me.SBOForm.ClientWidth, Me.SBOForm.MaxWidth)

            'Si le paneLevel == 4, c'est l'onglet des articles
            If SBOForm.PaneLevel = 4 Then
                With Me.gGratuits
                    .AutoResizeColumns()
                End With
            End If

        Catch ex As Exception
            SetStatusBarMessage(clsModules.AppName & " : frmGratuits : resizeForm : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads one grid row per rule, adding item names and business partner names. Rows are sorted
    ''' by column 3 (Article référent), then start date, then end date. Items are inner-joined, so a
    ''' rule whose referent or free item is missing from OITM does not appear. Partner codes are
    ''' left-joined, so rules with no client or group still appear with empty names.
    ''' </summary>
    Private Sub LoadTables()
        ' The form stays frozen while the grid is rebuilt. Both the normal path and the error path
        ' unfreeze it.
        SBOForm.Freeze(True)
        Try
            Dim sSQL As String

            sSQL = "SELECT ""grt"".""U_DateDeb"" AS ""Date de début"", ""grt"".""U_DateFin"" AS ""Date de fin"", ""grt"".""U_ArtRef"" AS ""Article référent"", " & _
                    """art2"".""ItemName"" AS ""Désignation du référent"", ""grt"".""U_QteRef"" AS ""Qté du référent"", ""grt"".""U_ArtGratuit"" AS ""Article gratuit"", " & _
                    """art1"".""ItemName"" AS ""Désignation du gratuit"", ""grt"".""U_QteGratuit"" AS ""Quantité du gratuit"", ""grt"".""U_CardCode"" AS ""Client"", " & _
                    """cli"".""CardName"" AS ""Nom Client"", ""grt"".""U_GrpCode"" AS ""Groupement"", ""grp"".""CardName"" AS ""Nom Groupement"", " & _
                    """grt"".""U_SSGrpCode"" AS ""Sous-Groupement"", ""ssg"".""CardName"" AS ""Nom Sous-Groupement"", ""grt"".""U_DivCode"" AS ""Division"", " & _
                    """div"".""CardName"" AS ""Nom Division""" & vbNewLine & _
                    "FROM ""@IXVINOR_SELRETIA_GRATUITS"" ""grt""" & vbNewLine & _
                    vbTab & "INNER JOIN ""OITM"" ""art1"" ON ""art1"".""ItemCode"" = ""grt"".""U_ArtGratuit""" & vbNewLine & _
                    vbTab & "INNER JOIN ""OITM"" ""art2"" ON ""art2"".""ItemCode"" = ""grt"".""U_ArtRef""" & vbNewLine & _
                    vbTab & "LEFT JOIN ""OCRD"" ""cli"" ON ""cli"".""CardCode"" = ""grt"".""U_CardCode""" & vbNewLine & _
                    vbTab & "LEFT JOIN ""OCRD"" ""grp"" ON ""grp"".""CardCode"" = ""grt"".""U_GrpCode""" & vbNewLine & _
                    vbTab & "LEFT JOIN ""OCRD"" ""ssg"" ON ""ssg"".""CardCode"" = ""grt"".""U_SSGrpCode""" & vbNewLine & _
                    vbTab & "LEFT JOIN ""OCRD"" ""div"" ON ""div"".""CardCode"" = ""grt"".""U_DivCode"" ORDER BY 3, 1, 2"

            ' ExecuteQuery replaces the grid's rows and columns with the query result, aliases
            ' included.
            Me.gGratuits.DataTable.ExecuteQuery(sSQL)

            ' Adds an empty input row only when the first row holds a referent article.
            If Me.gGratuits.DataTable.Rows.Count >= 1 And Me.gGratuits.DataTable.GetValue("Article référent", 0) <> Nothing Then
                Me.gGratuits.DataTable.Rows.Add()
            End If

            ' Must follow the query, since the columns it configures are created by ExecuteQuery.
            initGridColonne(gGratuits)

            Me.SBOForm.Freeze(False)
        Catch ex As Exception
            SBOForm.Freeze(False)
            SetStatusBarMessage("frmGratuits.loadTable : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the whole table from the grid. It deletes every row, then inserts one row per grid
    ''' line with a filled Article gratuit, all in one transaction, so any failure restores the
    ''' previous contents. Returns True after commit and False after rollback.
    ''' </summary>
    Private Function saveGratuite() As Boolean
        Dim lRow As Integer = 0
        Dim sSQL As String
        Dim rs As SAPbobsCOM.Recordset

        Dim clswait As New IXVINOR_Waiter.clsWaiter
        ' Shows a wait window that is updated with the row count during the loop and closed on
        ' both paths.
        clswait.Show("Sauvegarde des gratuits en cours." & vbNewLine & "Merci de bien vouloir patienter...", "CC")

        rs = clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' The transaction starts before the delete, so the delete and the inserts are committed or
        ' rolled back together.
        clsModules.sbocomp.StartTransaction()

        Try
            ' Clearing first means rows removed from the grid also leave the table, and Code
            ' values can restart from 0.
            sSQL = "DELETE FROM ""@IXVINOR_SELRETIA_GRATUITS"""
            rs.DoQuery(sSQL)
            For index As Integer = 0 To Me.gGratuits.DataTable.Rows.Count - 1
                clswait.SetMessage("Sauvegarde des gratuits en cours." & vbNewLine & (index + 1).ToString & " / " & Me.gGratuits.DataTable.Rows.Count.ToString)

                ' Rows with no free article, such as the trailing blank row, are skipped.
                If Me.gGratuits.DataTable.GetValue("Article gratuit", index).ToString <> "" Then
                    ' Code and Name both take the grid row index, so the third row gets '2'. The
                    ' indexes are unique within one save, which keeps Code unique after the
                    ' delete. Dates go through Date2SQL, codes go through StrClean inside quotes,
                    ' and quantities go through ValClean without quotes.
                    sSQL = "INSERT INTO ""@IXVINOR_SELRETIA_GRATUITS"" (""Code"", ""Name"", ""U_DateDeb"", ""U_DateFin"", ""U_ArtRef"", ""U_QteRef"", ""U_ArtGratuit"", ""U_QteGratuit"", " + _
                                                                    """U_CardCode"", ""U_GrpCode"", ""U_SSGrpCode"", ""U_DivCode"") " + _
                            "VALUES('" + index.ToString + "', '" + index.ToString + "', '" + MG2S_ClassLib.Objets.Date2SQL(gGratuits.DataTable.GetValue("Date de début", index), False, False) + "', '" + _
                            MG2S_ClassLib.Objets.Date2SQL(gGratuits.DataTable.GetValue("Date de fin", index), False, False) + "', '" + _
                            MG2S_ClassLib.Objets.StrClean(gGratuits.DataTable.GetValue("Article référent", index).ToString, False) + "', " + _
                            MG2S_ClassLib.Objets.ValClean(gGratuits.DataTable.GetValue("Qté du référent", index), False, True) + ", '" + _
                            MG2S_ClassLib.Objets.StrClean(gGratuits.DataTable.GetValue("Article gratuit", index).ToString, False) + "', " + _
                            MG2S_ClassLib.Objets.ValClean(gGratuits.DataTable.GetValue("Quantité du gratuit", index).ToString, False, True) + ", '" + _
                            MG2S_ClassLib.Objets.StrClean(gGratuits.DataTable.GetValue("Client", index), False) + "', '" + _
                            MG2S_ClassLib.Objets.StrClean(gGratuits.DataTable.GetValue("Groupement", index).ToString, False) + "', '" + _
                            MG2S_ClassLib.Objets.StrClean(gGratuits.DataTable.GetValue("Sous-Groupement", index).ToString, False) + "', '" + _
                            MG2S_ClassLib.Objets.StrClean(gGratuits.DataTable.GetValue("Division", index).ToString, False) + "')"
                    rs.DoQuery(sSQL)
                End If
            Next

            If System.Runtime.InteropServices.Marshal.IsComObject(rs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            ' Commits only after every insert has succeeded.
            clsModules.sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
            clswait.Close()

            Return True
        Catch ex As Exception
            ' Any error undoes the delete too, leaving the table as it was before the click.
            clsModules.sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            clswait.Close()
            If System.Runtime.InteropServices.Marshal.IsComObject(rs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            SetStatusBarMessage("frmGratuits.saveGratuite : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds a blank row only when the last row has both articles filled and both quantities
    ''' non-zero. For example, a referent article with quantity 2 and a free article with quantity 1
    ''' adds a row, while a quantity of 0 or an empty article adds nothing. An empty trailing row
    ''' therefore never gets a second one after it.
    ''' </summary>
    Private Sub AjoutLigneGrid(ByVal gGrid As SAPbouiCOM.Grid)
        Dim LastRowIndex As Integer
        Try
            LastRowIndex = gGrid.DataTable.Rows.Count - 1

            ' An empty grid gets no row here.
            If LastRowIndex > -1 Then
                Select Case gGrid.Item.UniqueID
                    Case "gGratuit"
                        If gGrid.DataTable.GetValue("Article référent", LastRowIndex) <> "" _
                        And gGrid.DataTable.GetValue("Qté du référent", LastRowIndex) <> 0 _
                        And gGrid.DataTable.GetValue("Article gratuit", LastRowIndex) <> "" _
                        And gGrid.DataTable.GetValue("Quantité du gratuit", LastRowIndex) <> 0 Then
                            gGrid.DataTable.Rows.Add()
                        End If
                End Select
            End If
        Catch ex As Exception
            SetStatusBarMessage("frmGratuits: AjoutLigneGrid: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Class
