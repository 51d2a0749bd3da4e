' Stand-in for SAPbouiCOM.Forms, Form, Items, Item, the data sources (IDataSource, UserDataSources,
' UserDataSource, DataTables) and the plain item kinds Button, StaticText, EditText (UI API), kept in memory.
'
' Forms come from .srf XML (SAP form XML, plainest form) read by Form.LoadFromXml, through
' Application.LoadBatchActions. What is read:
'   <Application><forms><action type="add"><form uid="..." FormType="..." title="..." pane="1" mode="1"
'       left top width height AutoManaged SupportedModes>
'     <datasources>
'       <userdatasources><action type="add"><datasource uid="DocDate" type="10" size="10"/></action></userdatasources>
'                                             (type: BoDataType number, e.g. 9 short text, 10 date)
'       <DataTables><DataTable Uid="dtBP"><Query>SELECT ...</Query></DataTable></DataTables>
'                                             (or <Columns><Column Uid="A" Type="1" MaxLength="10"/></Columns>,
'                                              Type: BoFieldsType number)
'     </datasources>
'     <items><action type="add">
'       <item uid="gBP" type="128" left top width height from_pane="1" to_pane="1" enabled="1" visible="1"
'             description="" linkto="">     (type: BoFormItemTypes number: 4 button, 8 static, 16 edit, 128 grid...)
'         <specific caption="Suivant" DataTable="dtBP" CollapseLevel="0" SelectionMode="2">
'           <databind databound="1" table="" alias="DocDate"/>   (an edit bound to a user data source)
'         </specific>
'       </item>
'     </action></items>
'     <ChooseFromListCollection><action type="add">
'       <ChooseFromList UniqueID="CFL_1" ObjectType="2" MultiSelection="0" IsSystem="0"/>   (ObjectType: the object's number)
'     </action></ChooseFromListCollection>
'   </form></action></forms></Application>
' An item is shown on pane p when from_pane = to_pane = 0 or from_pane <= p <= to_pane. Item.Specific is the object
' of its kind: a class of this assembly named after the kind (Button, EditText, Grid, ComboBox...) built with
' its constructor (Item); a kind without its class has Nothing.
Namespace SAPbouiCOM
    Partial Public Class Forms
        Private ReadOnly _App As Application
        Private ReadOnly _Forms As New List(Of Form)

        Friend Sub New(ByVal app As Application)
            _App = app
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Forms.Count
            End Get
        End Property

        ''' <summary>A form by UID or by position.</summary>
        Public Function Item(ByVal Index As Object) As Form
            If TypeOf Index Is String Then
                Dim f As Form = _Forms.Find(Function(x) x.UniqueID = CStr(Index))
                If f Is Nothing Then Throw New Runtime.InteropServices.COMException("Form - Invalid Form [" & CStr(Index) & "]", -1)
                Return f
            End If
            Return _Forms(CInt(Index))
        End Function

        Public ReadOnly Property ActiveForm As Form
            Get
                ' Here the active form is simply the most recently registered one; in the UI API
                ' it is the form that currently has the focus.
                If _Forms.Count = 0 Then Throw New Runtime.InteropServices.COMException("Form - No active form", -1)
                Return _Forms(_Forms.Count - 1)
            End Get
        End Property

        Public Function GetForm(ByVal Type As Object, ByVal Count As Integer) As Form
            Dim l As List(Of Form) = _Forms.FindAll(Function(x) x.TypeEx = CStr(Type))
            If Count < 1 OrElse Count > l.Count Then Throw New Runtime.InteropServices.COMException("Form - Not found [" & CStr(Type) & "]", -1)
            Return l(Count - 1)
        End Function

        Friend Sub Register(ByVal f As Form)
            If _Forms.Exists(Function(x) x.UniqueID = f.UniqueID) Then Throw New Runtime.InteropServices.COMException("Form - Already exists [" & f.UniqueID & "]", -1)
            _Forms.Add(f)
        End Sub

        Friend Function Contains(ByVal f As Form) As Boolean
            Return _Forms.Contains(f)
        End Function

        Friend Sub Unregister(ByVal f As Form)
            _Forms.Remove(f)
        End Sub
    End Class

    Partial Public Class Form
        Friend ReadOnly App As Application
        Public Property UniqueID As String = ""
        Public Property TypeEx As String = ""
        Public Property Type As Integer = 0
        Public Property Title As String = ""
        Public Property Mode As BoFormMode = BoFormMode.fm_OK_MODE
        Public Property Visible As Boolean = True
        Public Property Left As Integer = 0
        Public Property Top As Integer = 0
        Public Property Width As Integer = 600
        Public Property Height As Integer = 400
        Public Property AutoManaged As Boolean = False
        Public Property SupportedModes As Integer = 15
        Public Property PaneLevel As Integer = 1
        Public ReadOnly Property Items As Items
        Public ReadOnly Property DataSources As IDataSource
        Private _Frozen As Integer = 0

        Friend Sub New(ByVal pApp As Application)
            App = pApp
            _Items = New Items(Me)
            _DataSources = New IDataSource(Me)
        End Sub

        ''' <summary>
        ''' In the UI API the client area leaves out the form's frame and title bar; here
        ''' ClientWidth and ClientHeight are just the outer Width and Height.
        ''' </summary>
        Public Property ClientWidth As Integer
            Get
                Return Width
            End Get
            Set(ByVal value As Integer)
                Width = value
            End Set
        End Property

        Public Property ClientHeight As Integer
            Get
                Return Height
            End Get
            Set(ByVal value As Integer)
                Height = value
            End Set
        End Property

        ''' <summary>
        ''' Freeze only moves a counter up or down here; in the UI API it stops the form from being
        ''' redrawn until it is unfrozen.
        ''' </summary>
        Public Sub Freeze(ByVal newVal As Boolean)
            _Frozen += If(newVal, 1, -1)
        End Sub

        ''' <summary>
        ''' Refresh does nothing in this stub, while the UI API redraws the form.
        ''' </summary>
        Public Sub Refresh()
        End Sub

        Public Sub Update()
        End Sub

        ''' <summary>
        ''' Select does nothing in this stub, while the UI API brings the form to the front and
        ''' gives it the focus.
        ''' </summary>
        Public Sub [Select]()
        End Sub

        ''' <summary>Closes the form: et_FORM_CLOSE before (may be refused) and after, then et_FORM_UNLOAD; its context
        ''' menu's entries go with it.</summary>
        Public Sub Close()
            If Not App.RaiseItemEvent(Me, "", BoEventTypes.et_FORM_CLOSE, -1, "", True) Then Return
            App.RaiseItemEvent(Me, "", BoEventTypes.et_FORM_CLOSE, -1, "", False)
            App.Forms.Unregister(Me)
            DropMenu()
            App.RaiseItemEvent(Me, "", BoEventTypes.et_FORM_UNLOAD, -1, "", False)
        End Sub

        Friend Shared Function Attr(ByVal n As Xml.XmlElement, ByVal name As String, Optional ByVal dflt As String = "") As String
            For Each a As Xml.XmlAttribute In n.Attributes
                If String.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase) Then Return a.Value
            Next
            Return dflt
        End Function

        Private Shared Function IntAttr(ByVal n As Xml.XmlElement, ByVal name As String, ByVal dflt As Integer) As Integer
            Dim s As String = Attr(n, name)
            Dim i As Integer
            Return If(Integer.TryParse(s, i), i, dflt)
        End Function

        ''' <summary>A form from its .srf XML element (the format is at the top of this file).</summary>
        Friend Shared Function LoadFromXml(ByVal app As Application, ByVal n As Xml.XmlElement) As Form
            Dim f As New Form(app)
            f.UniqueID = Attr(n, "uid")
            f.TypeEx = Attr(n, "FormType", f.UniqueID)
            f.Title = Attr(n, "title")
            f.PaneLevel = IntAttr(n, "pane", 1)
            f.Mode = IntAttr(n, "mode", 1)
            f.Left = IntAttr(n, "left", 0) : f.Top = IntAttr(n, "top", 0)
            f.Width = IntAttr(n, "width", 600) : f.Height = IntAttr(n, "height", 400)
            f.AutoManaged = Attr(n, "AutoManaged", "0") = "1"
            f.SupportedModes = IntAttr(n, "SupportedModes", 15)
            For Each d As Xml.XmlElement In n.SelectNodes("datasources/userdatasources/action[@type='add']/datasource")
                f.DataSources.UserDataSources.Add(Attr(d, "uid"), IntAttr(d, "type", BoDataType.dt_SHORT_TEXT), IntAttr(d, "size", 0))
            Next
            For Each d As Xml.XmlElement In n.SelectNodes("datasources/DataTables/DataTable")
                Dim dt As DataTable = f.DataSources.DataTables.Add(Attr(d, "Uid"))
                For Each c As Xml.XmlElement In d.SelectNodes("Columns/Column")
                    dt.Columns.Add(Attr(c, "Uid"), IntAttr(c, "Type", BoFieldsType.ft_AlphaNumeric), IntAttr(c, "MaxLength", 0))
                Next
                Dim q As Xml.XmlNode = d.SelectSingleNode("Query")
                If q IsNot Nothing AndAlso q.InnerText.Trim <> "" Then dt.ExecuteQuery(q.InnerText)
            Next
            For Each c As Xml.XmlElement In n.SelectNodes("ChooseFromListCollection/action[@type='add']/ChooseFromList[@IsSystem!='1']")
                f.ChooseFromLists.Add(New ChooseFromListCreationParams With {.UniqueID = Attr(c, "UniqueID"), .ObjectType = Attr(c, "ObjectType"), .MultiSelection = Attr(c, "MultiSelection") = "1"})
            Next
            For Each i As Xml.XmlElement In n.SelectNodes("items/action[@type='add']/item")
                Dim it As Item = f.Items.Add(Attr(i, "uid"), IntAttr(i, "type", BoFormItemTypes.it_STATIC))
                it.Left = IntAttr(i, "left", 0) : it.Top = IntAttr(i, "top", 0)
                it.Width = IntAttr(i, "width", 80) : it.Height = IntAttr(i, "height", 15)
                it.FromPane = IntAttr(i, "from_pane", 0) : it.ToPane = IntAttr(i, "to_pane", 0)
                it.Enabled = Attr(i, "enabled", "1") <> "0"
                it.Visible = Attr(i, "visible", "1") <> "0"
                it.Description = Attr(i, "description")
                it.LinkTo = Attr(i, "linkto")
                Dim sp As Xml.XmlElement = i.SelectSingleNode("specific")
                If sp IsNot Nothing Then it.ApplySpecific(sp)
            Next
            Return f
        End Function
    End Class

    Partial Public Class Items
        Private ReadOnly _Form As Form
        Private ReadOnly _Items As New List(Of Item)

        Friend Sub New(ByVal f As Form)
            _Form = f
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Items.Count
            End Get
        End Property

        ''' <summary>An item by UID or by position.</summary>
        Public Function Item(ByVal Index As Object) As Item
            If TypeOf Index Is String Then
                Dim it As Item = _Items.Find(Function(x) x.UniqueID = CStr(Index))
                If it Is Nothing Then Throw New Runtime.InteropServices.COMException("Item - Invalid item [" & CStr(Index) & "]", -1)
                Return it
            End If
            Return _Items(CInt(Index))
        End Function

        Public Function Add(ByVal UniqueID As String, ByVal Type As BoFormItemTypes) As Item
            If _Items.Exists(Function(x) x.UniqueID = UniqueID) Then Throw New Runtime.InteropServices.COMException("Item - Already exists [" & UniqueID & "]", -1)
            Dim it As New Item(_Form, UniqueID, Type)
            _Items.Add(it)
            Return it
        End Function
    End Class

    Partial Public Class Item
        Friend ReadOnly Form As Form
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Type As BoFormItemTypes
        Public ReadOnly Property Specific As Object
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property FromPane As Integer = 0
        Public Property ToPane As Integer = 0
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property Description As String = ""
        Public Property LinkTo As String = ""
        Public Property AffectsFormMode As Boolean = True

        Friend Sub New(ByVal f As Form, ByVal uid As String, ByVal pType As BoFormItemTypes)
            Form = f
            _UniqueID = uid
            _Type = pType
            Dim cls As String = Nothing
            Select Case pType
                Case BoFormItemTypes.it_BUTTON : cls = "Button"
                Case BoFormItemTypes.it_STATIC : cls = "StaticText"
                Case BoFormItemTypes.it_EDIT, BoFormItemTypes.it_EXTEDIT : cls = "EditText"
                Case BoFormItemTypes.it_GRID : cls = "Grid"
                Case BoFormItemTypes.it_COMBO_BOX : cls = "ComboBox"
                Case BoFormItemTypes.it_CHECK_BOX : cls = "CheckBox"
                Case BoFormItemTypes.it_FOLDER : cls = "Folder"
                Case BoFormItemTypes.it_MATRIX : cls = "Matrix"
                Case BoFormItemTypes.it_LINKED_BUTTON : cls = "LinkedButton"
                Case BoFormItemTypes.it_PICTURE : cls = "PictureBox"
                Case BoFormItemTypes.it_OPTION_BUTTON : cls = "OptionBtn"
                Case BoFormItemTypes.it_BUTTON_COMBO : cls = "ButtonCombo"
            End Select
            Dim t As System.Type = If(cls Is Nothing, Nothing, GetType(Item).Assembly.GetType("SAPbouiCOM." & cls))
            If t IsNot Nothing Then _Specific = Activator.CreateInstance(t, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic, Nothing, New Object() {Me}, Nothing)
        End Sub

        ''' <summary>Shown on the form's current pane.</summary>
        Friend ReadOnly Property OnPane As Boolean
            Get
                Return Visible AndAlso ((FromPane = 0 AndAlso ToPane = 0) OrElse (FromPane <= Form.PaneLevel AndAlso Form.PaneLevel <= ToPane))
            End Get
        End Property

        Friend Sub ApplySpecific(ByVal sp As Xml.XmlElement)
            Dim m As Reflection.MethodInfo = If(_Specific Is Nothing, Nothing, _Specific.GetType.GetMethod("ApplySpecific", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public))
            If m IsNot Nothing Then m.Invoke(_Specific, New Object() {sp})
        End Sub

        ''' <summary>What a person's click on the item does: nothing on an item disabled or not on the current pane;
        ''' else et_CLICK (et_DOUBLE_CLICK for ct_Double) before and after, then et_ITEM_PRESSED for a button,
        ''' a check box, an option button or a folder.</summary>
        Public Sub Click(Optional ByVal ClickType As BoCellClickType = BoCellClickType.ct_Regular)
            If Not Enabled OrElse Not OnPane Then Return
            Dim app As Application = Form.App
            If ClickType = BoCellClickType.ct_Double Then
                app.RaiseItemAction(Form, UniqueID, BoEventTypes.et_DOUBLE_CLICK, -1, "")
                Return
            End If
            If Not app.RaiseItemAction(Form, UniqueID, BoEventTypes.et_CLICK, -1, "") Then Return
            If (Type = BoFormItemTypes.it_BUTTON OrElse Type = BoFormItemTypes.it_CHECK_BOX OrElse Type = BoFormItemTypes.it_OPTION_BUTTON OrElse Type = BoFormItemTypes.it_FOLDER) AndAlso app.Forms.Contains(Form) Then
                If TypeOf _Specific Is CheckBox Then CType(_Specific, CheckBox).Checked = Not CType(_Specific, CheckBox).Checked
                app.RaiseItemAction(Form, UniqueID, BoEventTypes.et_ITEM_PRESSED, -1, "")
                If Type = BoFormItemTypes.it_BUTTON Then Form.DocumentFormPressed(UniqueID)
            End If
        End Sub
    End Class

    Partial Public Class Button
        Friend ReadOnly Item As Item
        Public Property Caption As String = ""

        Friend Sub New(ByVal pItem As Item)
            Item = pItem
        End Sub

        Friend Sub ApplySpecific(ByVal sp As Xml.XmlElement)
            Caption = Form.Attr(sp, "caption")
        End Sub
    End Class

    Partial Public Class StaticText
        Friend ReadOnly Item As Item
        Public Property Caption As String = ""

        Friend Sub New(ByVal pItem As Item)
            Item = pItem
        End Sub

        Friend Sub ApplySpecific(ByVal sp As Xml.XmlElement)
            Caption = Form.Attr(sp, "caption")
        End Sub
    End Class

    ''' <summary>An edit field; bound to a user data source, its value is the data source's. Its value set outside of
    ''' the add-ons' event handlers is a person typing into it: et_VALIDATE before (refused: undone) and after,
    ''' et_LOST_FOCUS.</summary>
    Partial Public Class EditText
        Friend ReadOnly Item As Item
        Private _Value As String = ""
        Private _Alias As String = ""
        ''' <summary>The DB data source of the binding ("" for a user data source).</summary>
        Private _Table As String = ""

        Friend Sub New(ByVal pItem As Item)
            Item = pItem
        End Sub

        Friend Sub ApplySpecific(ByVal sp As Xml.XmlElement)
            Dim b As Xml.XmlElement = sp.SelectSingleNode("databind")
            If b IsNot Nothing AndAlso Form.Attr(b, "databound") = "1" Then _Alias = Form.Attr(b, "alias") : _Table = Form.Attr(b, "table")
        End Sub

        Public Property Value As String
            Get
                If _Table <> "" Then Return Item.Form.DataSources.DBDataSources.Item(_Table).GetValue(_Alias, 0)
                If _Alias <> "" Then Return Item.Form.DataSources.UserDataSources.Item(_Alias).Value
                Return _Value
            End Get
            Set(ByVal v As String)
                Dim app As Application = Item.Form.App
                If Not app.ByAPerson Then
                    SetValue(v)
                    Return
                End If
                ' Outside of the add-ons' event handlers: a person types the value and leaves the field.
                If Not Item.Enabled OrElse Not Item.OnPane Then Throw New Runtime.InteropServices.COMException("Item - Can't set value on item because the item can't get focus [" & Item.UniqueID & "]", -1)
                Dim old As String = Value
                SetValue(v)
                Dim ev = Function(t As BoEventTypes, before As Boolean) New ItemEvent With {.FormUID = Item.Form.UniqueID, .FormTypeEx = Item.Form.TypeEx, .FormType = Item.Form.Type,
                    .FormMode = Item.Form.Mode, .ItemUID = Item.UniqueID, .EventType = t, .BeforeAction = before, .ActionSuccess = Not before, .ItemChanged = old <> v}
                If Not app.RaiseItemEvent(ev(BoEventTypes.et_VALIDATE, True)) Then
                    SetValue(old)
                    Return
                End If
                app.RaiseItemEvent(ev(BoEventTypes.et_VALIDATE, False))
                app.RaiseItemEvent(ev(BoEventTypes.et_LOST_FOCUS, False))
            End Set
        End Property

        Private Sub SetValue(ByVal v As String)
            If _Table <> "" Then
                Item.Form.DataSources.DBDataSources.Item(_Table).SetValue(_Alias, 0, v)
            ElseIf _Alias <> "" Then
                Item.Form.DataSources.UserDataSources.Item(_Alias).Value = v
            Else
                _Value = v
            End If
        End Sub

        Public Property [String] As String
            Get
                Return Value
            End Get
            Set(ByVal v As String)
                Value = v
            End Set
        End Property
    End Class

    ''' <summary>The data sources of a form (Form.DataSources).</summary>
    Partial Public Class IDataSource
        Public ReadOnly Property UserDataSources As UserDataSources
        Public ReadOnly Property DataTables As DataTables

        Friend Sub New(ByVal f As Form)
            _UserDataSources = New UserDataSources
            _DataTables = New DataTables(f)
        End Sub
    End Class

    Partial Public Class UserDataSources
        Private ReadOnly _List As New List(Of UserDataSource)

        Public ReadOnly Property Count As Integer
            Get
                Return _List.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Object) As UserDataSource
            If TypeOf Index Is String Then
                Dim d As UserDataSource = _List.Find(Function(x) x.UID = CStr(Index))
                If d Is Nothing Then Throw New Runtime.InteropServices.COMException("Data Source - Not found [" & CStr(Index) & "]", -1)
                Return d
            End If
            Return _List(CInt(Index))
        End Function

        Public Function Add(ByVal UID As String, ByVal DataType As BoDataType, Optional ByVal Length As Integer = 0) As UserDataSource
            If _List.Exists(Function(x) x.UID = UID) Then Throw New Runtime.InteropServices.COMException("Data Source - Already exists [" & UID & "]", -1)
            Dim d As New UserDataSource With {.UID = UID, .DataType = DataType, .Length = Length}
            _List.Add(d)
            Return d
        End Function
    End Class

    Partial Public Class UserDataSource
        Public Property UID As String = ""
        Public Property DataType As BoDataType
        Public Property Length As Integer
        Private _Value As String = ""

        ''' <summary>The value; a date (dt_DATE) is set as yyyyMMdd or as the user's date text and read as the user's
        ''' short date.</summary>
        Public Property Value As String
            Get
                If DataType <> BoDataType.dt_DATE OrElse _Value = "" Then Return _Value
                Return Date.ParseExact(_Value, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture).ToShortDateString
            End Get
            Set(ByVal v As String)
                ValueEx = v
            End Set
        End Property

        ''' <summary>The value as stored: a date as yyyyMMdd.</summary>
        Public Property ValueEx As String
            Get
                Return _Value
            End Get
            Set(ByVal v As String)
                Dim d As Date
                If DataType = BoDataType.dt_DATE AndAlso v <> "" AndAlso Not Date.TryParseExact(v, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then v = CDate(v).ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
                _Value = If(v, "")
            End Set
        End Property
    End Class

    Partial Public Class DataTables
        Private ReadOnly _Form As Form
        Private ReadOnly _List As New List(Of DataTable)

        Friend Sub New(ByVal f As Form)
            _Form = f
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _List.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Object) As DataTable
            If TypeOf Index Is String Then
                Dim d As DataTable = _List.Find(Function(x) x.UniqueID = CStr(Index))
                If d Is Nothing Then Throw New Runtime.InteropServices.COMException("DataTable - Not found [" & CStr(Index) & "]", -1)
                Return d
            End If
            Return _List(CInt(Index))
        End Function

        Public Function Add(ByVal UID As String) As DataTable
            If _List.Exists(Function(x) x.UniqueID = UID) Then Throw New Runtime.InteropServices.COMException("DataTable - Already exists [" & UID & "]", -1)
            Dim d As New DataTable(_Form, UID)
            _List.Add(d)
            Return d
        End Function
    End Class
End Namespace
