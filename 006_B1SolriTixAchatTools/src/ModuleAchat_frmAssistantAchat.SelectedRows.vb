' Keeps the grid rows and the form's header fields in step. LoadSelectedRows gathers the delivery
' date, validation date and group of the selected leaf rows into the header, collapsing differing
' values. SaveSelectedRows writes the header back to the selected leaf rows, or to every leaf row
' when nothing is selected. Both use 1900-01-01 as "no value yet" and 1950-01-01 as "values
' differ", and only dates after 1950 are displayed or written, so a blank or mixed field leaves
' row dates untouched. UpdateQtyAndPrice separately rescales one row's price and quantity when its
' items-per-unit changes.
Imports B1_SolriTix_BaseRefLib
Imports B1_SolriTix_BaseRefLib.clsModuleMethode

Partial Public Class ModuleAchat_frmAssistantAchat
    Inherits clsSBOForms

#Region " Deleared Variables "

#End Region

#Region " CFL "
#End Region

#Region " CHOOSE FROM LIST "
#End Region

#Region " ITEM EVENT "
#End Region

#Region " MENU EVENT "

#End Region

#Region "Client Side Event"
#End Region

#Region " Fonctions & Functions & Methods"


    ''' <summary>
    ''' Converts a row from the items-per-unit held in SvgNumPerMsr to the value now in "Article par
    ''' unité". Price scales up and quantity scales down by the same ratio, so the total item count
    ''' stays the same. Example: price 10, quantity 12, old 1, new 6 gives price 60 and quantity 2.
    ''' </summary>
    Private Sub UpdateQtyAndPrice(ByVal dtrow As Integer)
        Dim UdmBs As Double
        Dim Qty, Price, SvgNumPerMsr As Double

        Price = ZeGridVtes.DataTable.GetValue("Prix", dtrow)
        Qty = ZeGridVtes.DataTable.GetValue("Quantite à créer", dtrow)
        SvgNumPerMsr = ZeGridVtes.DataTable.GetValue("SvgNumPerMsr", dtrow)
        UdmBs = ZeGridVtes.DataTable.GetValue("Article par unité", dtrow)

        ZeGridVtes.DataTable.SetValue("Prix", dtrow, Price / SvgNumPerMsr * UdmBs)
        ZeGridVtes.DataTable.SetValue("Quantite à créer", dtrow, Qty * SvgNumPerMsr / UdmBs)
        ' Must follow both SetValue calls above, which read the old base; storing the new base
        ' lets a later call start from it.
        ZeGridVtes.DataTable.SetValue("SvgNumPerMsr", dtrow, UdmBs)

    End Sub

    ''' <summary>
    ''' Sauvegarde des lignes sélectionnées
    ''' avec en plus les infos de planif
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveSelectedRows()
        Dim oSBObob As SAPbobsCOM.SBObob = clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Dim LivDate, ValDate As Date
        Dim GrpToSave As String
        ' An empty field maps to 1900-01-01, which fails the after-1950 test below, so each row
        ' keeps its own date.
        If SBOForm.Items.Item("tLivDate").Specific.String <> "" Then
            LivDate = oSBObob.Format_StringToDate(SBOForm.Items.Item("tLivDate").Specific.String).Fields.Item(0).Value
        Else
            LivDate = New Date(1900, 1, 1)
        End If
        If SBOForm.Items.Item("tValDate").Specific.String <> "" Then
            ValDate = oSBObob.Format_StringToDate(SBOForm.Items.Item("tValDate").Specific.String).Fields.Item(0).Value
        Else
            ValDate = New Date(1900, 1, 1)
        End If


        ' With LinkGrp not "Y" the group is empty and is still written, clearing each target row's
        ' group. "Multiple", set by LoadSelectedRows for mixed selections, is skipped below.
        GrpToSave = IIf(SBOForm.DataSources.UserDataSources.Item("LinkGrp").ValueEx = "Y", SBOForm.Items.Item("tGroupe").Specific.String, "")
        Dim i, t, tr As Integer

        ' SelectedRows gives grid row positions, which GetDataTableRowIndex maps to DataTable
        ' indexes. Non-leaf rows are skipped so that only data rows change.
        If ZeGridVtes.Rows.SelectedRows.Count > 0 Then
            For i = 0 To ZeGridVtes.Rows.SelectedRows.Count - 1
                If ZeGridVtes.Rows.IsLeaf(ZeGridVtes.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)) Then
                    t = ZeGridVtes.GetDataTableRowIndex(ZeGridVtes.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))
                    If LivDate > New Date(1950, 1, 1) Then ZeGridVtes.DataTable.SetValue("Livraison", t, LivDate)
                    If ValDate > New Date(1950, 1, 1) Then ZeGridVtes.DataTable.SetValue("Validation", t, ValDate)
                    If GrpToSave <> "Multiple" Then ZeGridVtes.DataTable.SetValue("Groupe", t, GrpToSave)
                End If
            Next
        Else
            ' With no selection, every leaf row of the grid receives the header values.
            For tr = 0 To ZeGridVtes.Rows.Count - 1
                If ZeGridVtes.Rows.IsLeaf(tr) Then
                    t = ZeGridVtes.GetDataTableRowIndex(tr)
                    If LivDate > New Date(1950, 1, 1) Then ZeGridVtes.DataTable.SetValue("Livraison", t, LivDate)
                    If ValDate > New Date(1950, 1, 1) Then ZeGridVtes.DataTable.SetValue("Validation", t, ValDate)
                    If GrpToSave <> "Multiple" Then ZeGridVtes.DataTable.SetValue("Groupe", t, GrpToSave)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Charge les infos pour les lignes sélectionnées
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadSelectedRows()
        Dim oSBObob As SAPbobsCOM.SBObob = clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Dim CurLivDate, CurValDate As Date
        ' 1900-01-01 means no row seen yet and 1950-01-01 means the selected rows disagree. The
        ' empty string and "Multiple" play the same roles for the group.
        CurLivDate = New Date(1900, 1, 1)
        CurValDate = New Date(1900, 1, 1)
        Dim CurGrp As String = ""
        Dim zeDt As SAPbouiCOM.DataTable = ZeGridVtes.DataTable


        Dim i, subrow As Integer
        Dim zeLivDate, zeValDate As Date
        Dim zeGrp As String
        For i = 0 To ZeGridVtes.Rows.SelectedRows.Count - 1
            If ZeGridVtes.Rows.IsLeaf(ZeGridVtes.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)) Then
                subrow = ZeGridVtes.GetDataTableRowIndex(ZeGridVtes.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))
                zeLivDate = zeDt.GetValue("Livraison", subrow)
                zeValDate = zeDt.GetValue("Validation", subrow)
                zeGrp = zeDt.GetValue("Groupe", subrow)
                'Traitement des valeurs de livraison et validation
                If zeLivDate <> CurLivDate Then
                    If CurLivDate = New Date(1900, 1, 1) Then
                        CurLivDate = zeLivDate
                    Else
                        CurLivDate = New Date(1950, 1, 1)
                    End If
                End If

                If zeValDate <> CurValDate Then
                    If CurValDate = New Date(1900, 1, 1) Then
                        CurValDate = zeValDate
                    Else
                        CurValDate = New Date(1950, 1, 1)
                    End If
                End If

                'Traitement des groupements
                If zeGrp <> CurGrp Then
                    ' An empty group on the first rows is treated as not seen, so "", then "A"
                    ' yields "A"; "A", then "" yields "Multiple".
                    If CurGrp = "" Then
                        CurGrp = zeGrp
                    Else
                        CurGrp = "Multiple"
                    End If
                End If
                ' Once all three values are mixed, later rows cannot change the result, so the
                ' loop stops early.
                If CurValDate = New Date(1950, 1, 1) AndAlso CurLivDate = New Date(1950, 1, 1) AndAlso CurGrp = "Multiple" Then Exit For
            End If
        Next

        ' Both sentinels fail this test, so an empty selection or mixed dates show a blank field.
        If CurLivDate > New Date(1950, 1, 1) Then
            SBOForm.Items.Item("tLivDate").Specific.String = oSBObob.Format_DateToString(CurLivDate).Fields.Item(0).Value
        Else
            SBOForm.Items.Item("tLivDate").Specific.String = ""
        End If
        If CurValDate > New Date(1950, 1, 1) Then
            SBOForm.Items.Item("tValDate").Specific.String = oSBObob.Format_DateToString(CurValDate).Fields.Item(0).Value
        Else
            SBOForm.Items.Item("tValDate").Specific.String = ""
        End If

        SBOForm.DataSources.UserDataSources.Item("Groupe").ValueEx = CurGrp
        ' "Y" only for a single non-empty group, which lets SaveSelectedRows write that group
        ' back.
        SBOForm.DataSources.UserDataSources.Item("LinkGrp").ValueEx = IIf(CurGrp <> "" And CurGrp <> "Multiple", "Y", "N")
        zeDt = Nothing

    End Sub

#End Region

End Class
