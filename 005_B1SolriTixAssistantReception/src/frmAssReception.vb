' Drives a four-pane SAP Business One wizard that turns open purchase order lines into a goods
' receipt. Pane 1 lists suppliers with open orders, pane 2 that supplier's open orders, pane 3 the
' open lines of the chosen orders with an editable delivered quantity, and pane 4 the receipt
' date. bSuivant and bRetour move between panes through PaneLevel, and the item event handler
' routes only after-action events of this form's UID. On finish, rows are written to user tables
' inside one transaction and read back to build a purchase delivery note copying base links, user
' fields, expenses and text lines; after the commit, each configured Crystal report opens on its
' own STA thread.
Imports MG2S_SBOClass
Imports MG2S_ClassLib

''' <summary>
''' Each wizard is one instance that holds its grid handles and receives application item events
''' through MySBOapp until that field is set to Nothing after a receipt is added.
''' </summary>
Public Class frmAssReception
    Public Const FormType As String = "SYMETIX_ASSRECEPT"

    ''' <summary>
    ''' Shared by all instances and only ever incremented, so form UIDs are not reused within the
    ''' running add-on.
    ''' </summary>
    Public Shared TypeCount As Integer = 0
    Public FormUID As String

    Public SBOForm As SAPbouiCOM.Form
    Public gBP As SAPbouiCOM.Grid
    Public gCmdes As SAPbouiCOM.Grid
    Public gLignes As SAPbouiCOM.Grid

    ''' <summary>
    ''' Every live instance receives every item event of the application, which is why the handler
    ''' compares FormUID before doing anything.
    ''' </summary>
    Private WithEvents MySBOapp As SAPbouiCOM.Application = SBOTools.SBOapp


    Public Sub Show()
        Dim oXML As New Xml.XmlDocument
        oXML.Load(AppPath(True) & "\frmAssReception.srf")
        ' The shared counter gives every instance its own form UID, for example SYMETIX_ASSRECEPT0,
        ' then SYMETIX_ASSRECEPT1.
        Me.FormUID = FormType & TypeCount.ToString
        TypeCount += 1
        ' The uid attribute is rewritten before loading so several wizards can be open at once
        ' without a UID clash.
        oXML.SelectSingleNode("/Application/forms/action/form/@uid").Value = Me.FormUID
        ' Image paths baked into the form definition are redirected to the application folder, so
        ' the form finds its pictures wherever the add-on is installed.
        oXML.InnerXml = oXML.InnerXml.Replace("E:\DEV\Images\SAP\", AppPath(True))
        Me.SBOForm = LoadFormWithSettings(AppName, oXML, "")
        Me.SBOForm.AutoManaged = False
        Me.SBOForm.SupportedModes = 1

        gBP = SBOForm.Items.Item("gBP").Specific
        gCmdes = SBOForm.Items.Item("gCmdes").Specific
        gLignes = SBOForm.Items.Item("gLignes").Specific

        ' Finish stays disabled until pane 4 is reached; ShowOnglet4 enables it and bRetour
        ' disables it again.
        SBOForm.Items.Item("bTerminer").Enabled = False

        Me.ShowOnglet1()

    End Sub

    ''' <summary>
    ''' Column indexes in the gLignes result: 0 is the order number, 2 the order LineNum and 7 the
    ''' second OpenQty copy labelled as delivered, the only column left editable; ShowOnglet3
    ''' addresses the other columns as offsets from gLignes_ColLineNum.
    ''' </summary>
    Public Const gLignes_ColDocNum As Integer = 0
    Public Const gLignes_ColLineNum As Integer = 2
    Public Const gLignes_ColQteLiv As Integer = 7

    ''' <summary>
    ''' Lists each supplier with at least one purchase order not closed, with its latest order date,
    ''' newest first by default; porderBy is the UID of a clicked column header and switches to user
    ''' sorting.
    ''' </summary>
    Private Sub ShowOnglet1(Optional ByVal porderBy As String = Nothing)
        Dim sSQL As String

        sSQL = "SELECT OCRD.""CardCode"" AS ""Code fournisseur"", OCRD.""CardName"" AS ""Nom fournisseur"", OCRG.""GroupName"" AS ""Groupement"", MAX(""DocDate"") AS ""Dernière commande"" FROM OPOR  INNER JOIN OCRD ON OCRD.""CardCode""=OPOR.""CardCode""  LEFT JOIN OCRG ON OCRG.""GroupCode""=OCRD.""GroupCode""  WHERE ""DocStatus""<>'C'  GROUP BY OCRD.""CardCode"", OCRD.""CardName"", OCRG.""GroupName"" "
        If porderBy Is Nothing Then
            sSQL &= " ORDER BY MAX(""DocDate"") DESC"
        Else
            ' Static locals keep their value between calls on this instance. Clicking the same
            ' header repeatedly alternates ASC, DESC, ASC; clicking a different header starts
            ' again at ASC.
            Static osOrderBy As String = ""  'séquence du composant tri
            Static obOrderSel As Boolean = True 'sens du tri
            If osOrderBy <> porderBy Then
                obOrderSel = True
                osOrderBy = porderBy
            Else
                obOrderSel = Not obOrderSel
            End If
            ' The header's column UID is quoted as an identifier, so the sort uses the result
            ' column of that name.
            sSQL &= " ORDER BY """ & porderBy & """ " & IIf(obOrderSel, "ASC", "DESC")
        End If

        gBP.DataTable.ExecuteQuery(sSQL)


        ' Editability is set after every load, including sort reloads, so the supplier list never
        ' accepts input.
        For i As Integer = 0 To gBP.Columns.Count - 1
            gBP.Columns.Item(i).Editable = False
        Next


        SBOForm.PaneLevel = 1

        ' There is nothing before pane 1, so back is disabled whenever this pane is shown or
        ' re-sorted.
        SBOForm.Items.Item("bRetour").Enabled = False

    End Sub

    ''' <summary>
    ''' Requires exactly one selected supplier; otherwise it shows a message, sets pBubbleEvents to
    ''' False and leaves the pane unchanged. The same call re-sorts the order grid when porderBy is
    ''' given.
    ''' </summary>
    Private Sub ShowOnglet2(ByRef pBubbleEvents As Boolean, Optional ByVal porderBy As String = Nothing)
        If gBP.Rows.SelectedRows.Count <> 1 Then
            SBOApp.MessageBox("Vous devez sélectionner un fournisseur.", 1, "Ok", "", "")
            pBubbleEvents = False
            Return
        End If

        Dim sCardCode As String

        ' Selected row positions are in grid order, so GetDataTableRowIndex maps the row to its
        ' DataTable row before column 0, the supplier code, is read.
        sCardCode = CStr(gBP.DataTable.GetValue(0, gBP.GetDataTableRowIndex(gBP.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))

        Dim sSQL As String = "SELECT ""DocDate"" AS ""Date cmde"", ""DocNum"" as ""Num. cmde"", ""NumAtCard"" as ""Référence"", ""Comments"" as ""Remarques"", ""JrnlMemo"" as ""Libellé comptable""  FROM OPOR  WHERE ""CardCode""='" & StrClean(sCardCode, False) & "' AND ""DocStatus""<>'C' "
        If porderBy Is Nothing Then
            ' Without a header click the most recently created orders come first.
            sSQL &= " ORDER BY ""DocEntry"" DESC"
        Else
            ' These statics are separate from ShowOnglet1's, so each grid remembers its own sort
            ' column and direction.
            Static osOrderBy As String = ""  'séquence du composant tri
            Static obOrderSel As Boolean = True 'sens du tri
            If osOrderBy <> porderBy Then
                obOrderSel = True
                osOrderBy = porderBy
            Else
                obOrderSel = Not obOrderSel
            End If
            sSQL &= " ORDER BY """ & porderBy & """ " & IIf(obOrderSel, "ASC", "DESC")
        End If

        gCmdes.DataTable.ExecuteQuery(sSQL)

        For i As Integer = 0 To gCmdes.Columns.Count - 1
            gCmdes.Columns.Item(i).Editable = False
        Next
        SBOForm.PaneLevel = 2

    End Sub

    ''' <summary>
    ''' Requires at least one selected order, then loads every open line of the selected orders into
    ''' gLignes.
    ''' </summary>
    Private Sub ShowOnglet3(ByRef pBubbleEvents As Boolean)

        If gCmdes.Rows.SelectedRows.Count < 1 Then
            SBOApp.MessageBox("Vous devez sélectionner au moins une commande.", 1, "Ok", "", "")
            pBubbleEvents = False
            Return
        End If

        Dim sDocs As String = ""

        For i As Integer = 0 To gCmdes.Rows.SelectedRows.Count - 1
            ' Column 1 of gCmdes is the order number; two selected orders 1052 and 1060 give
            ' "1052, 1060, " before the trailing separator is cut.
            sDocs &= gCmdes.DataTable.GetValue(1, gCmdes.GetDataTableRowIndex(gCmdes.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString & ", "
        Next

        If sDocs.EndsWith(", ") Then
            sDocs = sDocs.Substring(0, sDocs.Length - 2)
        End If

        Dim sSQL As String

        ' OpenQty is selected twice: once as the read-only remaining quantity and once as the
        ' delivered quantity, prefilled with the full remainder. VisOrder+1 shows 1-based line
        ' numbers, and closed or fully delivered lines are excluded.
        sSQL = "SELECT ""DocNum"" AS ""Num. cde"", ""VisOrder""+1 as ""Ligne"", " & _
                " ""LineNum"" as ""Num. lig."", ""ItemCode"" AS ""Code article"", ""Dscription"" AS ""Description"", ""Quantity"" AS ""Qte"", ""OpenQty"" AS ""Reste à livrer"", ""OpenQty"" AS ""Livré""  FROM POR1 " & _
                " INNER JOIN OPOR ON OPOR.""DocEntry""=POR1.""DocEntry""  WHERE ""DocNum"" IN (" & sDocs & ") AND ""LineStatus""<>'C' AND ""OpenQty"">0"

        ' Sorting by order number then visual order keeps each order's lines together in document
        ' order, which is also the order bTerminer_Click reads the DataTable rows in.
        gLignes.DataTable.ExecuteQuery(sSQL & " ORDER BY ""DocNum"", " & " ""VisOrder""")

        gLignes.RowHeaders.Width = 0
        ' Rows are grouped under the first column, the order number.
        gLignes.CollapseLevel = 1
        With gLignes.Columns
            .Item(gLignes_ColDocNum).Width = 65
            .Item(gLignes_ColDocNum).Editable = False
            .Item(gLignes_ColLineNum - 1).Width = 50
            .Item(gLignes_ColLineNum - 1).Editable = False
            .Item(gLignes_ColLineNum).Width = 50
            .Item(gLignes_ColLineNum).Editable = False
            .Item(gLignes_ColLineNum + 1).Width = 120
            .Item(gLignes_ColLineNum + 1).Editable = False
            .Item(gLignes_ColLineNum + 2).Width = 225
            .Item(gLignes_ColLineNum + 2).Editable = False
            .Item(gLignes_ColLineNum + 3).Width = 60
            .Item(gLignes_ColLineNum + 3).Editable = False
            .Item(gLignes_ColLineNum + 4).Width = 60
            .Item(gLignes_ColLineNum + 4).Editable = False
            ' Only the delivered column is left editable, so the user changes quantities there and
            ' nowhere else.
            .Item(gLignes_ColQteLiv).Width = 60
        End With


        SBOForm.PaneLevel = 3

    End Sub


    ''' <summary>
    ''' Sets the receipt date to today in the DocDate user data source, enables finishing and
    ''' disables next, since this is the last pane; no selection is checked here.
    ''' </summary>
    Private Sub ShowOnglet4(ByRef pBubbleEvents As Boolean)

        SBOForm.PaneLevel = 4

        CType(SBOForm.DataSources, SAPbouiCOM.IDataSource).UserDataSources.Item("DocDate").Value = Date2Str(Now())

        SBOForm.Items.Item("bTerminer").Enabled = True
        SBOForm.Items.Item("bSuivant").Enabled = False


    End Sub

    Private Sub MySBOapp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles MySBOapp.ItemEvent
        ' Before-action events pass through untouched; only completed clicks and double-clicks on
        ' this form's items are routed.
        If FormUID = Me.FormUID AndAlso pVal.BeforeAction = False Then
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    Select Case pVal.ItemUID
                        Case "bSuivant"
                            bSuivant_Click(pVal, BubbleEvent)
                        Case "bRetour"
                            bRetour_Click(pVal, BubbleEvent)
                        Case "gBP"
                            gBP_Click(pVal, BubbleEvent)
                        Case "gCmdes"
                            gCmdes_Click(pVal, BubbleEvent)
                        Case "bTerminer"
                            bTerminer_Click(pVal, BubbleEvent)
                    End Select
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    Select Case pVal.ItemUID
                        Case "gBP"
                            gBP_DoubleClick(pVal, BubbleEvent)
                        Case "gCmdes"
                            gCmdes_DoubleClick(pVal, BubbleEvent)
                    End Select
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Moves forward according to the current pane; each ShowOnglet method checks its own
    ''' preconditions. Pane 4 falls into Case Else and does nothing.
    ''' </summary>
    Private Sub bSuivant_Click(ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Select Case SBOForm.PaneLevel
            Case 1
                Me.ShowOnglet2(BubbleEvent)
            Case 2
                Me.ShowOnglet3(BubbleEvent)
            Case 3
                Me.ShowOnglet4(BubbleEvent)
            Case Else
        End Select
        ' Back is enabled after every click here, including one where the next pane refused to
        ' open.
        SBOForm.Items.Item("bRetour").Enabled = True
    End Sub

    ''' <summary>
    ''' Steps back one pane without reloading, so earlier grids keep their data and selection;
    ''' leaving pane 4 means finish is disabled and next re-enabled.
    ''' </summary>
    Private Sub bRetour_Click(ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        If SBOForm.PaneLevel > 1 Then
            SBOForm.PaneLevel -= 1
        End If
        SBOForm.Items.Item("bTerminer").Enabled = False
        SBOForm.Items.Item("bSuivant").Enabled = True
    End Sub


    Private Sub gBP_Click(ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' A click on a column header (row below 0) re-sorts the supplier list, except on the
        ' row-header column.
        If pVal.Row < 0 Then
            If pVal.ColUID <> "RowsHeader" Then
                Me.ShowOnglet1(pVal.ColUID)
            End If
        Else
            ' A row click adds the row to the selection; ShowOnglet2 later insists that exactly
            ' one row is selected.
            gBP.Rows.SelectedRows.Add(pVal.Row)
        End If
    End Sub
    Private Sub gBP_DoubleClick(ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' The double-clicked row is selected first so ShowOnglet2 can read it, then the wizard
        ' advances unless a header was hit.
        Me.gBP_Click(pVal, BubbleEvent)
        If pVal.Row < 0 Then
            Exit Sub
        Else
            Me.bSuivant_Click(pVal, BubbleEvent)
        End If
    End Sub

    Private Sub gCmdes_Click(ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        If pVal.Row < 0 Then
            If pVal.ColUID <> "RowsHeader" Then
                ' Re-sorting reruns ShowOnglet2, which reads the supplier selection in gBP again.
                Me.ShowOnglet2(BubbleEvent, pVal.ColUID)
            End If
        Else
            ' Toggling lets several orders be picked one click at a time.
            If gCmdes.Rows.IsSelected(pVal.Row) Then
                gCmdes.Rows.SelectedRows.Remove(pVal.Row)
            Else
                gCmdes.Rows.SelectedRows.Add(pVal.Row)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Advances to the lines pane with the orders currently selected; a header double-click does
    ''' nothing.
    ''' </summary>
    Private Sub gCmdes_DoubleClick(ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        If pVal.Row < 0 Then
            Exit Sub
        Else
            Me.bSuivant_Click(pVal, BubbleEvent)
        End If
    End Sub

    ''' <summary>
    ''' Saves the wizard: stores a header and its lines in user tables, reads them back joined to
    ''' the order lines, builds one purchase delivery note from them and commits, or rolls
    ''' everything back on failure or when nothing is delivered.
    ''' </summary>
    Private Sub bTerminer_Click(ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Dim bInvoiceOK As Boolean = False

            ' The transaction opens before any write, so the user-table rows and the delivery note
            ' commit or roll back together.
            SBOComp2.StartTransaction()

            Using oDIAPI As New SBOTools.DI.BusinessObjectManager(SBOComp2)

                Dim iDocEntry As String
                Dim oRs As SAPbobsCOM.Recordset = oDIAPI.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Dim oRs2 As SAPbobsCOM.Recordset = oDIAPI.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                ' Next header code is the largest numeric Code plus one, or 1 on an empty table;
                ' existing codes 1 to 41 give 42. The same value is used as Name.
                oRs.DoQuery("SELECT COALESCE(MAX(CAST(""Code"" AS INTEGER)),0)+1 FROM ""@MG2S_DVTC_ASR_ENT""")
                iDocEntry = oRs.Fields.Item(0).Value

                Dim sSQL As String
                sSQL = "INSERT INTO ""@MG2S_DVTC_ASR_ENT"" (""Code"", ""Name"", ""U_DocDate"") VALUES ('" & iDocEntry & "', '" & iDocEntry & "', '" & Date2SQL(CDate(CType(SBOForm.DataSources, SAPbouiCOM.IDataSource).UserDataSources.Item("DocDate").Value), False, False) & "')"

                oRs.DoQuery(sSQL)

                ' Line codes follow the same max-plus-one rule and are incremented locally for
                ' each inserted line.
                oRs.DoQuery("SELECT COALESCE(MAX(CAST(""Code"" AS INTEGER)),0)+1 FROM ""@MG2S_DVTC_ASR_LIG""")
                Dim iCode As Integer = oRs.Fields.Item(0).Value

                ' Iterates DataTable rows, not grid rows, so grouping or sorting in the grid does
                ' not change which rows are stored.
                For i As Integer = 0 To gLignes.DataTable.Rows.Count - 1
                    With gLignes.DataTable
                        ' A row is skipped only when column 5, the ordered quantity, is zero; a
                        ' row whose delivered quantity was set to 0 is still stored and is dropped
                        ' by the U_Quantity>0 filter of the read-back query.
                        If .GetValue(5, i) <> 0 Then
                            ' The order's DocEntry is looked up from its number, U_BaseLine takes
                            ' the order LineNum from column 2, and U_Quantity takes the delivered
                            ' quantity from column 7.
                            sSQL = "INSERT INTO ""@MG2S_DVTC_ASR_LIG"" (""Code"", ""Name"", ""U_Entry"", ""U_BaseEntry"", ""U_BaseLine"", ""U_Quantity"") VALUES ('" & iCode.ToString & "', '" & iCode.ToString & "', '" & iDocEntry & "', " & GetSelect("SELECT ""DocEntry"" FROM OPOR WHERE ""DocNum""=" & .GetValue(gLignes_ColDocNum, i).ToString).ToString & ", " & .GetValue(gLignes_ColLineNum, i).ToString & ", " & .GetValue(gLignes_ColQteLiv, i).ToString & ")"
                            oRs.DoQuery(sSQL)
                            iCode += 1
                        End If
                    End With
                Next

                ' Ordering by base order then visual line order keeps each order's lines
                ' contiguous, which the loop below relies on to reload an order only when
                ' U_BaseEntry changes.
                oRs.DoQuery("SELECT T0.""U_DocDate"", T2.""VisOrder"", T1.* from ""@MG2S_DVTC_ASR_ENT"" T0 inner join ""@MG2S_DVTC_ASR_LIG"" T1 on T0.""Code""=T1.""U_Entry"" INNER JOIN POR1 T2 on T1.""U_BaseEntry""=T2.""DocEntry"" and T1.""U_BaseLine""=T2.""LineNum"" where T1.""U_Quantity"">0 and T0.""Code""='" & iDocEntry & "' order by  T1.""U_BaseEntry"",  T2.""VisOrder""")

                ' oOrigPO is reloaded for each order encountered; oDocStock is the single receipt
                ' that collects lines from all of them.
                Dim oOrigPO As SAPbobsCOM.Documents = SBOComp2.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseOrders)
                Dim oDocStock As SAPbobsCOM.Documents = SBOComp2.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes)

                ' The header comes from the first record's order: supplier, both dates from the
                ' stored U_DocDate, and user fields. All records share one supplier because pane 2
                ' only lists that supplier's orders.
                If oRs.EoF = False Then
                    If oOrigPO.GetByKey(CInt(oRs.Fields.Item("U_BaseEntry").Value)) = False Then
                        Throw New Exception("Impossible d'acceder à la commande d'origine (DocEntry=" & oRs.Fields.Item("U_BaseEntry").Value & ")")
                    End If

                    oDocStock.CardCode = oOrigPO.CardCode
                    oDocStock.DocDate = oRs.Fields.Item(0).Value
                    oDocStock.DocDueDate = oRs.Fields.Item(0).Value

                    SBOTools.DI.UserFieldsCopy(oOrigPO, oDocStock, True)

                    '-------> traitement des succursales (multi-Etablissement)
                    If SBOComp2.Version > "902220" Then
                        'reprise de l'établissement de la commande fournisseur
                        Dim tmp As String = GetSelect("SELECT ""BPLId"" FROM ""OPOR"" ""cmd"" WHERE ""DocEntry"" = " & oOrigPO.DocEntry.ToString)
                        ' The branch is copied only when the lookup returns a value.
                        If tmp <> "" Then
                            oDocStock.BPL_IDAssignedToInvoice = tmp
                        End If
                    End If
                    '<------- fin traitement des succursales (multi-Etablissement)

                End If

                ' iVisOrder counts receipt lines added so far, so iVisOrder - 1 is the index of
                ' the last one (-1 before any line); iAftLineID counts text lines so the first is
                ' filled in place and each later one is added first.
                Dim iVisOrder As Integer = 0, iAftLineID As Integer = 0

                ' SetCurrentLine takes a position while BaseLine holds a LineNum, and the two can
                ' differ: LineNums 0, 1, 3 sit at positions 0, 1, 2, so BaseLine 3 maps to
                ' position 2.
                Dim dicoLign As Dictionary(Of Integer, Integer) = Nothing 'Concordance ID ligne <=> Index ligne
                ' Shared across all orders, so header expenses from several orders accumulate on
                ' the receipt with only the first filled in place.
                Dim bFraisAppliques As Boolean = False                      'Tag pour indiquer que les lignes de frais ont déjà été traités

                While oRs.EoF = False

                    ' dicoLign being Nothing forces the map and header copies on the first record
                    ' even though that order was already loaded above.
                    If oOrigPO.DocEntry <> oRs.Fields.Item("U_BaseEntry").Value OrElse dicoLign Is Nothing Then 'teste si on change de document, ou si c'est le premier
                        dicoLign = New Dictionary(Of Integer, Integer)
                        If oOrigPO.GetByKey(CInt(oRs.Fields.Item("U_BaseEntry").Value)) = False Then
                            Throw New Exception("Impossible d'acceder à la commande d'origine (DocEntry=" & oRs.Fields.Item("U_BaseEntry").Value & ")")
                        End If
                        With oOrigPO.Lines
                            For lign As Integer = 0 To .Count - 1           'Parcours des lignes de l'original pour récupérer leurs ID et index virtuels
                                .SetCurrentLine(lign)
                                dicoLign.Add(.LineNum, lign)
                            Next
                        End With


                        With oOrigPO.Expenses           'Crée les frais de la réception à partir de ceux du BC
                            For frais As Integer = 0 To .Count - 1
                                .SetCurrentLine(frais)
                                ' Only open expenses with a non-zero code are linked to the
                                ' receipt by base entry, line and object type.
                                If .Status = SAPbobsCOM.BoStatus.bost_Open AndAlso .ExpenseCode <> 0 Then
                                    If bFraisAppliques Then
                                        oDocStock.Expenses.Add()
                                    End If
                                    bFraisAppliques = True
                                    oDocStock.Expenses.BaseDocEntry = oOrigPO.DocEntry
                                    oDocStock.Expenses.BaseDocLine = oOrigPO.Expenses.LineNum
                                    oDocStock.Expenses.BaseDocType = oOrigPO.DocObjectCode
                                End If
                            Next

                            ' Text lines placed before the first line of the order (AftLineNum -1)
                            ' are attached after the receipt's current last line, or at -1 for the
                            ' first order, so they stay ahead of that order's lines.
                            oRs2.DoQuery("SELECT ""LineType"", ""LineText"" FROM POR10 WHERE ""DocEntry""='" & oOrigPO.DocEntry.ToString & "' and ""AftLineNum""=-1 and ""LineType""='T' Order by ""OrderNum""")
                            While oRs2.EoF = False
                                If iAftLineID <> 0 Then
                                    oDocStock.SpecialLines.Add()
                                End If
                                iAftLineID += 1
                                oDocStock.SpecialLines.AfterLineNumber = iVisOrder - 1
                                oDocStock.SpecialLines.LineType = IIf(oRs2.Fields(0).Value = "T", SAPbobsCOM.BoDocSpecialLineType.dslt_Text, SAPbobsCOM.BoDocSpecialLineType.dslt_Subtotal)
                                oDocStock.SpecialLines.LineText = oRs2.Fields(1).Value
                                oRs2.MoveNext()
                            End While
                        End With
                    End If

                    Dim oDet As SAPbobsCOM.Document_Lines = oDocStock.Lines
                    Dim iQte As Integer = 0

                    ' CInt rounds to the nearest integer with halves to even, so a stored 2.5
                    ' becomes 2.
                    iQte = CInt(oRs.Fields.Item("U_Quantity").Value)
                    If iQte > 0 Then
                        iVisOrder += 1
                        ' bInvoiceOK marks that the first line has been filled, so later lines
                        ' call Add first, and it later decides whether the receipt is added at
                        ' all.
                        If bInvoiceOK Then
                            oDet.Add()
                        End If

                        bInvoiceOK = True
                        oDet.BaseEntry = CInt(oRs.Fields.Item("U_BaseEntry").Value.ToString)
                        oDet.BaseLine = CInt(oRs.Fields.Item("U_BaseLine").Value)
                        oDet.BaseType = SAPbobsCOM.BoObjectTypes.oPurchaseOrders
                        oDet.Quantity = iQte
                        ' The salesperson of the order line is copied when the lookup returns a
                        ' value.
                        Dim tmp As String = GetSelect("SELECT ""SlpCode"" FROM POR1 WHERE ""DocEntry"" = " & oDet.BaseEntry.ToString & " AND ""LineNum"" = " & oDet.BaseLine.ToString)
                        If tmp <> "" Then
                            oDet.SalesPersonCode = CInt(tmp)
                        End If



                        ' Positions the order on the matching line through dicoLign, so the user
                        ' fields copied next come from the line this receipt line is based on.
                        oOrigPO.Lines.SetCurrentLine(dicoLign(oDet.BaseLine))

                        SBOTools.DI.UserFieldsCopy(oOrigPO.Lines, oDocStock.Lines, True)


                        Dim bFirstBaseExpense As Boolean = False

                        ' Line expenses with a non-zero code are copied to this receipt line with
                        ' the same fill-first-then-Add pattern, reset for each line by
                        ' bFirstBaseExpense.
                        For best As Integer = 0 To oOrigPO.Lines.Expenses.Count - 1 'affectation des frais du BC sur le BR si lignes concernant le même article (via BaseLine)
                            oOrigPO.Lines.Expenses.SetCurrentLine(best)
                            If oOrigPO.Lines.Expenses.ExpenseCode <> 0 Then
                                If bFirstBaseExpense Then
                                    oDet.Expenses.Add()
                                End If
                                bFirstBaseExpense = True
                                oDet.Expenses.LineNumber = oDet.LineNum
                                oDet.Expenses.BaseGroup = oOrigPO.Lines.Expenses.GroupCode
                                oDet.Expenses.GroupCode = oOrigPO.Lines.Expenses.GroupCode
                            End If
                        Next
                        ' Text lines placed after this order line are attached after the receipt
                        ' line just added; a line with VisOrder 4 that becomes the third receipt
                        ' line (iVisOrder 3) gets its text after index 2.
                        oRs2.DoQuery("SELECT ""LineType"", ""LineText"" FROM POR10 WHERE ""DocEntry""='" & oOrigPO.DocEntry.ToString & "' and ""AftLineNum""=" & oRs.Fields("VisOrder").Value.ToString & " and ""LineType""='T' Order by ""OrderNum""")
                        While oRs2.EoF = False
                            If iAftLineID <> 0 Then
                                oDocStock.SpecialLines.Add()
                            End If
                            iAftLineID += 1
                            oDocStock.SpecialLines.AfterLineNumber = iVisOrder - 1
                            oDocStock.SpecialLines.LineType = IIf(oRs2.Fields(0).Value = "T", SAPbobsCOM.BoDocSpecialLineType.dslt_Text, SAPbobsCOM.BoDocSpecialLineType.dslt_Subtotal)
                            oDocStock.SpecialLines.LineText = oRs2.Fields(1).Value
                            oRs2.MoveNext()
                        End While
                    End If

                    oRs.MoveNext()
                End While

                ' The receipt is only added when at least one line was filled; otherwise the
                ' stored rows are rolled back.
                If bInvoiceOK Then
                    If oDocStock.Add <> 0 Then
                        Throw New Exception("Echec de l'ajout de la réception : " & SBOComp2.GetLastErrorDescription)
                    Else
                        ' The commit covers both the user-table rows and the new delivery note.
                        SBOComp2.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                        Dim key As String = SBOComp2.GetNewObjectKey
                        SBOTools.SetStatusBarMessage("Génération du bon de réception effectuée : Document n° " & GetSelect("Select ""DocNum"" from OPDN where ""DocEntry"" = " & key.ToString), SAPbouiCOM.BoMessageTime.bmt_Long, False)
                        PreviewCrystal(key)
                        Me.SBOForm.Close()
                        ' Clearing the WithEvents field detaches this instance from application
                        ' events once its form is closed.
                        MySBOapp = Nothing
                    End If
                Else
                    If SBOComp2.InTransaction Then
                        SBOComp2.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    End If
                    SBOTools.SetStatusBarMessage("Génération du bon de réception annulée : Aucune ligne à livrer. ", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                End If
            End Using

            ' After a commit this finds no open transaction; it guarantees nothing stays open when
            ' the Using block ends.
            If SBOComp2.InTransaction Then
                SBOComp2.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If
        Catch ex As Exception
            ' Any exception, including a failed Add, rolls back the user-table inserts as well,
            ' then shows the message with its stack trace.
            If SBOComp2.InTransaction Then
                SBOComp2.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If
            SBOApp.MessageBox(ex.Message & ex.StackTrace(), 1, "Ok", "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Holds one report path and receipt key for a preview thread; both fields are set before the
    ''' thread starts.
    ''' </summary>
    Private Class CrystalPrint
        Public rptfile As String
        Public DocEntry As String
        Public Sub Preview()
            Try
                Dim oRpt As MG2S_CrystalInterface.ICrystalDefinition.ICrystalReport = Crystal.loadreport(rptfile)

                ' Trusted logon is used when the company connection uses it; otherwise HANA
                ' databases connect through ODBC and all others through OLEDB.
                If SBOComp.UseTrusted Then
                    oRpt.setTrustedLogon(SBOComp.Server, SBOComp.CompanyDB, True)
                Else
                    Select Case SBOComp.DbServerType
                        Case SAPbobsCOM.BoDataServerTypes.dst_HANADB
                            oRpt.ReplaceConType = MG2S_CrystalInterface.ICrystalDefinition.ICrystalReport.en_ReplaceConType.SAP_HANA
                            oRpt.setLogon(SBOComp.Server, SBOComp.CompanyDB, SBOTools.SQLLogin, SBOTools.SQLPassword, MG2S_CrystalInterface.ICrystalDefinition.ICrystalReport.en_ModeCnx.cnxODBC)
                        Case Else
                            oRpt.setLogon(SBOComp.Server, SBOComp.CompanyDB, SBOTools.SQLLogin, SBOTools.SQLPassword, MG2S_CrystalInterface.ICrystalDefinition.ICrystalReport.en_ModeCnx.cnxOLEDB)
                    End Select

                End If
                ' Parameters starting with DOCKEY, in any case, receive the receipt key and those
                ' starting with OBJECTID the delivery note object type.
                For Each param As String In oRpt.Params
                    If param.ToUpper.StartsWith("DOCKEY") Then
                        oRpt.ParamValue(param) = DocEntry
                    End If

                    If param.ToUpper.StartsWith("OBJECTID") Then
                        oRpt.ParamValue(param) = CInt(SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes)
                    End If
                Next
                oRpt.Preview()
                oRpt.Dispose()
            Catch ex As Exception
                ' Errors are caught inside the thread and shown in a message box, so a failing
                ' report cannot take down the add-on through an unhandled thread exception.
                MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical, "Impression")
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Opens one preview per row of the report parameter table, none when it is empty, each on its
    ''' own STA thread as report viewer UI requires; the threads are not joined, so this returns at
    ''' once.
    ''' </summary>
    Private Sub PreviewCrystal(ByVal DocEntry As String)
        Using oDIAPI As New SBOTools.DI.BusinessObjectManager(Nothing)
            Dim oRs As SAPbobsCOM.Recordset = oDIAPI.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRs.DoQuery("Select * from ""@MG2S_DVTC_ASR_PRM""")

            While oRs.EoF = False
                Dim obj4 As New CrystalPrint
                obj4.rptfile = oRs.Fields.Item("U_RptFile").Value.ToString
                obj4.DocEntry = DocEntry
                Dim othread4 As New System.Threading.Thread(AddressOf obj4.Preview)
                othread4.SetApartmentState(System.Threading.ApartmentState.STA)
                othread4.Start()
                oRs.MoveNext()
            End While
        End Using
    End Sub

End Class
