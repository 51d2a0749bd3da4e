Imports MG2S_ClassLib
Imports MG2S_ClassLib.Objets
Imports MG2S_SBOClass.SBOTools

Partial Public Class clsUpdateLinesDocs

    ''' <summary>
    ''' Shared by every instance and never reset, so each LoadDatas call in the process gets a new
    ''' form number.
    ''' </summary>
    Private Shared FormCount As Integer = 0

#Region "Chargement du formulaire (LoadDatas)"

    ''' <summary>
    ''' Opens SYMETIX_frmupdl for the document shown in the form pFormUID: the user data sources that
    ''' SaveDatas reads, the document number, and grid 5 with the document lines (LineNum) and one
    ''' editable column per rule of the form type, named by the rule's Code, holding the line's
    ''' current value.
    ''' </summary>
    Private Sub LoadDatas(pFormUID As String)
        Dim fParent As SAPbouiCOM.Form = sboforms.Item(pFormUID)
        Dim ParentTyp As String = fParent.TypeEx
        ' Stays unassigned only in the Case Else branch, which exits before the table code is
        ' used.
        Dim UpdDocTable As String

        ' Table code of the document (header O+code, lines code+1), from the form types of U_FormType.
        Select Case ParentTyp
            Case "149" : UpdDocTable = "QUT"
            Case "139" : UpdDocTable = "RDR"
            Case "140" : UpdDocTable = "DLN"
            Case "180" : UpdDocTable = "RDN"
            Case "133", "60091" : UpdDocTable = "INV"
            Case "179" : UpdDocTable = "RIN"
            Case "65308", "65300" : UpdDocTable = "DPI"
            Case "540000988" : UpdDocTable = "PQT"
            Case "142" : UpdDocTable = "POR"
            Case "143" : UpdDocTable = "PDN"
            Case "182" : UpdDocTable = "RPD"
            Case "141", "60092" : UpdDocTable = "PCH"
            Case "181" : UpdDocTable = "RPC"
            Case "65309", "65301" : UpdDocTable = "DPO"
            Case "940" : UpdDocTable = "WTR"
            Case "721" : UpdDocTable = "IGN"
            Case "720" : UpdDocTable = "IGE"
            Case Else
                sboapp.MessageBox("Type de document non géré : " & ParentTyp, 1, "Ok")
                Exit Sub
        End Select

        ' Item 8 of the parent form holds the document number; CLng throws on an empty or
        ' non-numeric value instead of the query returning no row.
        Dim DocNum As String = fParent.Items.Item("8").Specific.Value.ToString
        Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Example: a sales order form (139) showing number 12 gives Select "DocEntry" from "ORDR"
        ' where "DocNum"=12.
        rs.DoQuery("Select ""DocEntry"" from ""O" & UpdDocTable & """ where ""DocNum""=" & CLng(DocNum).ToString)
        If rs.EoF Then
            sboapp.MessageBox("Document introuvable", 1, "Ok")
            Exit Sub
        End If
        Dim DocKey As Integer = CInt(rs.Fields.Item(0).Value)

        ' Rule columns, keyed by the rule's Code (the grid column name read by SaveDatas): the line
        ' column, its title and whether closed lines may be changed. The same two rule sets as SaveDatas.
        Dim ColSQL As New Generic.Dictionary(Of String, String)
        Dim ColTitle As New Generic.Dictionary(Of String, String)
        Dim ColClosedLine As New Generic.Dictionary(Of String, Boolean)
        ' First rule set: rules with no DI property name, whose U_SQL_FieldName matches, ignoring
        ' case, a user field of INV1 in CUFD; a rule with no such field is dropped by the inner
        ' join. The form type is filtered in the loop, not in SQL.
        rs.DoQuery("Select T1.""Code"", T1.""U_FormType"", T1.""U_FieldDescr"", T1.""U_UPDZU_CLOSEDLINE"", T2.""AliasID"", T2.""Descr"" from ""@SYMETIX_DIMAJ_DOCL"" T1 inner join CUFD T2 on UPPER(T1.""U_SQL_FieldName"") = UPPER(T2.""AliasID"") and ""TableID""='INV1' where COALESCE(T1.""U_DI_PropName"",'')='' ")
        Do Until rs.EoF
            If rs.Fields.Item(1).Value.ToString = ParentTyp Then
                ColSQL.Add(rs.Fields.Item(0).Value.ToString, "T0.""U_" & rs.Fields.Item(4).Value.ToString & """")
                ' The grid title is U_FieldDescr, or the user field's CUFD description when that
                ' is empty.
                ColTitle.Add(rs.Fields.Item(0).Value.ToString, If(rs.Fields.Item(2).Value.ToString <> "", rs.Fields.Item(2).Value.ToString, rs.Fields.Item(5).Value.ToString))
                ' Any value other than N, empty included, lets closed lines be changed.
                ColClosedLine.Add(rs.Fields.Item(0).Value.ToString, rs.Fields.Item(3).Value.ToString <> "N")
            End If
            rs.MoveNext()
        Loop
        ' Second rule set: rules with a DI property name. The two WHERE clauses are complementary,
        ' so a rule row falls in only one set.
        rs.DoQuery("Select T1.""Code"", T1.""U_FormType"", T1.""U_FieldDescr"", T1.""U_UPDZU_CLOSEDLINE"", T1.""U_SQL_FieldName"", T1.""U_DI_PropName"" from ""@SYMETIX_DIMAJ_DOCL"" T1 where COALESCE(T1.""U_DI_PropName"",'')<>'' ")
        Do Until rs.EoF
            If rs.Fields.Item(1).Value.ToString = ParentTyp Then
                ' Here U_SQL_FieldName is used as the column name as it stands, with no U_ prefix,
                ' and the title falls back to U_DI_PropName.
                ColSQL.Add(rs.Fields.Item(0).Value.ToString, "T0.""" & rs.Fields.Item(4).Value.ToString & """")
                ColTitle.Add(rs.Fields.Item(0).Value.ToString, If(rs.Fields.Item(2).Value.ToString <> "", rs.Fields.Item(2).Value.ToString, rs.Fields.Item(5).Value.ToString))
                ColClosedLine.Add(rs.Fields.Item(0).Value.ToString, rs.Fields.Item(3).Value.ToString <> "N")
            End If
            rs.MoveNext()
        Loop

        Dim oXML As New Xml.XmlDocument
        oXML.Load(AppPath(True) & "SYMETIX_frmupdl.srf")
        ' One form per call: SYMETIX_frmupdl1, SYMETIX_frmupdl2...
        FormCount += 1
        oXML.SelectSingleNode("/Application/forms/action/form/@uid").Value = "SYMETIX_frmupdl" & FormCount.ToString
        Dim oForm As SAPbouiCOM.Form = LoadFormWithSettings(My.Application.Info.ProductName, oXML, "")
        ' Freeze is released in Finally even if filling the grid throws, and the form is made
        ' visible only after it.
        oForm.Freeze(True)
        Try
            With oForm.DataSources.UserDataSources
                .Item("TableName").ValueEx = UpdDocTable
                .Item("ParentTyp").ValueEx = ParentTyp
                .Item("ParentUID").ValueEx = pFormUID
                ' Only sales orders (RDR) are flagged Y here.
                .Item("UseDIAPI").ValueEx = If(UpdDocTable = "RDR", "Y", "N")
                ' Both check boxes come from settings keyed by the product name plus
                ' "-UpdDocLines" and by the table code, N when none is saved.
                .Item("chTarget").ValueEx = LocalGetSetting(My.Application.Info.ProductName & "-UpdDocLines", UpdDocTable, "UpdateTarget", "N")
                .Item("chBases").ValueEx = LocalGetSetting(My.Application.Info.ProductName & "-UpdDocLines", UpdDocTable, "UpdateBase", "N")
            End With
            oForm.Items.Item("tDocNum").Specific.String = DocNum

            ' LineStatus is selected for the closed-line check below. Example: rule REM on form
            ' 139 with field Remarque adds , T0."U_Remarque" as "REM" from "RDR1" T0 where
            ' T0."DocEntry"=<key> order by T0."VisOrder".
            Dim sSQL As String = "Select T0.""LineNum"", T0.""LineStatus"", T0.""ItemCode"", T0.""Dscription"""
            For Each ColKey As String In ColSQL.Keys
                sSQL &= ", " & ColSQL(ColKey) & " as """ & ColKey & """"
            Next
            sSQL &= " from """ & UpdDocTable & "1"" T0 where T0.""DocEntry""=" & DocKey.ToString & " order by T0.""VisOrder"""

            Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("5").Specific
            oGrid.DataTable = oForm.DataSources.DataTables.Add("DT_LINES")
            oGrid.DataTable.ExecuteQuery(sSQL)
            ' The grid column UniqueIDs are the SQL aliases, so only rule columns become editable;
            ' LineNum, LineStatus, ItemCode and Dscription stay read-only.
            For i As Integer = 0 To oGrid.Columns.Count - 1
                Dim ColKey As String = oGrid.Columns.Item(i).UniqueID
                oGrid.Columns.Item(i).Editable = ColSQL.ContainsKey(ColKey)
                If ColSQL.ContainsKey(ColKey) Then
                    oGrid.Columns.Item(i).TitleObject.Caption = ColTitle(ColKey)
                    ' Closed lines stay read-only for the rules that do not allow them (U_UPDZU_CLOSEDLINE = N).
                    If Not ColClosedLine(ColKey) Then
                        For r As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                            ' SetCellEditable takes 1-based row and column numbers, hence r + 1
                            ' and i + 1 for the 0-based loop indexes.
                            If oGrid.DataTable.GetValue("LineStatus", r).ToString = "C" Then oGrid.CommonSetting.SetCellEditable(r + 1, i + 1, False)
                        Next
                    End If
                End If
            Next

            ' The form opens in OK mode, as unchanged, once the grid has been filled.
            oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        Finally
            oForm.Freeze(False)
        End Try
        oForm.Visible = True
    End Sub

#End Region

End Class
