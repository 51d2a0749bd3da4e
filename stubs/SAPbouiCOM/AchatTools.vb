' Stand-in for the UI API (SAPbouiCOM) members that 006_B1SolriTixAchatTools calls beyond the stand-in's core:
' combo boxes (items and grid columns) and their valid values. Written from those callers.
Namespace SAPbouiCOM

    ''' <summary>A combo box item; bound to a user data source, its value is the data source's.</summary>
    Partial Public Class ComboBox
        Friend ReadOnly Item As Item
        Private _Value As String = ""
        Private _Alias As String = ""
        Public ReadOnly Property ValidValues As New ValidValues
        Public Property ExpandType As BoExpandType = BoExpandType.et_DescriptionOnly

        Friend Sub New(ByVal pItem As Item)
            Item = pItem
        End Sub

        Friend Sub ApplySpecific(ByVal sp As Xml.XmlElement)
            Dim b As Xml.XmlElement = sp.SelectSingleNode("databind")
            ' The combo binds only when the databind has no table. A combo bound to a DB data
            ' source (table set) keeps its own value here, whereas in the UI API it reads and
            ' writes that table's field.
            If b IsNot Nothing AndAlso Form.Attr(b, "databound") = "1" AndAlso Form.Attr(b, "table") = "" Then _Alias = Form.Attr(b, "alias")
            For Each v As Xml.XmlElement In sp.SelectNodes("ValidValues/action/ValidValue")
                ValidValues.Add(Form.Attr(v, "value"), Form.Attr(v, "description"))
            Next
        End Sub

        Public ReadOnly Property Value As String
            Get
                If _Alias <> "" Then Return Item.Form.DataSources.UserDataSources.Item(_Alias).Value
                Return _Value
            End Get
        End Property

        ''' <summary>The selected valid value, or Nothing.</summary>
        Public ReadOnly Property Selected As ValidValue
            Get
                Return ValidValues.Find(Value)
            End Get
        End Property

        ''' <summary>What a person's choice does: the value (by value, description or index) becomes the combo's
        ''' (and its data source's), then et_COMBO_SELECT is raised before and after.</summary>
        Public Sub [Select](ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            Dim v As ValidValue
            Select Case SearchKey
                Case BoSearchKey.psk_Index : v = ValidValues.Item(CInt(Index))
                Case BoSearchKey.psk_ByDescription : v = ValidValues.List.Find(Function(x) x.Description = CStr(Index))
                Case Else : v = ValidValues.Find(CStr(Index))
            End Select
            If v Is Nothing Then Throw New Runtime.InteropServices.COMException("ComboBox - Invalid value [" & CStr(Index) & "]", -1)
            SetValue(v.Value)
            Item.Form.App.RaiseItemAction(Item.Form, Item.UniqueID, BoEventTypes.et_COMBO_SELECT, -1, "")
        End Sub

        ''' <summary>Selects without events (a value set by code).</summary>
        Public Sub SelectExclusive(ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            Dim v As ValidValue = If(SearchKey = BoSearchKey.psk_Index, ValidValues.Item(CInt(Index)), ValidValues.Find(CStr(Index)))
            If v IsNot Nothing Then SetValue(v.Value)
        End Sub

        Private Sub SetValue(ByVal v As String)
            If _Alias <> "" Then Item.Form.DataSources.UserDataSources.Item(_Alias).Value = v Else _Value = v
        End Sub
    End Class

    Partial Public Class ValidValues
        Friend ReadOnly List As New List(Of ValidValue)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Object) As ValidValue
            If TypeOf Index Is String Then Return Find(CStr(Index))
            Return List(CInt(Index))
        End Function

        Public Function Add(ByVal Value As String, ByVal Description As String) As ValidValue
            If Find(Value) IsNot Nothing Then Throw New Runtime.InteropServices.COMException("ValidValues - Value already exists [" & Value & "]", -1)
            Dim v As New ValidValue(Value, Description)
            List.Add(v)
            Return v
        End Function

        Public Sub Remove(ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            List.Remove(If(SearchKey = BoSearchKey.psk_Index, List(CInt(Index)), Find(CStr(Index))))
        End Sub

        Friend Function Find(ByVal pValue As String) As ValidValue
            Return List.Find(Function(x) x.Value = pValue)
        End Function
    End Class

    Partial Public Class ValidValue
        Public ReadOnly Property Value As String
        Public ReadOnly Property Description As String

        Friend Sub New(ByVal pValue As String, ByVal pDescription As String)
            _Value = pValue
            _Description = pDescription
        End Sub
    End Class

    ''' <summary>A grid column shown as a combo box of valid values.</summary>
    Partial Public Class ComboBoxColumn
        Inherits GridColumn
        Public ReadOnly Property ValidValues As New ValidValues
        Public Property DisplayType As BoComboDisplayType = BoComboDisplayType.cdt_Value
        Public Property ExpandType As BoExpandType = BoExpandType.et_DescriptionOnly

        Friend Sub New(ByVal g As Grid, ByVal uid As String)
            MyBase.New(g, uid)
        End Sub
    End Class


    Partial Public Class Form
        Private _ChooseFromLists As ChooseFromListCollection
        Private ReadOnly _DisabledMenus As New List(Of String)
        Public Property ActiveItem As String = ""
        Public Property MaxWidth As Integer = 0
        Public Property MaxHeight As Integer = 0
        Public ReadOnly Property Settings As New FormSettings

        Public ReadOnly Property ChooseFromLists As ChooseFromListCollection
            Get
                If _ChooseFromLists Is Nothing Then _ChooseFromLists = New ChooseFromListCollection
                Return _ChooseFromLists
            End Get
        End Property

        ''' <summary>Enables or disables one of the client's menu entries while this form is active.</summary>
        Public Sub EnableMenu(ByVal MenuUID As String, ByVal EnableFlag As Boolean)
            _DisabledMenus.Remove(MenuUID)
            If Not EnableFlag Then _DisabledMenus.Add(MenuUID)
        End Sub
    End Class

    Partial Public Class FormSettings
        Public Property Enabled As Boolean = False
        Public Property MatrixUID As String = ""
    End Class

    Partial Public Class Item
        Public Property DisplayDesc As Boolean = False

        ''' <summary>
        ''' The body is empty, so nothing is redrawn here. In the UI API, Item.Update refreshes the
        ''' item's display after its properties change.
        ''' </summary>
        Public Sub Update()
        End Sub
    End Class

    Partial Public Class EditText
        Public ReadOnly Property DataBind As New DataBind(Me)

        Friend Property BoundAlias As String
            Get
                Return _Alias
            End Get
            Set(ByVal value As String)
                _Alias = value
            End Set
        End Property
    End Class

    ''' <summary>The binding of an edit field to a user data source.</summary>
    Partial Public Class DataBind
        Private ReadOnly _Edit As EditText

        Friend Sub New(ByVal pEdit As EditText)
            _Edit = pEdit
        End Sub

        Public ReadOnly Property DataBound As Boolean
            Get
                Return _Edit.BoundAlias <> ""
            End Get
        End Property

        Public ReadOnly Property [Alias] As String
            Get
                Return _Edit.BoundAlias
            End Get
        End Property

        Public Sub SetBound(ByVal Bound As Boolean, Optional ByVal TableName As String = "", Optional ByVal [Alias] As String = "")
            ' TableName is ignored here, so every alias is kept as a user data source alias. In
            ' the UI API, an empty TableName binds to a user data source, and a table name binds
            ' to that DB data source's field.
            _Edit.BoundAlias = If(Bound, [Alias], "")
        End Sub

        Public Sub UnBind()
            _Edit.BoundAlias = ""
        End Sub
    End Class

    Partial Public Class IDataSource
        Private _DBDataSources As DBDataSources

        Public ReadOnly Property DBDataSources As DBDataSources
            Get
                If _DBDataSources Is Nothing Then _DBDataSources = New DBDataSources
                Return _DBDataSources
            End Get
        End Property
    End Class

    Partial Public Class DBDataSources
        Private ReadOnly _List As New Dictionary(Of String, DBDataSource)

        Public Function Item(ByVal Index As Object) As DBDataSource
            ' Any name gives a data source here, created empty on first use. In the UI API, asking
            ' for a table the form has no DB data source for raises an error.
            If Not _List.ContainsKey(CStr(Index)) Then _List(CStr(Index)) = New DBDataSource(CStr(Index))
            Return _List(CStr(Index))
        End Function
    End Class

    ''' <summary>The rows of a table shown by a form (a system form's record); values kept as text by field.</summary>
    Partial Public Class DBDataSource
        Public ReadOnly Property TableName As String
        Private ReadOnly _Rows As New List(Of Dictionary(Of String, String))

        Friend Sub New(ByVal pTable As String)
            _TableName = pTable
        End Sub

        Public Function GetValue(ByVal [Index] As Object, ByVal RecordNumber As Integer) As String
            If RecordNumber >= _Rows.Count OrElse Not _Rows(RecordNumber).ContainsKey(CStr(Index)) Then Return ""
            Return _Rows(RecordNumber)(CStr(Index))
        End Function

        Public Sub SetValue(ByVal [Index] As Object, ByVal RecordNumber As Integer, ByVal newVal As String)
            While _Rows.Count <= RecordNumber
                _Rows.Add(New Dictionary(Of String, String))
            End While
            _Rows(RecordNumber)(CStr(Index)) = newVal
        End Sub
    End Class

    Partial Public Class GridColumn
        ''' <summary>What a person's click in a cell of the column does (as Grid.ClickCell).</summary>
        Public Sub Click(ByVal RowIndex As Integer, Optional ByVal DoubleClick As Boolean = False, Optional ByVal Modifiers As Integer = 0)
            Grid.ClickCell(RowIndex, UniqueID, If(DoubleClick, BoCellClickType.ct_Double, BoCellClickType.ct_Regular))
        End Sub
    End Class

    Partial Public Class EditTextColumn
        Public Property LinkedObjectType As Object = ""
        Public Property ChooseFromListUID As String = ""
        Public Property ChooseFromListAlias As String = ""

        ''' <summary>The text of the cell of grid row RowIndex.</summary>
        Public Function GetText(ByVal RowIndex As Integer) As String
            Return Grid.DataTable.GetValue(UniqueID, Grid.GetDataTableRowIndex(RowIndex)).ToString
        End Function

        ''' <summary>What a person's click on the cell's choose-from-list picker does: et_CHOOSE_FROM_LIST before
        ''' and after action, with the row and column.</summary>
        Public Sub ClickPicker(ByVal RowIndex As Integer)
            Grid.Item.Form.App.RaiseItemAction(Grid.Item.Form, Grid.Item.UniqueID, BoEventTypes.et_CHOOSE_FROM_LIST, RowIndex, UniqueID)
        End Sub
    End Class

    Partial Public Class ComboBoxColumn
        ''' <summary>The valid value shown in the cell of grid row RowIndex.</summary>
        Public Function GetSelectedValue(ByVal RowIndex As Integer) As ValidValue
            Dim v As String = Grid.DataTable.GetValue(UniqueID, Grid.GetDataTableRowIndex(RowIndex)).ToString
            Return If(ValidValues.Find(v), New ValidValue(v, v))
        End Function
    End Class

    Partial Public Class Grid
        Private _Focus As CellPosition

        ''' <summary>The cell that has the focus (the last cell clicked or focused), or Nothing.</summary>
        Public ReadOnly Property GetCellFocus As CellPosition
            Get
                Return _Focus
            End Get
        End Property

        Public Sub SetCellFocus(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer)
            _Focus = New CellPosition With {.rowIndex = RowIndex, .ColumnIndex = ColumnIndex}
        End Sub
    End Class

    Partial Public Class CellPosition
        Public Property rowIndex As Integer
        Public Property ColumnIndex As Integer
    End Class

    Partial Public Class GridColumns
        Implements IEnumerable

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New List(Of GridColumn)(List).GetEnumerator
        End Function
    End Class

    Partial Public Class GridRows
        ''' <summary>The group row above grid row RowIndex (-1 for a group row or without grouping).</summary>
        Public Function GetParent(ByVal RowIndex As Integer) As Integer
            Dim m As List(Of Integer) = _Grid.RowMap()
            If m(RowIndex) < 0 Then Return -1
            For r As Integer = RowIndex - 1 To 0 Step -1
                If m(r) < 0 Then Return r
            Next
            Return -1
        End Function
    End Class

    Partial Public Class SelectedRows
        Public Sub AddRange(ByVal StartIndex As Integer, ByVal Count As Integer)
            For r As Integer = StartIndex To StartIndex + Count - 1
                Add(r)
            Next
        End Sub
    End Class

    Partial Public Class DataColumns
        Implements IEnumerable

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            For Each c As DataColumn In List
                c.Table = _Table
            Next
            Return New List(Of DataColumn)(List).GetEnumerator
        End Function
    End Class

    Partial Public Class DataColumn
        Friend Table As DataTable

        Public ReadOnly Property Cells As DataCells
            Get
                Return New DataCells(Table, Name)
            End Get
        End Property
    End Class

    Partial Public Class DataCells
        Private ReadOnly _Table As DataTable
        Private ReadOnly _Column As String

        Friend Sub New(ByVal pTable As DataTable, ByVal pColumn As String)
            _Table = pTable
            _Column = pColumn
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Integer) As DataCell
            Get
                Return New DataCell(_Table, _Column, Index)
            End Get
        End Property
    End Class

    Partial Public Class DataCell
        Private ReadOnly _Table As DataTable
        Private ReadOnly _Column As String
        Private ReadOnly _Row As Integer

        Friend Sub New(ByVal pTable As DataTable, ByVal pColumn As String, ByVal pRow As Integer)
            _Table = pTable : _Column = pColumn : _Row = pRow
        End Sub

        Public Property Value As Object
            Get
                Return _Table.GetValue(_Column, _Row)
            End Get
            Set(ByVal v As Object)
                _Table.SetValue(_Column, _Row, v)
            End Set
        End Property
    End Class

    Partial Public Class Application
        ''' <summary>A new object of the UI API: conditions or choose-from-list creation parameters.</summary>
        Public Function CreateObject(ByVal ObjectType As BoCreatableObjectType) As Object
            Select Case ObjectType
                Case BoCreatableObjectType.cot_Conditions : Return New Conditions
                Case BoCreatableObjectType.cot_ChooseFromListCreationParams : Return New ChooseFromListCreationParams
            End Select
            ' Only conditions and choose-from-list creation parameters can be created here; any
            ' other type throws. The UI API creates its other creatable objects too, such as form
            ' creation parameters.
            Throw New NotSupportedException("UI object type not in the stand-in: " & ObjectType.ToString)
        End Function


    End Class

    Partial Public Class Conditions
        Friend ReadOnly List As New List(Of Condition)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function Add() As Condition
            Dim c As New Condition
            List.Add(c)
            Return c
        End Function

        Public Function Item(ByVal Index As Object) As Condition
            Return List(CInt(Index))
        End Function
    End Class

    Partial Public Class Condition
        Public Property [Alias] As String = ""
        Public Property Operation As BoConditionOperation
        Public Property CondVal As String = ""
        Public Property Relationship As BoConditionRelationship
        Public Property BracketOpenNum As Integer = 0
        Public Property BracketCloseNum As Integer = 0
    End Class

    Partial Public Class ChooseFromListCreationParams
        Public Property ObjectType As String = ""
        Public Property MultiSelection As Boolean = False
        Public Property UniqueID As String = ""
    End Class

    Partial Public Class ChooseFromListCollection
        Private ReadOnly _List As New List(Of ChooseFromList)

        Public Function Item(ByVal Index As Object) As ChooseFromList
            If TypeOf Index Is String Then
                Dim c As ChooseFromList = _List.Find(Function(x) x.UniqueID = CStr(Index))
                If c Is Nothing Then Throw New Runtime.InteropServices.COMException("ChooseFromList - Invalid UID [" & CStr(Index) & "]", -1)
                Return c
            End If
            Return _List(CInt(Index))
        End Function

        Public Function Add(ByVal CreationParams As ChooseFromListCreationParams) As ChooseFromList
            Dim c As New ChooseFromList With {.UniqueID = CreationParams.UniqueID, .ObjectType = CreationParams.ObjectType, .MultiSelection = CreationParams.MultiSelection}
            _List.Add(c)
            Return c
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _List.Count
            End Get
        End Property
    End Class

    Partial Public Class ChooseFromList
        Public Property UniqueID As String = ""
        Public Property ObjectType As String = ""
        Public Property MultiSelection As Boolean = False
        Private _Conditions As New Conditions

        Public Function GetConditions() As Conditions
            Return _Conditions
        End Function

        Public Sub SetConditions(ByVal Conditions As Conditions)
            _Conditions = If(Conditions, New Conditions)
        End Sub
    End Class

    ''' <summary>The item event of a choose-from-list: its UID and the rows chosen.</summary>
    Partial Public Class ChooseFromListEvent
        Inherits ItemEvent
        Public Property ChooseFromListUID As String = ""
        Public Property SelectedObjects As DataTable
    End Class

    Partial Public Class Application
        ''' <summary>The menu entries of a batch XML: Application/Menus/action type="add"/Menu (UniqueID, String,
        ''' Type as BoMenuType, FatherUID, Position, Enabled, Checked, Image), each under its father entry. One
        ''' batch at a time, whole: Menus.Exists (another thread's) sees none or all of its entries.</summary>
        Friend Sub AddMenusFromXml(ByVal doc As Xml.XmlDocument)
            SyncLock MenuIndex
                For Each n As Xml.XmlElement In doc.SelectNodes("/Application/Menus/action[@type='add']/Menu")
                    Dim pos As Integer
                    If Not Integer.TryParse(n.GetAttribute("Position"), pos) Then pos = Integer.MaxValue
                    Dim father As Menus = If(n.GetAttribute("FatherUID") = "", _Menus, Menus.Item(n.GetAttribute("FatherUID")).SubMenus)
                    Dim m As MenuItem = father.Add(n.GetAttribute("UniqueID"), n.GetAttribute("String"), CType(CInt(n.GetAttribute("Type")), BoMenuType), pos)
                    m.Enabled = n.GetAttribute("Enabled") <> "0"
                    m.Checked = n.GetAttribute("Checked") = "1"
                    m.Image = n.GetAttribute("Image")
                Next
            End SyncLock
        End Sub
    End Class

End Namespace
