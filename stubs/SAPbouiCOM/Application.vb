' Plain stand-in for the SAP Business One client as its UI API (SAPbouiCOM) shows it to an add-on: SboGuiApi,
' Application (events, forms, menus, message box, status bar, batch actions), Company, Menus/MenuItem, StatusBar.
' No window is shown. The host (an example or a test) starts the client on a company file with
' Application.Start(file); an add-on reaches it through SboGuiApi.Connect(file). What a person does in the client
' goes through the UI API members the code already uses (ActivateMenuItem, Item.Click, ...), which raise the
' client's events (before and after action); the events the client raises by itself have a Raise... member here.
' MessageBox answers its default button, or the next answer that the host queued in NextAnswers.
Namespace SAPbouiCOM
    Partial Public Class SboGuiApi
        Private _App As Application

        ''' <summary>Connects to the running client; the connection string names the company database file.</summary>
        Public Sub Connect(ByVal sConnectionString As String)
            _App = Application.Start(sConnectionString)
        End Sub

        Public Function GetApplication(Optional ByVal AppID As Integer = -1) As Application
            If _App Is Nothing Then Throw New Runtime.InteropServices.COMException("Not connected to the client", -1)
            Return _App
        End Function
    End Class

    Partial Public Class Application
        Public Event ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Public Event FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Public Event RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        Public Event AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes)

        Private Shared ReadOnly _Running As New Dictionary(Of String, Application)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Company As Company
        Public ReadOnly Property Forms As Forms
        Public ReadOnly Property Menus As Menus
        Public ReadOnly Property StatusBar As StatusBar

        ''' <summary>Stand-in only: the answers (button numbers) that the next message boxes give, in order.</summary>
        Public ReadOnly NextAnswers As New Queue(Of Integer)
        ''' <summary>Stand-in only: every message box and status bar text shown, in order.</summary>
        Public ReadOnly Messages As New List(Of String)

        Friend ReadOnly MenuIndex As New Dictionary(Of String, MenuItem)
        ''' <summary>How many event handlers are running: a value typed in (DataTable.SetValue, EditText.Value)
        ''' outside of them is a person's, and raises the client's events; inside, it is the add-on's code.</summary>
        Friend InHandlers As Integer = 0
        Private _LastBatchResults As String = ""

        ''' <summary>Stand-in only: starts the client on a company database file, or returns the client already running on it.</summary>
        Public Shared Function Start(ByVal companyFile As String) As Application
            SyncLock _Running
                Dim key As String = IO.Path.GetFullPath(companyFile)
                If Not _Running.ContainsKey(key) Then _Running(key) = New Application(key)
                Return _Running(key)
            End SyncLock
        End Function

        Private Sub New(ByVal companyFile As String)
            _Company = New Company(companyFile)
            _Forms = New Forms(Me)
            _Menus = New Menus(Me, Nothing)
            _StatusBar = New StatusBar(Me)
            ' The client's own top menus that add-ons hang their entries on.
            _Menus.Add("43520", "Modules", BoMenuType.mt_POPUP, 0)
            _Menus.Item("43520").SubMenus.Add("2304", "Achats", BoMenuType.mt_POPUP, 0)
            _Menus.Item("43520").SubMenus.Add("2048", "Ventes", BoMenuType.mt_POPUP, 1)
            _Menus.Item("43520").SubMenus.Add("3072", "Stocks", BoMenuType.mt_POPUP, 2)
            ' The client's main menu form (type 169, the stand-in's UID), open from the start: the active form when no other is.
            _Forms.Register(New Form(Me) With {.UniqueID = "F_169_0", .TypeEx = "169", .Type = 169})
        End Sub

        ''' <summary>Stand-in only: a person closes the client. Add-ons get aet_ShutDown.</summary>
        Public Sub ShutDown()
            SyncLock _Running
                _Running.Remove(_Company.DatabaseFile)
            End SyncLock
            RaiseEvent AppEvent(BoAppEventTypes.aet_ShutDown)
            _Company.Close()
        End Sub

        Public Function MessageBox(ByVal Text As String, Optional ByVal DefaultBtn As Integer = 1, Optional ByVal Btn1Caption As String = "Ok", Optional ByVal Btn2Caption As String = "", Optional ByVal Btn3Caption As String = "") As Integer
            SyncLock Messages
                Messages.Add(Text)
                Console.WriteLine("[SAP message] " & Text)
                If NextAnswers.Count > 0 Then Return NextAnswers.Dequeue()
            End SyncLock
            Return DefaultBtn
        End Function

        Public Sub SetStatusBarMessage(ByVal Text As String, Optional ByVal Seconds As BoMessageTime = BoMessageTime.bmt_Short, Optional ByVal IsError As Boolean = True)
            ShowStatus(Text)
        End Sub

        Friend Sub ShowStatus(ByVal Text As String)
            SyncLock Messages
                Messages.Add(Text)
                Console.WriteLine("[SAP status] " & Text)
            End SyncLock
        End Sub

        ''' <summary>Runs the actions of a batch XML (forms added from .srf XML: see Form.LoadFromXml).</summary>
        Public Sub LoadBatchActions(ByRef XmlStr As String)
            Dim doc As New Xml.XmlDocument
            doc.LoadXml(XmlStr)
            Dim added As New List(Of Form)
            For Each n As Xml.XmlElement In doc.SelectNodes("/Application/forms/action[@type='add']/form")
                Dim f As Form = Form.LoadFromXml(Me, n)
                _Forms.Register(f)
                added.Add(f)
            Next
            AddMenusFromXml(doc)
            UpdateFormsFromXml(doc)
            _LastBatchResults = "<?xml version=""1.0"" encoding=""UTF-16""?><result><errors/></result>"
            For Each f As Form In added
                RaiseItemEvent(f, "", BoEventTypes.et_FORM_LOAD, -1, "", False)
            Next
        End Sub

        Public Function GetLastBatchResults() As String
            Return _LastBatchResults
        End Function

        ''' <summary>What a person's choice of a menu entry does: MenuEvent before, then after unless refused.</summary>
        Public Sub ActivateMenuItem(ByVal MenuUID As String)
            Dim bubble As Boolean = True
            Dim ev As New SAPbouiCOM.MenuEvent With {.MenuUID = MenuUID, .BeforeAction = True}
            InHandlers += 1
            Try
                RaiseEvent MenuEvent(ev, bubble)
            Finally
                InHandlers -= 1
            End Try
            If Not bubble Then Return
            OpenDocumentForm(MenuUID)
            ev = New SAPbouiCOM.MenuEvent With {.MenuUID = MenuUID, .BeforeAction = False}
            InHandlers += 1
            Try
                RaiseEvent MenuEvent(ev, bubble)
            Finally
                InHandlers -= 1
            End Try
        End Sub

        ''' <summary>Stand-in only: the client's form data event (load, add, update...), before then after action.
        ''' Returns False when an add-on refused it in the before event.</summary>
        Public Function RaiseFormDataEvent(ByVal info As SAPbouiCOM.BusinessObjectInfo) As Boolean
            Dim bubble As Boolean = True
            info.BeforeAction = True
            InHandlers += 1
            Try
                RaiseEvent FormDataEvent(info, bubble)
            Finally
                InHandlers -= 1
            End Try
            If Not bubble Then Return False
            info.BeforeAction = False
            info.ActionSuccess = True
            InHandlers += 1
            Try
                RaiseEvent FormDataEvent(info, bubble)
            Finally
                InHandlers -= 1
            End Try
            Return True
        End Function

        ''' <summary>Stand-in only: a person's right click, before then after action. False when refused.</summary>
        Public Function RaiseRightClickEvent(ByVal info As SAPbouiCOM.ContextMenuInfo) As Boolean
            If Not RaiseRightClick(info, True) Then Return False
            RaiseRightClick(info, False)
            Return True
        End Function

        ''' <summary>Raises the right-click event, before or after action (then a success); returns BubbleEvent.</summary>
        Private Function RaiseRightClick(ByVal info As SAPbouiCOM.ContextMenuInfo, ByVal before As Boolean) As Boolean
            Dim bubble As Boolean = True
            info.BeforeAction = before
            If Not before Then info.ActionSuccess = True
            InHandlers += 1
            Try
                RaiseEvent RightClickEvent(info, bubble)
            Finally
                InHandlers -= 1
            End Try
            Return bubble
        End Function

        ''' <summary>Raises one item event of a form (before or after action); returns BubbleEvent.</summary>
        Friend Function RaiseItemEvent(ByVal f As Form, ByVal itemUID As String, ByVal type As BoEventTypes, ByVal row As Integer, ByVal colUID As String, ByVal before As Boolean) As Boolean
            Return RaiseItemEvent(New SAPbouiCOM.ItemEvent With {.FormUID = f.UniqueID, .FormTypeEx = f.TypeEx, .FormType = f.Type, .FormMode = f.Mode,
                .ItemUID = itemUID, .ColUID = colUID, .Row = row, .EventType = type, .BeforeAction = before, .ActionSuccess = Not before})
        End Function

        ''' <summary>Raises a prepared item event (of a class derived from ItemEvent, where the event needs it); returns BubbleEvent.</summary>
        Friend Function RaiseItemEvent(ByVal ev As SAPbouiCOM.ItemEvent) As Boolean
            Dim bubble As Boolean = True
            InHandlers += 1
            Try
                RaiseEvent ItemEvent(ev.FormUID, ev, bubble)
            Finally
                InHandlers -= 1
            End Try
            Return bubble
        End Function

        ''' <summary>Raises an item event before action, then after action unless refused; False when refused.</summary>
        Friend Function RaiseItemAction(ByVal f As Form, ByVal itemUID As String, ByVal type As BoEventTypes, ByVal row As Integer, ByVal colUID As String) As Boolean
            If Not RaiseItemEvent(f, itemUID, type, row, colUID, True) Then Return False
            RaiseItemEvent(f, itemUID, type, row, colUID, False)
            Return True
        End Function
    End Class

    ''' <summary>Stand-in for SAPbouiCOM.Company: the company the client is logged on to.</summary>
    Partial Public Class Company
        Private _DI As SAPbobsCOM.Company
        Friend ReadOnly DatabaseFile As String

        Friend Sub New(ByVal file As String)
            DatabaseFile = file
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return GetDICompany().CompanyName
            End Get
        End Property

        Public ReadOnly Property DatabaseName As String
            Get
                Return DatabaseFile
            End Get
        End Property

        ''' <summary>The client's own DI connection to the company.</summary>
        Public Function GetDICompany() As SAPbobsCOM.Company
            If _DI Is Nothing Then
                Dim c As New SAPbobsCOM.Company With {.CompanyDB = DatabaseFile, .DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB}
                If c.Connect() <> 0 Then Throw New Runtime.InteropServices.COMException(c.GetLastErrorDescription, -1)
                _DI = c
            End If
            Return _DI
        End Function

        Friend Sub Close()
            If _DI IsNot Nothing Then _DI.Disconnect()
            _DI = Nothing
        End Sub
    End Class

    Partial Public Class StatusBar
        Private ReadOnly _App As Application

        Friend Sub New(ByVal app As Application)
            _App = app
        End Sub

        Public Sub SetText(ByVal Text As String, Optional ByVal Seconds As BoMessageTime = BoMessageTime.bmt_Short, Optional ByVal Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
            _App.ShowStatus(Text)
        End Sub
    End Class

    Partial Public Class Menus
        Private ReadOnly _App As Application
        Private ReadOnly _Parent As MenuItem
        Private ReadOnly _Items As New List(Of MenuItem)

        Friend Sub New(ByVal app As Application, ByVal parent As MenuItem)
            _App = app
            _Parent = parent
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Items.Count
            End Get
        End Property

        ''' <summary>A menu entry by UID (anywhere in the client's menus) or by position in this menu.</summary>
        Public Function Item(ByVal Index As Object) As MenuItem
            If TypeOf Index Is String Then
                If Not _App.MenuIndex.ContainsKey(CStr(Index)) Then Throw New Runtime.InteropServices.COMException("Menu - Not found [" & CStr(Index) & "]", -1)
                Return _App.MenuIndex(CStr(Index))
            End If
            Return _Items(CInt(Index))
        End Function

        Public Function Exists(ByVal UniqueID As String) As Boolean
            SyncLock _App.MenuIndex
                Return _App.MenuIndex.ContainsKey(UniqueID)
            End SyncLock
        End Function

        Public Function Add(ByVal UniqueID As String, ByVal [String] As String, ByVal Type As BoMenuType, Optional ByVal Position As Integer = Integer.MaxValue) As MenuItem
            If _App.MenuIndex.ContainsKey(UniqueID) Then Throw New Runtime.InteropServices.COMException("Menu - Already exists [" & UniqueID & "]", -1)
            Dim m As New MenuItem(_App) With {.UID = UniqueID, .String = [String], .Type = Type}
            _Items.Insert(Math.Max(0, Math.Min(Position, _Items.Count)), m)
            _App.MenuIndex(UniqueID) = m
            Return m
        End Function

        ''' <summary>Removes an entry (with its sub-entries) from this menu or, as the client does, from anywhere in its menus.</summary>
        Public Sub RemoveEx(ByVal UniqueID As String)
            Dim m As MenuItem = _Items.Find(Function(x) x.UID = UniqueID)
            If m Is Nothing Then
                Dim owner As MenuItem = _App.MenuIndex.Values.FirstOrDefault(Function(p) p.SubMenus._Items.Exists(Function(x) x.UID = UniqueID))
                If owner Is Nothing Then Throw New Runtime.InteropServices.COMException("Menu - Not found [" & UniqueID & "]", -1)
                owner.SubMenus.RemoveEx(UniqueID)
                Return
            End If
            While m.SubMenus.Count > 0
                m.SubMenus.RemoveEx(m.SubMenus.Item(0).UID)
            End While
            _Items.Remove(m)
            _App.MenuIndex.Remove(UniqueID)
        End Sub
    End Class

    Partial Public Class MenuItem
        Public Property UID As String = ""
        Public Property [String] As String = ""
        Public Property Type As BoMenuType = BoMenuType.mt_STRING
        Public Property Enabled As Boolean = True
        Public Property Checked As Boolean = False
        Public Property Image As String = ""
        Public ReadOnly Property SubMenus As Menus

        Friend Sub New(ByVal app As Application)
            _SubMenus = New Menus(app, Me)
        End Sub
    End Class

    Partial Public Class ItemEvent
        Public Property FormUID As String = ""
        Public Property FormTypeEx As String = ""
        Public Property FormType As Integer = 0
        Public Property FormTypeCount As Integer = 1
        Public Property FormMode As Integer = 1
        Public Property ItemUID As String = ""
        Public Property ColUID As String = ""
        Public Property Row As Integer = -1
        Public Property EventType As BoEventTypes
        Public Property BeforeAction As Boolean
        Public Property ActionSuccess As Boolean
        Public Property InnerEvent As Boolean = False
        Public Property ItemChanged As Boolean = False
        Public Property CharPressed As Integer = 0
        Public Property Modifiers As Integer = 0
        Public Property PopUpIndicator As Integer = 0
    End Class

    Partial Public Class MenuEvent
        Public Property MenuUID As String = ""
        Public Property BeforeAction As Boolean
        Public Property InnerEvent As Boolean = False
    End Class

    Partial Public Class BusinessObjectInfo
        Public Property FormUID As String = ""
        Public Property FormTypeEx As String = ""
        Public Property Type As String = ""
        Public Property ObjectKey As String = ""
        Public Property EventType As BoEventTypes
        Public Property BeforeAction As Boolean
        Public Property ActionSuccess As Boolean
    End Class

    Partial Public Class ContextMenuInfo
        Public Property FormUID As String = ""
        Public Property ItemUID As String = ""
        Public Property ColUID As String = ""
        Public Property Row As Integer = -1
        Public Property EventType As BoEventTypes = BoEventTypes.et_RIGHT_CLICK
        Public Property BeforeAction As Boolean
        Public Property ActionSuccess As Boolean
    End Class
End Namespace
