Imports MG2S_SBOClass
Imports MG2S_ClassLib

''' <summary>
''' Start of the add-on: connects to the SAP Business One client with the connection string that the client
''' passes as first argument, installs the add-on's user tables, adds its menu entry (Achats) that opens a new
''' reception assistant, and runs until the client shuts down.
''' </summary>
Public Module modMain
    Public Const MenuUID As String = "SYMETIX_ASSRECEPT"

    Private WithEvents oSBOapp As SAPbouiCOM.Application
    Private oShutDown As Threading.ManualResetEvent

    Public Sub Main(ByVal args As String())
        oShutDown = New Threading.ManualResetEvent(False)
        Dim oGui As New SAPbouiCOM.SboGuiApi
        oGui.Connect(args(0))
        SBOTools.SBOapp = oGui.GetApplication()
        SBOTools.AppName = "B1SolriTixAssistantReception"
        SBOTools.SBOcomp = SBOApp.Company.GetDICompany()

        ' The add-on's own DI connection to the same company, for its transactions.
        SBOTools.SBOComp2 = New SAPbobsCOM.Company
        With SBOTools.SBOComp2
            .Server = SBOComp.Server
            .CompanyDB = SBOComp.CompanyDB
            .DbServerType = SBOComp.DbServerType
            .UserName = SBOComp.UserName
            .Password = SBOComp.Password
        End With
        If SBOComp2.Connect() <> 0 Then
            SBOApp.MessageBox("Connexion à la société impossible : " & SBOComp2.GetLastErrorDescription, 1, "Ok", "", "")
            Return
        End If

        SBOTools.CheckInstall(AppPath(True) & "dvtc_AssReception.o1umd")

        oSBOapp = SBOApp
        With SBOApp.Menus.Item("2304").SubMenus
            .Add(MenuUID, "Assistant de réception", SAPbouiCOM.BoMenuType.mt_STRING, .Count)
        End With

        oShutDown.WaitOne()
        SBOComp2.Disconnect()
    End Sub

    Private Sub oSBOapp_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles oSBOapp.MenuEvent
        If pVal.MenuUID = MenuUID AndAlso pVal.BeforeAction = False Then
            Dim oForm As New frmAssReception
            oForm.Show()
        End If
    End Sub

    Private Sub oSBOapp_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles oSBOapp.AppEvent
        Select Case EventType
            Case SAPbouiCOM.BoAppEventTypes.aet_ShutDown, SAPbouiCOM.BoAppEventTypes.aet_CompanyChanged, SAPbouiCOM.BoAppEventTypes.aet_ServerTerminition
                oShutDown.Set()
        End Select
    End Sub
End Module
