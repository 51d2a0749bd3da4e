''' <summary>
''' Start of the add-on: the SAP Business One client starts it with the connection string as its
''' first argument. It connects, installs and adds the menus of every module, then hands the
''' client's events to the modules until the client shuts down.
''' </summary>
Public Module AddOnMain

    ''' <summary>
    ''' Connects to the running SAP Business One client and stores the application, company and
    ''' forms in the shared clsModules and SBOTools state. Each loaded module then installs itself
    ''' and adds its menus. Main blocks on ShutDown while the client's events are passed to every
    ''' module in list order, until a shutdown closes each module's menus and releases Main.
    ''' </summary>
    Private WithEvents SBOapp As SAPbouiCOM.Application
    Private ShutDown As New Threading.ManualResetEvent(False)

    Public Sub Main(ByVal args As String())
        ShutDown.Reset()
        Dim SboGuiApi As New SAPbouiCOM.SboGuiApi
        SboGuiApi.Connect(args(0))
        SBOapp = SboGuiApi.GetApplication()

        clsModules.AppName = My.Application.Info.AssemblyName
        MG2S_SBOClass.SBOTools.AppName = clsModules.AppName
        clsModules.sboapp = SBOapp
        clsModules.sboforms = SBOapp.Forms
        MG2S_SBOClass.SBOTools.SBOapp = SBOapp
        MG2S_SBOClass.SBOTools.SBOcomp = SBOapp.Company.GetDICompany()
        clsModules.sbocomp = MG2S_SBOClass.SBOTools.SBOcomp
        ' The data source is the server name joined to the company database by a path separator,
        ' so server "SRV" and database "DB" give "SRV\DB".
        clsModules.ADOcnSBO.Open("Data Source=" & IO.Path.Combine(clsModules.sbocomp.Server, clsModules.sbocomp.CompanyDB))

        clsModules.LoadModules()
        For Each oModule As clsModules In clsModules.Modules
            Dim Modif As Boolean = False
            ' An install failure is only reported on the status bar; the SQL install and the menus
            ' of that module still run.
            If Not oModule.CheckInstall(Modif) Then
                SBOapp.SetStatusBarMessage(clsModules.AppName & " : " & oModule.ModuleName & " : installation : " & oModule.getLastError(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            End If
            If Not oModule.CheckSQLInstall() Then
                SBOapp.SetStatusBarMessage(clsModules.AppName & " : " & oModule.ModuleName & " : installation SQL : " & oModule.getLastError(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            End If
            oModule.InitMenu()
        Next

        ' Main waits here while the handlers below do the work, until SBOapp_AppEvent sets
        ' ShutDown.
        ShutDown.WaitOne()
    End Sub

    ''' <summary>
    ''' BubbleEvent is passed by reference to each module in turn, so a False set by one module is
    ''' seen by later modules and cancels the event in the client.
    ''' </summary>
    Private Sub SBOapp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.ItemEvent
        For Each oModule As clsModules In clsModules.Modules
            oModule.SBOapp_ItemEvent(FormUID, pVal, BubbleEvent)
        Next
    End Sub

    Private Sub SBOapp_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.MenuEvent
        For Each oModule As clsModules In clsModules.Modules
            oModule.SBOapp_MenuEvent(pVal, BubbleEvent)
        Next
    End Sub

    Private Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOapp.FormDataEvent
        For Each oModule As clsModules In clsModules.Modules
            oModule.SBOapp_FormDataEvent(BusinessObjectInfo, BubbleEvent)
        Next
    End Sub

    Private Sub SBOapp_RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean) Handles SBOapp.RightClickEvent
        For Each oModule As clsModules In clsModules.Modules
            oModule.SBOapp_RightClickEvent(eventInfo, BubbleEvent)
        Next
    End Sub

    Private Sub SBOapp_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles SBOapp.AppEvent
        ' Only a client shutdown ends the add-on; other application events are ignored.
        If EventType = SAPbouiCOM.BoAppEventTypes.aet_ShutDown Then
            For Each oModule As clsModules In clsModules.Modules
                oModule.CloseMenu()
            Next
            ShutDown.Set()
        End If
    End Sub

End Module
