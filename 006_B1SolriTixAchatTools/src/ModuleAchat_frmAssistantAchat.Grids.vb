' Fills and lays out the grids of the purchase assistant form. LoadArticle picks one of two
' queries by ParentDocType to list a sales document's purchasable lines, with their linked
' purchase status and quantities in stock units. It then sets up the columns of ZeGridAchats and
' runs one more query per row to fill in the suppliers. RefreshGridVtes sets, row by row, which
' unit-of-measure cells of ZeGridVtes can be edited, formResize places the items from the form
' size, and frmSel_SelectCompleted copies an address chosen in frmSel into the selected rows of
' ZeGridVtes.
Imports System.Text.RegularExpressions
Imports MG2S_ClassLib.Objets
Imports MG2S_SBOClass.SBOTOOLS
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports ADODB
Imports MG2S_SBOClass

Partial Class ModuleAchat_frmAssistantAchat
    Inherits clsSBOForms

    ''' <summary>
    ''' Makes either "Code UM" or the pair "Unité de création" / "Article par unité" editable on
    ''' each row of ZeGridVtes, depending on that row's UgpEntry.
    ''' </summary>
    Private Sub RefreshGridVtes()
        ' Maps each column UniqueID to its 1-based position, because CommonSetting.SetCellEditable
        ' takes 1-based row and column numbers; a column name missing from the grid makes the
        ' lookups below throw.
        Dim dicCols As New Generic.Dictionary(Of String, Integer)
        Dim oCol As SAPbouiCOM.GridColumn
        For i As Integer = 1 To Me.ZeGridVtes.Columns.Count
            oCol = Me.ZeGridVtes.Columns.Item(i - 1)
            dicCols.Add(oCol.UniqueID, i)
        Next

        Dim RowDataIndex As Integer
        For iRow As Integer = 1 To Me.ZeGridVtes.Rows.Count
            ' GetDataTableRowIndex takes the 0-based grid row; a negative result means the grid
            ' row has no data table row, and such rows get all three cells editable.
            RowDataIndex = Me.ZeGridVtes.GetDataTableRowIndex(iRow - 1)
            If RowDataIndex >= 0 Then
                ' UgpEntry -1 locks "Code UM" and opens the two manual unit columns; any other
                ' UgpEntry does the reverse.
                If Me.ZeGridVtes.DataTable.GetValue("UgpEntry", RowDataIndex) = -1 Then
                    Me.ZeGridVtes.CommonSetting.SetCellEditable(iRow, dicCols("Code UM"), False)
                    Me.ZeGridVtes.CommonSetting.SetCellEditable(iRow, dicCols("Unité de création"), True)
                    Me.ZeGridVtes.CommonSetting.SetCellEditable(iRow, dicCols("Article par unité"), True)
                Else
                    Me.ZeGridVtes.CommonSetting.SetCellEditable(iRow, dicCols("Code UM"), True)
                    Me.ZeGridVtes.CommonSetting.SetCellEditable(iRow, dicCols("Unité de création"), False)
                    Me.ZeGridVtes.CommonSetting.SetCellEditable(iRow, dicCols("Article par unité"), False)
                End If
            Else
                Me.ZeGridVtes.CommonSetting.SetCellEditable(iRow, dicCols("Code UM"), True)
                Me.ZeGridVtes.CommonSetting.SetCellEditable(iRow, dicCols("Unité de création"), True)
                Me.ZeGridVtes.CommonSetting.SetCellEditable(iRow, dicCols("Article par unité"), True)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Loads the purchasable lines of the parent sales document into DtAchat, configures the
    ''' ZeGridAchats columns, then fills "Fournisseurs" row by row; pOrderBy names a result column
    ''' to sort on, and the default is "Ligne".
    ''' </summary>
    Private Sub LoadArticle(Optional ByVal pOrderBy As String = Nothing)
        Try
            Dim QryStr As String
            ' Type "23" reads quotation lines from OQUT/QUT1, where a matching @MG2S_DVTC_LACHL
            ' row overrides item, description, quantity and NumPerMsr; any other type reads ORDR
            ' lines through MG2S_DVTC_vwAchatLiesCommande for ParentDocEntry.
            If ParentDocType = "23" Then
                ' Quantities are converted to stock units by multiplying by NumPerMsr when
                ' UseBaseUn is 'N', so 3 units with NumPerMsr 12 give 36. An override row forces
                ' 'N' so its NumPerMsr applies. Statut is 'Commande' when linked ObjType 22 rows
                ' carry quantity, otherwise 'Appel d''offre' when other linked rows do, otherwise
                ' 'Aucun'. The purchase quantity follows the same precedence. Only items with
                ' PrchseItem = 'Y' are kept.
                QryStr = "SELECT CASE WHEN SUM(CASE WHEN Achat.""ObjType"" = 22 THEN coalesce(Achat.""Quantity"", 0) ELSE 0 END) > 0 THEN 'Commande' ELSE " & vbCrLf &
"CASE WHEN SUM(CASE WHEN Achat.""ObjType"" <> 22 THEN coalesce(Achat.""Quantity"", 0) ELSE 0 END) > 0 THEN 'Appel d''offre' ELSE 'Aucun' END END AS ""Statut"",  T0.""VisOrder""+1 As ""Ligne"" , " & vbCrLf &
"CAST('' AS nvarchar(4000)) AS ""Fournisseurs"", T0.""U_MG2S_IDLine"" AS ""LineNum"", T0.""ItemCode"" AS ""Article"", T0.""Dscription"" AS ""Désignation"", " & vbCrLf &
"(T0.""Quantity"" * CASE WHEN coalesce(T0.""UseBaseUn"", 'Y') = 'N' THEN T0.""NumPerMsr"" ELSE 1 END) AS ""Qte en vente (U. stock)"", " & vbCrLf &
"CASE WHEN SUM( CASE WHEN Achat.""ObjType"" = 22 THEN (coalesce(Achat.""Quantity"", 0) * ( CASE WHEN coalesce(Achat.""UseBaseUn"", 'Y') = 'N' THEN Achat.""NumPerMsr"" ELSE 1 END)) END) > 0 THEN " &
"SUM( CASE WHEN Achat.""ObjType"" = 22 THEN (coalesce(Achat.""Quantity"", 0) * ( CASE WHEN coalesce(Achat.""UseBaseUn"", 'Y') = 'N' THEN Achat.""NumPerMsr"" ELSE 1 END)) END) ELSE SUM( CASE WHEN Achat.""ObjType"" <> 22 THEN (coalesce(Achat.""Quantity"", 0) * ( CASE WHEN coalesce(Achat.""UseBaseUn"", 'Y') = 'N' THEN Achat.""NumPerMsr"" ELSE 1 END)) END) END AS ""Qte en achat (U. stock)"", " & vbCrLf &
"'N' AS ""Créer Achat"", T0.""LineStatus"" AS ""Statut ligne"" " & vbCrLf &
"FROM (SELECT T0.""DocNum"", T0.""DocEntry"", Min(T1.""VisOrder"") ""VisOrder"", coalesce(T2.""U_MG2S_IDLine"", T1.""U_MG2S_IDLine"") AS ""U_MG2S_IDLine"", " & vbCrLf &
"coalesce(T2.""U_ItemCode"", T1.""ItemCode"") AS ""ItemCode"", T1.""WhsCode"", coalesce(T2.""U_Dscription"", T1.""Dscription"") AS ""Dscription"", " & vbCrLf &
"SUM(coalesce(T2.""U_Quantity"", T1.""Quantity"")) AS ""Quantity"", T1.""LineStatus"", CASE WHEN T2.""Code"" IS NULL THEN T1.""UseBaseUn"" ELSE 'N' END AS ""UseBaseUn"", " & vbCrLf &
"coalesce(T2.""U_NumPerMsr"", T1.""NumPerMsr"") AS ""NumPerMsr"" " & vbCrLf &
"FROM OQUT T0 " & vbCrLf &
"INNER JOIN QUT1 T1 ON T0.""DocEntry"" = T1.""DocEntry"" " & vbCrLf &
"LEFT OUTER JOIN ""@MG2S_DVTC_LACHL"" T2 ON T2.""U_DocEntry"" = T1.""DocEntry"" AND T2.""U_BaseLineNum"" = T1.U_MG2S_DVTC_IDLAL " & vbCrLf &
"where T0.""DocNum""='" & Replace(ParentDocNum, "'", "''") & "' " & vbCrLf &
"GROUP BY T0.""DocNum"", T0.""DocEntry"", coalesce(T2.""U_MG2S_IDLine"", T1.""U_MG2S_IDLine""), coalesce(T2.""U_ItemCode"", T1.""ItemCode""), T1.""WhsCode"", coalesce(T2.""U_Dscription"", T1.""Dscription""), T1.""LineStatus""," & vbCrLf &
"CASE WHEN T2.""Code"" IS NULL THEN T1.""UseBaseUn"" ELSE 'N' END, coalesce(T2.""U_NumPerMsr"", T1.""NumPerMsr"")) AS T0 " & vbCrLf &
"INNER JOIN OITM T2 ON T0.""ItemCode"" = T2.""ItemCode"" AND T2.""PrchseItem"" = 'Y' " & vbCrLf &
"LEFT OUTER JOIN ""MG2S_DVTC_vwACHATS""(0,'') Achat On Achat.""Vte""= T0.""U_MG2S_IDLine"" and T0.""WhsCode""=Achat.""WhsCode"" and T0.""ItemCode""=Achat.""ItemCode"" " & vbCrLf &
"Group by T0.""VisOrder"" ,T0.""U_MG2S_IDLine"" ,T0.""ItemCode"",T0.""Quantity"", T0.""Dscription"", T0.""LineStatus"",T0.""UseBaseUn"",T0.""NumPerMsr"" "
            Else
                ' Returns the same column names and order as the quotation branch, so the column
                ' setup below applies to both; "Ligne" is the smallest visible order plus one.
                QryStr = "SELECT case When Sum(case when Achat.""ObjType""=22 then coalesce(Achat.""Quantity"",0) else 0 end ) >0 then 'Commande' else  " & vbCrLf &
"case When Sum(case when Achat.""ObjType""<>22 then coalesce(Achat.""Quantity"",0) else 0 end ) >0 then 'Appel d''offre' else 'Aucun' end end as ""Statut"", T0.""VisOrder""+1 As ""Ligne"",cast('' as nvarchar(4000)) ""Fournisseurs"", " & vbCrLf &
"T0.""U_MG2S_IDLine"" as ""LineNum"",  " & vbCrLf &
"T0.""ItemCode"" as ""Article"", T0.""Dscription"" as ""Désignation"",  " & vbCrLf &
"T0.""Quantity"" * case when coalesce(T0.""UseBaseUn"",'Y') ='N' then T0.""NumPerMsr"" else 1 end  as ""Qte en vente (U. stock)"",  " & vbCrLf &
"case When Sum(case when Achat.""ObjType""=22 then  (coalesce(Achat.""Quantity"",0)*(case when coalesce(Achat.""UseBaseUn"",'Y') ='N' then Achat.""NumPerMsr"" else 1 end))end) >0 then Sum(case when Achat.""ObjType""=22 then  (coalesce(Achat.""Quantity"",0)*(case when coalesce(Achat.""UseBaseUn"",'Y') ='N' then Achat.""NumPerMsr"" else 1 end))end) else Sum(case when Achat.""ObjType""<>22 then  (coalesce(Achat.""Quantity"",0)*(case when coalesce(Achat.""UseBaseUn"",'Y') ='N' then Achat.""NumPerMsr"" else 1 end))end) end as  ""Qte en achat (U. stock)"",  " & vbCrLf &
"'N' as ""Créer Achat"" , T0.""LineStatus"" as ""Statut ligne"" " & vbCrLf &
"FROM ( " & vbCrLf &
"Select T1.""ObjType"",  T0.""DocNum"",  Min(T1.""DocVisOrder"") ""VisOrder"", T1.""U_MG2S_IDLine"" ,T1.""ItemCode"",T1.""WhsCode"", T1.""Dscription"",Sum(T1.""Quantity"") ""Quantity"", T1.""LineStatus"",T1.""UseBaseUn"",T1.""NumPerMsr""    " & vbCrLf &
"from ORDR T0     " & vbCrLf &
"INNER JOIN ""MG2S_DVTC_vwAchatLiesCommande"" (" & ParentDocEntry & ")T1  ON T1.""DocEntry""=T0.""DocEntry"" " & vbCrLf &
"where T0.""DocNum""='" & Replace(ParentDocNum, "'", "''") & "' " & vbCrLf &
"group by T1.""ObjType"",T0.""DocNum"",T1.""U_MG2S_IDLine"",T1.""ItemCode"",T1.""WhsCode"", T1.""Dscription"", T1.""LineStatus"",T1.""UseBaseUn"",T1.""NumPerMsr"" " & vbCrLf &
")T0 " & vbCrLf &
"INNER JOIN OITM T2 ON T0.""ItemCode""= T2.""ItemCode"" and T2.""PrchseItem""='Y' " & vbCrLf &
"Left Join ""MG2S_DVTC_vwACHATS""(0,'') Achat On Achat.""Vte""= T0.""U_MG2S_IDLine"" and T0.""WhsCode""=Achat.""WhsCode"" and T0.""ItemCode""=Achat.""ItemCode"" " & vbCrLf &
"Group by T0.""VisOrder"" ,T0.""U_MG2S_IDLine"" ,T0.""ItemCode"",T0.""Quantity"", T0.""Dscription"",  T0.""LineStatus"",T0.""UseBaseUn"",T0.""NumPerMsr""    "
            End If

            ' pOrderBy is wrapped in double quotes, so it must match a result column alias
            ' exactly, such as "Article".
            DtAchat.ExecuteQuery(QryStr + IIf(pOrderBy IsNot Nothing, " order by """ & pOrderBy & """", " order by ""Ligne"""))

            ' Every column is read-only except "Créer Achat", which becomes a checkbox. "LineNum"
            ' is hidden but still read below to look up suppliers.
            For Each oCol As SAPbouiCOM.GridColumn In ZeGridAchats.Columns
                oCol.Editable = False
                If oCol.UniqueID = "Article" Then
                    CType(ZeGridAchats.Columns.Item(oCol.UniqueID), SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbobsCOM.BoObjectTypes.oItems
                End If
                If oCol.UniqueID = "LineNum" Then
                    oCol.Visible = False
                End If
                If oCol.UniqueID = "Créer Achat" Then
                    oCol.Editable = True
                    ZeGridAchats.Columns.Item(oCol.UniqueID).Type = BoGridColumnType.gct_CheckBox
                End If
                If oCol.UniqueID = "Statut ligne" Then
                    ZeGridAchats.Columns.Item(oCol.UniqueID).Type = BoGridColumnType.gct_ComboBox
                    CType(ZeGridAchats.Columns.Item(oCol.UniqueID), ComboBoxColumn).DisplayType = BoComboDisplayType.cdt_Description
                    CType(ZeGridAchats.Columns.Item(oCol.UniqueID), ComboBoxColumn).ValidValues.Add("C", "Cloturée")
                    CType(ZeGridAchats.Columns.Item(oCol.UniqueID), ComboBoxColumn).ValidValues.Add("O", "En cours")
                End If
            Next

            ' One recordset is reused for the per-row supplier queries.
            Dim oRsCal As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            For i As Integer = 0 To ZeGridAchats.DataTable.Rows.Count - 1
                ' Grouping on CardName gives each supplier linked to this row's LineNum only once;
                ' the value is read by position, so the "Code F." alias has no effect.
                QryStr = "Select ""CardName"" as ""Code F."" from ""MG2S_DVTC_vwACHATS""(0,'" & StrClean(ZeGridAchats.DataTable.GetValue("LineNum", i)) & "') ""Achat"" "

                QryStr &= "group by ""CardName"" "

                oRsCal.DoQuery(QryStr)

                ' Names are joined with " ; ", so suppliers A and B give "A ; B", and a row with
                ' no linked purchase gets an empty string.
                Dim Fourn As String = ""
                While Not oRsCal.EoF
                    If Fourn <> "" Then Fourn &= " ; "
                    Fourn &= oRsCal.Fields.Item(0).Value.ToString
                    oRsCal.MoveNext()
                End While

                ZeGridAchats.DataTable.SetValue("Fournisseurs", i, Fourn)
            Next
        Catch ex As Exception
            ' Any failure in the query or in the column setup stops the load and is shown on the
            ' status bar with the method name; rows already filled stay as they are.
            SBOTools.SetStatusBarMessage("Assistant d'achat : LoadArticle : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try

    End Sub

    ''' <summary>
    ''' Sizes the two purchase grids, the sales lines item and the footer buttons from the form's
    ''' current size.
    ''' </summary>
    Public Sub formResize()
        ' FormWidth holds the larger of the client and maximum heights, and FormHeight holds the
        ' larger of the widths; they are used that way throughout.
        Dim FormWidth As Integer = Max(SBOForm.ClientHeight, SBOForm.MaxHeight), FormHeight As Integer = Max(SBOForm.ClientWidth, SBOForm.MaxWidth)
        Dim StartGridHeight As Integer
        Dim EndGridHeight As Integer

        Dim Piedheight As Integer

        Dim GridAchatHeight As Integer
        Dim GridVenteHeight As Integer

        StartGridHeight = SBOForm.Items.Item("ZeGridAch").Top
        ' Piedheight is the top of the footer row: 15 above item "2" placed flush with the bottom.
        Piedheight = FormWidth - SBOForm.Items.Item("2").Height - 15

        ' The space between the first grid's top and the footer, less 50, is split evenly: with
        ' Piedheight 600 and top 100, each grid is 225 high, EndGridHeight is 340 and ZeGridAchD
        ' starts at 360.
        GridVenteHeight = (Piedheight - StartGridHeight - 50) / 2

        EndGridHeight = StartGridHeight + GridVenteHeight + 15

        ' Freezing stops the form from repainting between the many moves below; it is released at
        ' the end.
        SBOForm.Freeze(True)

        SBOForm.Items.Item("ZeGridAch").Height = GridVenteHeight
        SBOForm.Items.Item("ZeGridAchD").Height = GridVenteHeight
        ' Width minus twice the left offset leaves the same margin on both sides.
        SBOForm.Items.Item("ZeGridAch").Width = FormHeight - (SBOForm.Items.Item("ZeGridAch").Left * 2)
        SBOForm.Items.Item("ZeGridAchD").Width = FormHeight - (SBOForm.Items.Item("ZeGridAchD").Left * 2)

        SBOForm.Items.Item("ZeGridAchD").Top = EndGridHeight + 20

        ' Items "27" and "26" sit in the 20-pixel gap between the two grids.
        SBOForm.Items.Item("27").Top = EndGridHeight
        SBOForm.Items.Item("26").Top = EndGridHeight

        SBOForm.Items.Item("ZeLinesVte").Width = FormHeight - (SBOForm.Items.Item("ZeLinesVte").Left * 2)
        ' This reduces to Piedheight minus the item's top minus 10, so it ends just above the
        ' footer.
        SBOForm.Items.Item("ZeLinesVte").Height = FormWidth - SBOForm.Items.Item("ZeLinesVte").Top - (FormWidth - Piedheight) - 10

        SBOForm.Items.Item("bUpdateF").Top = Piedheight
        SBOForm.Items.Item("bUpdateL").Top = Piedheight
        SBOForm.Items.Item("bUpdateS").Top = Piedheight
        SBOForm.Items.Item("bAddToApp").Top = Piedheight
        SBOForm.Items.Item("bAddToCde").Top = Piedheight

        SBOForm.Items.Item("2").Top = Piedheight
        SBOForm.Items.Item("bPrecedent").Top = Piedheight
        SBOForm.Items.Item("bSuivant").Top = Piedheight

        ' Right-aligns "2" 20 from the edge, then places bSuivant and bPrecedent to its left with
        ' 10 between each.
        SBOForm.Items.Item("2").Left = FormHeight - SBOForm.Items.Item("2").Width - 20
        SBOForm.Items.Item("bSuivant").Left = FormHeight - SBOForm.Items.Item("2").Width - 20 - SBOForm.Items.Item("bSuivant").Width - 10
        SBOForm.Items.Item("bPrecedent").Left = FormHeight - SBOForm.Items.Item("2").Width - 20 - SBOForm.Items.Item("bPrecedent").Width - 10 - SBOForm.Items.Item("bSuivant").Width - 10

        SBOForm.Freeze(False)
    End Sub


    ''' <summary>
    ''' Handles the selection form's result by writing the single chosen delivery address into every
    ''' selected sales row.
    ''' </summary>
    Private Sub frmSel_SelectCompleted(ByVal ParentFormUid As String, ByVal Colselected As Collection) Handles frmSel.SelectCompleted
        Try
            ' Acts only on events meant for this form and when exactly one value was chosen.
            If (Me.FormUID = ParentFormUid) And (Colselected.Count = 1) Then
                Dim ItemShow As Boolean
                Dim LiginesLieesLiv As New Collection
                For i As Integer = 0 To ZeGridVtes.Rows.SelectedRows.Count - 1
                    ' Only leaf rows are kept, so group header rows in the selection get no
                    ' address; the indices kept are data table rows, not grid rows.
                    If ZeGridVtes.Rows.IsLeaf(ZeGridVtes.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)) Then
                        LiginesLieesLiv.Add(ZeGridVtes.GetDataTableRowIndex(ZeGridVtes.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                    End If
                Next

                Dim LineNum As Integer
                ' VB Collection indices start at 1, so this is the only chosen value.
                Dim AdresseLiv As String = Colselected.Item(1)

                For Each LineNum In LiginesLieesLiv
                    ZeGridVtes.DataTable.SetValue("Adresse Livraison", LineNum, AdresseLiv)
                Next

                ' Setting the WithEvents field to Nothing unhooks this handler from the finished
                ' selection form.
                frmSel = Nothing
            End If
        Catch e As Exception
            SBOTools.SetStatusBarMessage("Assistant d'achat : frmSel_SelectCompleted : " & e.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

End Class
