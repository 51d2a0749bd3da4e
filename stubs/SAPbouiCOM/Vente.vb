' Stand-in additions (SAPbouiCOM, UI API) for 006's free-goods window (ModuleVente_frmGratuits): a person's
' choice in the choose-from-list of a grid cell.
Namespace SAPbouiCOM
    Partial Public Class EditTextColumn
        ''' <summary>Stand-in only: what a person's choice in the cell's choose-from-list (ChooseFromListUID) does:
        ''' et_CHOOSE_FROM_LIST before action (may be refused), then after action with SelectedObjects, the rows of
        ''' the list's object (2: business partners, OCRD; 4: items, OITM) whose ChooseFromListAlias field holds one
        ''' of the keys chosen; no key: the list cancelled, SelectedObjects Nothing.</summary>
        Public Sub ChooseFromList(ByVal RowIndex As Integer, ParamArray Keys As String())
            Dim f As Form = Grid.Item.Form
            If Not Grid.Item.Enabled OrElse Not Grid.Item.OnPane OrElse Not Editable Then Throw New Runtime.InteropServices.COMException("Grid - Cell not editable [" & UniqueID & "]", -1)
            Dim cfl As ChooseFromList = f.ChooseFromLists.Item(ChooseFromListUID)
            Dim table As String = If(cfl.ObjectType = "2", "OCRD", If(cfl.ObjectType = "4", "OITM", ""))
            If table = "" Then Throw New Runtime.InteropServices.COMException("ChooseFromList - Object type not handled [" & cfl.ObjectType & "]", -1)
            Dim ev = Function(before As Boolean) New ChooseFromListEvent With {.FormUID = f.UniqueID, .FormTypeEx = f.TypeEx, .FormType = f.Type,
                .FormMode = f.Mode, .ItemUID = Grid.Item.UniqueID, .ColUID = UniqueID, .Row = RowIndex, .EventType = BoEventTypes.et_CHOOSE_FROM_LIST,
                .BeforeAction = before, .ActionSuccess = Not before, .ChooseFromListUID = cfl.UniqueID}
            If Not f.App.RaiseItemEvent(ev(True)) Then Return
            Dim marks As New List(Of String)
            For i As Integer = 0 To Keys.Length - 1
                marks.Add("@p" & i)
            Next
            Dim after As ChooseFromListEvent = ev(False)
            If Keys.Length > 0 Then
                Dim rs As SAPbobsCOM.Recordset = f.App.Company.GetDICompany().GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                rs.DoQuery("SELECT * FROM """ & table & """ WHERE """ & ChooseFromListAlias & """ IN (" & String.Join(", ", marks) & ")", Keys)
                after.SelectedObjects = New DataTable(f, cfl.UniqueID)
                after.SelectedObjects.Load(rs)
            End If
            f.App.RaiseItemEvent(after)
        End Sub
    End Class
End Namespace
