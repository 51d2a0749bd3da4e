' Stand-in for SAPbouiCOM.Grid (with GridColumns, GridColumn, EditTextColumn, GridRows, SelectedRows,
' GridRowHeaders) and SAPbouiCOM.DataTable (with DataColumns, DataColumn, DataRows) of the UI API, in memory.
' DataTable.ExecuteQuery runs the SQL on the company file through the client's DI connection (values typed as
' the DI API gives them). A grid shows its DataTable: its columns follow the DataTable's (UID = column name,
' rebuilt with default settings and the selection cleared when the DataTable is reloaded); with CollapseLevel n,
' a group row stands before each run of data rows that share their first n values.
' Grid.ClickCell is what a person's click on a cell or a column header (row -1) does; DataTable.SetValue outside
' of the add-ons' event handlers is a person typing into a cell (Grid.TypeIn).
Namespace SAPbouiCOM
    Partial Public Class Grid
        Public ReadOnly Item As Item
        Private _DataTable As DataTable
        Private _Version As Integer = -1
        Private ReadOnly _Columns As GridColumns
        Private ReadOnly _Rows As GridRows
        Public ReadOnly Property RowHeaders As New GridRowHeaders
        Public Property CollapseLevel As Integer = 0
        Public Property SelectionMode As BoMatrixSelect = BoMatrixSelect.ms_Auto

        Friend Sub New(ByVal pItem As Item)
            Item = pItem
            _Columns = New GridColumns(Me)
            _Rows = New GridRows(Me)
        End Sub

        Friend Sub ApplySpecific(ByVal sp As Xml.XmlElement)
            Dim dt As String = Form.Attr(sp, "DataTable")
            If dt <> "" Then DataTable = Item.Form.DataSources.DataTables.Item(dt)
            Dim i As Integer
            If Integer.TryParse(Form.Attr(sp, "CollapseLevel"), i) Then CollapseLevel = i
            If Integer.TryParse(Form.Attr(sp, "SelectionMode"), i) Then SelectionMode = i
        End Sub

        Public Property DataTable As DataTable
            Get
                Return _DataTable
            End Get
            Set(ByVal value As DataTable)
                _DataTable = value
                _Version = -1
            End Set
        End Property

        ''' <summary>Follows the DataTable after a reload: columns rebuilt, selection cleared. As the client takes
        ''' one call at a time, a thread of the add-on and the person never see the columns half rebuilt.</summary>
        Friend Sub Sync()
            SyncLock _Columns
                If _DataTable Is Nothing OrElse _Version = _DataTable.Version Then Return
                _Version = _DataTable.Version
                _Columns.Rebuild(_DataTable)
                _Rows.SelectedRows.Clear()
            End SyncLock
        End Sub

        Public ReadOnly Property Columns As GridColumns
            Get
                Sync()
                Return _Columns
            End Get
        End Property

        Public ReadOnly Property Rows As GridRows
            Get
                Sync()
                Return _Rows
            End Get
        End Property

        ''' <summary>Grid rows in order: the DataTable row index of each, -1 for a group row.</summary>
        Friend Function RowMap() As List(Of Integer)
            Dim l As New List(Of Integer)
            If _DataTable Is Nothing Then Return l
            For r As Integer = 0 To _DataTable.Rows.Count - 1
                If CollapseLevel > 0 Then
                    Dim newGroup As Boolean = (r = 0)
                    For c As Integer = 0 To Math.Min(CollapseLevel, _DataTable.Columns.Count) - 1
                        If r > 0 AndAlso Not Equals(_DataTable.GetValue(c, r), _DataTable.GetValue(c, r - 1)) Then newGroup = True
                    Next
                    If newGroup Then l.Add(-1)
                End If
                l.Add(r)
            Next
            Return l
        End Function

        Public Function GetDataTableRowIndex(ByVal RowIndex As Integer) As Integer
            Dim m As List(Of Integer) = RowMap()
            If RowIndex < 0 OrElse RowIndex >= m.Count Then Throw New Runtime.InteropServices.COMException("Grid - Invalid row [" & RowIndex & "]", -1)
            Return m(RowIndex)
        End Function

        ''' <summary>A person types a value into a cell and leaves it: refused (COMException) where the cell is not
        ''' editable (its own setting, else its column's); else, for a combo box column et_COMBO_SELECT before, the value, et_COMBO_SELECT after; for
        ''' another column the value, et_VALIDATE before (refused: the value is undone) and after; then
        ''' et_LOST_FOCUS.</summary>
        Friend Sub TypeIn(ByVal dtRow As Integer, ByVal c As Integer, ByVal value As Object)
            Dim dc As DataColumn = _DataTable.Columns.List(c)
            Dim col As GridColumn = Columns.Item(dc.Name)
            Dim row As Integer = RowMap().IndexOf(dtRow)
            ' A cell's own setting (CommonSetting.SetCellEditable) comes before its column's.
            Dim cell As String = (row + 1) & "," & (Columns.List.IndexOf(col) + 1)
            Dim editable As Boolean = If(CommonSetting.Cells.ContainsKey(cell), CommonSetting.Cells(cell), col.Editable)
            If Not Item.Enabled OrElse Not Item.OnPane OrElse Not editable OrElse Not col.Visible Then Throw New Runtime.InteropServices.COMException("Grid - Cell not editable [" & dc.Name & "]", -1)
            Dim old As Object = _DataTable.Data(dtRow)(c)
            Dim nv As Object = dc.Convert(value)
            Dim app As Application = Item.Form.App
            Dim ev = Function(t As BoEventTypes, before As Boolean) New ItemEvent With {.FormUID = Item.Form.UniqueID, .FormTypeEx = Item.Form.TypeEx, .FormType = Item.Form.Type,
                .FormMode = Item.Form.Mode, .ItemUID = Item.UniqueID, .ColUID = dc.Name, .Row = row, .EventType = t, .BeforeAction = before, .ActionSuccess = Not before, .ItemChanged = Not Equals(old, nv)}
            If col.Type = BoGridColumnType.gct_ComboBox Then
                If Not app.RaiseItemEvent(ev(BoEventTypes.et_COMBO_SELECT, True)) Then Return
                _DataTable.Data(dtRow)(c) = nv
                app.RaiseItemEvent(ev(BoEventTypes.et_COMBO_SELECT, False))
            Else
                _DataTable.Data(dtRow)(c) = nv
                If Not app.RaiseItemEvent(ev(BoEventTypes.et_VALIDATE, True)) Then
                    _DataTable.Data(dtRow)(c) = old
                    Return
                End If
                app.RaiseItemEvent(ev(BoEventTypes.et_VALIDATE, False))
            End If
            If Item.AffectsFormMode AndAlso Item.Form.Mode = BoFormMode.fm_OK_MODE AndAlso Not Equals(old, _DataTable.Data(dtRow)(c)) Then Item.Form.Mode = BoFormMode.fm_UPDATE_MODE
            app.RaiseItemEvent(ev(BoEventTypes.et_LOST_FOCUS, False))
        End Sub

        Public Sub AutoResizeColumns()
        End Sub

        ''' <summary>Stand-in only: a person's click on a cell (Row -1: on the column header), et_CLICK or et_DOUBLE_CLICK
        ''' before and after action, with the row and column. Nothing when the grid is disabled or not on the pane.</summary>
        Public Sub ClickCell(ByVal Row As Integer, ByVal ColUID As String, Optional ByVal ClickType As BoCellClickType = BoCellClickType.ct_Regular)
            If Not Item.Enabled OrElse Not Item.OnPane Then Return
            If Row >= Rows.Count Then Throw New Runtime.InteropServices.COMException("Grid - Invalid row [" & Row & "]", -1)
            ' The cell clicked gets the focus.
            If Row >= 0 AndAlso ColUID <> "" Then SetCellFocus(Row, Columns.List.IndexOf(Columns.Item(ColUID)))
            Item.Form.App.RaiseItemAction(Item.Form, Item.UniqueID, If(ClickType = BoCellClickType.ct_Double, BoEventTypes.et_DOUBLE_CLICK, BoEventTypes.et_CLICK), Row, ColUID)
        End Sub
    End Class

    Partial Public Class GridRowHeaders
        Public Property Width As Integer = 20
    End Class

    Partial Public Class GridColumns
        Private ReadOnly _Grid As Grid
        Friend ReadOnly List As New List(Of GridColumn)

        Friend Sub New(ByVal g As Grid)
            _Grid = g
        End Sub

        Friend Sub Rebuild(ByVal dt As DataTable)
            List.Clear()
            For i As Integer = 0 To dt.Columns.Count - 1
                List.Add(New EditTextColumn(_Grid, dt.Columns.Item(i).Name))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>A column by UID or by position.</summary>
        Public Function Item(ByVal Index As Object) As GridColumn
            If TypeOf Index Is String Then
                Dim c As GridColumn = List.Find(Function(x) x.UniqueID = CStr(Index))
                If c Is Nothing Then Throw New Runtime.InteropServices.COMException("Grid - Invalid column [" & CStr(Index) & "]", -1)
                Return c
            End If
            If CInt(Index) < 0 OrElse CInt(Index) >= List.Count Then Throw New Runtime.InteropServices.COMException("Grid - Invalid column [" & CInt(Index) & "]", -1)
            Return List(CInt(Index))
        End Function
    End Class

    Partial Public Class GridColumn
        Friend ReadOnly Grid As Grid
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property TitleObject As New ColumnTitle
        Public Property Editable As Boolean = True
        Public Property Visible As Boolean = True
        Public Property Width As Integer = 80
        Public Property Description As String = ""
        Public Property RightJustified As Boolean = False
        Private _Type As BoGridColumnType = BoGridColumnType.gct_EditText

        Friend Sub New(ByVal g As Grid, ByVal uid As String)
            Grid = g
            _UniqueID = uid
            TitleObject.Caption = uid
        End Sub

        ''' <summary>The column's kind; setting another kind makes the column an object of that kind's class
        ''' (EditTextColumn, ComboBoxColumn, CheckBoxColumn) where this assembly has it.</summary>
        Public Property Type As BoGridColumnType
            Get
                Return _Type
            End Get
            Set(ByVal value As BoGridColumnType)
                If value = _Type Then Return
                Dim cls As String = If(value = BoGridColumnType.gct_ComboBox, "ComboBoxColumn", If(value = BoGridColumnType.gct_CheckBox, "CheckBoxColumn", "EditTextColumn"))
                Dim t As System.Type = GetType(GridColumn).Assembly.GetType("SAPbouiCOM." & cls)
                Dim c As GridColumn = Me
                If t IsNot Nothing AndAlso Not t.IsInstanceOfType(Me) Then
                    c = Activator.CreateInstance(t, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic, Nothing, New Object() {Grid, UniqueID}, Nothing)
                    c.Editable = Editable : c.Visible = Visible : c.Width = Width : c.Description = Description : c.TitleObject.Caption = TitleObject.Caption
                    Dim l As List(Of GridColumn) = Grid.Columns.List
                    l(l.IndexOf(Me)) = c
                End If
                c._Type = value
            End Set
        End Property
    End Class

    Partial Public Class EditTextColumn
        Inherits GridColumn

        Friend Sub New(ByVal g As Grid, ByVal uid As String)
            MyBase.New(g, uid)
        End Sub
    End Class

    Partial Public Class ColumnTitle
        Public Property Caption As String = ""
        Public Property Sortable As Boolean = False
    End Class

    Partial Public Class GridRows
        Private ReadOnly _Grid As Grid
        Public ReadOnly Property SelectedRows As SelectedRows

        Friend Sub New(ByVal g As Grid)
            _Grid = g
            _SelectedRows = New SelectedRows(g)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Grid.RowMap().Count
            End Get
        End Property

        Public Function IsSelected(ByVal RowIndex As Integer) As Boolean
            Return SelectedRows.Has(RowIndex)
        End Function

        Public Function IsLeaf(ByVal RowIndex As Integer) As Boolean
            Return _Grid.GetDataTableRowIndex(RowIndex) >= 0
        End Function
    End Class

    ''' <summary>The selected grid rows, kept in the order they were selected.</summary>
    Partial Public Class SelectedRows
        Private ReadOnly _Grid As Grid
        Private ReadOnly _Sel As New List(Of Integer)

        Friend Sub New(ByVal g As Grid)
            _Grid = g
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Sel.Count
            End Get
        End Property

        Friend Function Has(ByVal row As Integer) As Boolean
            Return _Sel.Contains(row)
        End Function

        ''' <summary>Selects a row; in single selection mode it replaces the selection.</summary>
        Public Sub Add(ByVal RowIndex As Integer)
            If RowIndex < 0 OrElse RowIndex >= _Grid.Rows.Count Then Throw New Runtime.InteropServices.COMException("Grid - Invalid row [" & RowIndex & "]", -1)
            If _Grid.SelectionMode = BoMatrixSelect.ms_Single Then _Sel.Clear()
            If Not _Sel.Contains(RowIndex) Then _Sel.Add(RowIndex)
        End Sub

        Public Sub Remove(ByVal RowIndex As Integer)
            _Sel.Remove(RowIndex)
        End Sub

        Public Sub Clear()
            _Sel.Clear()
        End Sub

        ''' <summary>The grid row of the Index-th selected row, in selection order or in row order.</summary>
        Public Function Item(ByVal Index As Object, Optional ByVal OrderType As BoOrderType = BoOrderType.ot_SelectionOrder) As Integer
            Dim l As New List(Of Integer)(_Sel)
            If OrderType = BoOrderType.ot_RowOrder Then l.Sort()
            Return l(CInt(Index))
        End Function
    End Class

    Partial Public Class DataTable
        Friend ReadOnly Form As Form
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Columns As DataColumns
        Public ReadOnly Property Rows As DataRows
        ''' <summary>Bumped at each reload, so that the grids showing the table follow it.</summary>
        Friend Version As Integer = 0
        Friend ReadOnly Data As New List(Of Object())

        Friend Sub New(ByVal f As Form, ByVal uid As String)
            Form = f
            _UniqueID = uid
            _Columns = New DataColumns(Me)
            _Rows = New DataRows(Me)
        End Sub

        ''' <summary>Fills the table (columns and rows) with the result of the query, run on the company file.</summary>
        Public Sub ExecuteQuery(ByVal QueryStr As String)
            Dim rs As SAPbobsCOM.Recordset = Form.App.Company.GetDICompany().GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery(QueryStr)
            Load(rs)
            ResetGridCells()
            ' As the client does, a query without rows leaves one blank row (IsEmpty tells it apart).
            _NoRows = Data.Count = 0
            If _NoRows Then Rows.Add()
        End Sub

        ''' <summary>Fills the table (columns and rows) with the rows of a DI recordset.</summary>
        Friend Sub Load(ByVal rs As SAPbobsCOM.Recordset)
            Columns.List.Clear()
            Data.Clear()
            For i As Integer = 0 To rs.Fields.Count - 1
                Dim f As SAPbobsCOM.Field = rs.Fields.Item(i)
                Dim t As BoFieldsType
                Select Case f.Type
                    Case SAPbobsCOM.BoFieldTypes.db_Numeric : t = BoFieldsType.ft_Integer
                    Case SAPbobsCOM.BoFieldTypes.db_Float : t = BoFieldsType.ft_Float
                    Case SAPbobsCOM.BoFieldTypes.db_Date : t = BoFieldsType.ft_Date
                    Case SAPbobsCOM.BoFieldTypes.db_Memo : t = BoFieldsType.ft_Text
                    Case Else : t = BoFieldsType.ft_AlphaNumeric
                End Select
                Columns.List.Add(New DataColumn(f.Name, t, 0))
            Next
            While Not rs.EoF
                Dim row(Columns.List.Count - 1) As Object
                For i As Integer = 0 To row.Length - 1
                    row(i) = rs.Fields.Item(i).Value
                Next
                Data.Add(row)
                rs.MoveNext()
            End While
            Version += 1
        End Sub

        Public Sub Clear()
            Columns.List.Clear()
            Data.Clear()
            Version += 1
        End Sub

        Private _NoRows As Boolean = False

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Data.Count = 0 OrElse (_NoRows AndAlso Data.Count = 1)
            End Get
        End Property

        Private Function ColIndex(ByVal Column As Object) As Integer
            Dim i As Integer
            If TypeOf Column Is String Then
                i = Columns.List.FindIndex(Function(c) c.Name = CStr(Column))
            Else
                i = CInt(Column)
            End If
            If i < 0 OrElse i >= Columns.List.Count Then Throw New Runtime.InteropServices.COMException("DataTable - Invalid column [" & Column.ToString & "]", -1)
            Return i
        End Function

        Private Sub CheckRow(ByVal rowIndex As Integer)
            If rowIndex < 0 OrElse rowIndex >= Data.Count Then Throw New Runtime.InteropServices.COMException("DataTable - Invalid row [" & rowIndex & "]", -1)
        End Sub

        Public Function GetValue(ByVal Column As Object, ByVal rowIndex As Integer) As Object
            Dim c As Integer = ColIndex(Column)
            CheckRow(rowIndex)
            Return Data(rowIndex)(c)
        End Function

        ''' <summary>Sets a cell; the value takes the column's type (a number, a date or a text). Set outside of
        ''' the add-ons' event handlers in a table that a grid shows, it is a person typing into the grid's cell
        ''' (see Grid.TypeIn).</summary>
        Public Sub SetValue(ByVal Column As Object, ByVal rowIndex As Integer, ByVal Value As Object)
            Dim c As Integer = ColIndex(Column)
            CheckRow(rowIndex)
            Dim g As Grid = Nothing
            If Form.App.ByAPerson Then
                For i As Integer = 0 To Form.Items.Count - 1
                    If TypeOf Form.Items.Item(i).Specific Is Grid AndAlso CType(Form.Items.Item(i).Specific, Grid).DataTable Is Me Then g = Form.Items.Item(i).Specific
                Next
            End If
            If g Is Nothing Then
                Data(rowIndex)(c) = Columns.List(c).Convert(Value)
            Else
                g.TypeIn(rowIndex, c, Value)
            End If
        End Sub
    End Class

    Partial Public Class DataColumns
        Private ReadOnly _Table As DataTable
        Friend ReadOnly List As New List(Of DataColumn)

        Friend Sub New(ByVal t As DataTable)
            _Table = t
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Object) As DataColumn
            If TypeOf Index Is String Then
                Dim c As DataColumn = List.Find(Function(x) x.Name = CStr(Index))
                If c Is Nothing Then Throw New Runtime.InteropServices.COMException("DataTable - Invalid column [" & CStr(Index) & "]", -1)
                Return c
            End If
            Return List(CInt(Index))
        End Function

        Public Function Add(ByVal UID As String, ByVal ColFieldType As BoFieldsType, Optional ByVal MaxLength As Integer = 0) As DataColumn
            If List.Exists(Function(x) x.Name = UID) Then Throw New Runtime.InteropServices.COMException("DataTable - Column already exists [" & UID & "]", -1)
            Dim c As New DataColumn(UID, ColFieldType, MaxLength)
            List.Add(c)
            For Each r As Object() In _Table.Data.ToList
                Dim nr(List.Count - 1) As Object
                Array.Copy(r, nr, r.Length)
                nr(List.Count - 1) = c.Convert(Nothing)
                _Table.Data(_Table.Data.IndexOf(r)) = nr
            Next
            _Table.Version += 1
            Return c
        End Function
    End Class

    Partial Public Class DataColumn
        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As BoFieldsType
        Public ReadOnly Property MaxLength As Integer

        Friend Sub New(ByVal pName As String, ByVal pType As BoFieldsType, ByVal pMaxLength As Integer)
            _Name = pName : _Type = pType : _MaxLength = pMaxLength
        End Sub

        ''' <summary>A value in this column's type: Integer, Double, Date or String (empty: 0, 0.0, 1899-12-30, "").</summary>
        Friend Function Convert(ByVal v As Object) As Object
            Dim empty As Boolean = v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso CStr(v) = "")
            Select Case Type
                Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber
                    Return If(empty, 0, CInt(v))
                Case BoFieldsType.ft_Float, BoFieldsType.ft_Quantity, BoFieldsType.ft_Price, BoFieldsType.ft_Rate, BoFieldsType.ft_Measure, BoFieldsType.ft_Sum, BoFieldsType.ft_Percent
                    Return If(empty, 0.0, CDbl(v))
                Case BoFieldsType.ft_Date
                    Return If(empty, #12/30/1899#, CDate(v))
                Case Else
                    Return If(empty, "", CStr(v))
            End Select
        End Function
    End Class

    Partial Public Class DataRows
        Private ReadOnly _Table As DataTable

        Friend Sub New(ByVal t As DataTable)
            _Table = t
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Table.Data.Count
            End Get
        End Property

        Public Sub Add(Optional ByVal Count As Integer = 1)
            For n As Integer = 1 To Count
                Dim r(_Table.Columns.List.Count - 1) As Object
                For i As Integer = 0 To r.Length - 1
                    r(i) = _Table.Columns.List(i).Convert(Nothing)
                Next
                _Table.Data.Add(r)
            Next
        End Sub

        Public Sub Remove(ByVal RowIndex As Integer)
            _Table.Data.RemoveAt(RowIndex)
        End Sub

        Public Sub Clear()
            _Table.Data.Clear()
        End Sub
    End Class
End Namespace
