' Stand-in members of the SAP Business One client's UI API (SAPbouiCOM) that 003_QualeLia calls beyond the
' stand-in's core: event filters (Application.GetFilter/SetFilter, EventFilters, EventFilter, FormType), a
' person's right click with the choice of a context menu entry (no after event for a form that it closed),
' Application.SendKeys, Application.OpenForm (a standard document form with its items "8", the document number,
' and "1"), a form's context menu (Form.Menu, whose entries go with the form), a grid's per-cell settings
' (Grid.CommonSetting: a cell's own setting, editable or not, before its column's).
Namespace SAPbouiCOM
    Public Enum BoFormObjectEnum
        fo_Invoice = 13
        fo_DeliveryNotes = 15
        fo_Order = 17
        fo_PurchaseInvoice = 18
        fo_GoodsReceiptPO = 20
        fo_PurchaseOrder = 22
        fo_Quotation = 23
        fo_PurchaseQuotation = 540000006
    End Enum

    Partial Public Class Application
        Private _Filters As New EventFilters

        ''' <summary>The event filters set by the add-ons (an empty collection before any SetFilter).</summary>
        Public Function GetFilter() As EventFilters
            Return _Filters
        End Function

        ''' <summary>Stand-in: the filters are kept (GetFilter); every event is still raised to the add-ons.</summary>
        Public Sub SetFilter(Optional ByVal Filter As EventFilters = Nothing)
            _Filters = If(Filter, New EventFilters)
        End Sub

        ''' <summary>Stand-in only: a person's right click on a form, then the choice of the entry MenuUID in the context
        ''' menu shown (when it is there and enabled), then the after event. True when the entry was chosen.</summary>
        Public Function RaiseRightClickEvent(ByVal info As ContextMenuInfo, ByVal MenuUID As String) As Boolean
            If Not RaiseRightClick(info, True) Then Return False
            Dim chosen As Boolean = MenuIndex.ContainsKey(MenuUID) AndAlso MenuIndex(MenuUID).Enabled
            If chosen Then ActivateMenuItem(MenuUID)
            ' No after event for a form that the chosen entry closed.
            If Not _Forms.Exists(info.FormUID) Then Return chosen
            RaiseRightClick(info, False)
            Return chosen
        End Function

        ''' <summary>Stand-in: a grid or edit value is taken at once, so the keys that end an entry ("{TAB}") have nothing left to do.</summary>
        Public Sub SendKeys(ByVal Keys As String)
        End Sub

        ''' <summary>Opens the client's standard form of a document (form type of the object type, e.g. 139 for an order)
        ''' on the document ObjectKey (DocEntry): item "8" holds its number, "1" is the form's OK button.</summary>
        Public Sub OpenForm(ByVal FormType As BoFormObjectEnum, ByVal ObjectType As String, ByVal ObjectKey As String)
            Dim formTypes As New Dictionary(Of Integer, String) From {{13, "133"}, {15, "140"}, {17, "139"}, {18, "141"}, {20, "143"}, {22, "142"}, {23, "149"}, {540000006, "540000988"}}
            Dim doc As SAPbobsCOM.Documents = _Company.GetDICompany().GetBusinessObject(CInt(FormType))
            If Not doc.GetByKey(CInt(ObjectKey)) Then Throw New Runtime.InteropServices.COMException("Document not found [" & ObjectKey & "]", -1)
            Static count As Integer = 0
            count += 1
            ' A draft opens in the form of the document it will become.
            Dim t As String = formTypes(CInt(doc.DocObjectCode))
            Dim f As New Form(Me) With {.UniqueID = "F_" & count.ToString, .TypeEx = t, .Type = CInt(t)}
            f.Items.Add("8", BoFormItemTypes.it_EDIT).Specific.Value = doc.DocNum.ToString
            f.Items.Add("1", BoFormItemTypes.it_BUTTON).Specific.Caption = "OK"
            _Forms.Register(f)
            RaiseItemEvent(f, "", BoEventTypes.et_FORM_LOAD, -1, "", False)
        End Sub
    End Class

    ''' <summary>The event types an add-on listens to, each with its form types.</summary>
    Partial Public Class EventFilters
        Implements IEnumerable
        Private ReadOnly _List As New List(Of EventFilter)

        Public Function Add(ByVal EventType As BoEventTypes) As EventFilter
            Dim f As New EventFilter(EventType)
            _List.Add(f)
            Return f
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _List.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Object) As EventFilter
            Return _List(CInt(Index))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _List.GetEnumerator()
        End Function
    End Class

    Partial Public Class EventFilter
        Private ReadOnly _Types As New List(Of FormType)
        Public ReadOnly Property EventType As BoEventTypes

        Friend Sub New(ByVal pType As BoEventTypes)
            _EventType = pType
        End Sub

        Public Function AddEx(ByVal FormType As String) As FormType
            Dim t As New FormType With {.StringValue = FormType}
            _Types.Add(t)
            Return t
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _Types.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Object) As FormType
            Return _Types(CInt(Index))
        End Function
    End Class

    Partial Public Class FormType
        Public Property StringValue As String = ""
    End Class

    Partial Public Class Form
        Private _Menu As Menus

        ''' <summary>The form's context menu (right click): add-ons add their entries to it; they go with the form.</summary>
        Public ReadOnly Property Menu As Menus
            Get
                If _Menu Is Nothing Then _Menu = New Menus(App, Nothing)
                Return _Menu
            End Get
        End Property

        ''' <summary>The form closed: its context menu's entries leave the client.</summary>
        Friend Sub DropMenu()
            While _Menu IsNot Nothing AndAlso _Menu.Count > 0
                _Menu.RemoveEx(_Menu.Item(0).UID)
            End While
        End Sub
    End Class

    Partial Public Class Forms
        Friend Function Exists(ByVal uid As String) As Boolean
            Return _Forms.Exists(Function(x) x.UniqueID = uid)
        End Function
    End Class

    Partial Public Class Grid
        Public ReadOnly Property CommonSetting As New CommonSetting
    End Class

    ''' <summary>Per-cell settings of a grid; rows and columns from 1. A cell set editable or not keeps that
    ''' setting whatever its column's.</summary>
    Partial Public Class CommonSetting
        Friend ReadOnly Cells As New Dictionary(Of String, Boolean)

        Public Sub SetCellEditable(ByVal Row As Integer, ByVal Col As Integer, ByVal Editable As Boolean)
            Cells(Row & "," & Col) = Editable
        End Sub
    End Class
End Namespace
