' Abstract base for the add-on's modules. It holds the client application, company and forms
' objects shared by all modules, plus per-instance error state and a collection of managed forms.
' LoadModules fills the shared Modules collection from an option string, and each module overrides
' the event, menu and install hooks. Assigning sbocomp also derives the HANA and multi-branch
' flags, so it must happen after connecting and before code reads those flags. The article import
' helper is built lazily from the shared values present at its first use.
Imports System.Collections.ObjectModel
Imports SBW = MG2S_SBOClass.SBOTools

Public MustInherit Class clsModules

    'The name of the module (the 'main' diff with versionning)'
    Public ModuleName As String = "<indéfini>"
    'The name of the Addon that contain this module'
    Public Shared AppName As String
    'The list of form managed in Sbo'
    Public ColSboForms As New Collection

    Public Shared sboapp As SAPbouiCOM.Application
    Private Shared _SboComp As SAPbobsCOM.Company
    ''' <summary>
    ''' The setter reads the company at once, so it needs a connected company object, and it only
    ''' ever raises GereMultiSociete to True, never clearing it. For example, Version 930000 with
    ''' MltpBrnchs = 'Y' sets the flag, while Version 910000 does not, because the test is strictly
    ''' greater.
    ''' </summary>
    Public Shared Property sbocomp() As SAPbobsCOM.Company
        Get
            Return _SboComp
        End Get
        Set(ByVal value As SAPbobsCOM.Company)
            _SboComp = value
            ''''' -- Pour savoir si c'est du hana, on le sait uniquement sur le '
            ''''' -- sboCompany. (ie : après connexion !)'
            isB1HVersion = (_SboComp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB)
            '''' /!\~ On surveille la version hana ... mais à partir de 9.1 _SboComp.Version retourne une culture incorrecte.

            If _SboComp.Version > 910000 AndAlso SBW.GetSelect("Select 1 from OADM where ""MltpBrnchs""='Y'") = "1" Then
                GereMultiSociete = True
            End If

        End Set
    End Property
    Public Shared sboforms As SAPbouiCOM.Forms
    Protected LastErrorDescription As String
    Protected LastErrorCode As Integer
    Protected LastErrorSource As String
    Protected LastStackTrace As String

#Region "FROM V4"

    Public Shared LogoFileRightClick As String = ""
    Public Shared isB1HVersion As Boolean = False
    ''' <summary>
    ''' Created here but not opened; it is handed as is to the article import helper.
    ''' </summary>
    Public Shared ADOcnSBO As ADODB.Connection = New ADODB.Connection()
    Public Shared GereMultiSociete As Boolean = False

#Region "FROM V6"

    Public Shared Modules As New Collection
    Public Shared Sub LoadModules(Optional ByVal Options As String = "DEBUG")

        ' The sales module is loaded whatever the option string.
        Modules.Add(New clsModuleVente)
        ' This test is case-sensitive while the others use ToUpper, so "debug" falls to the else
        ' branch. For example, "achat,baseref" loads Vente, Achat and BaseReference in that order.
        If Options.Contains("DEBUG") Then
            Modules.Add(New clsModuleAchat)
            Modules.Add(New clsModuleBaseReference)
        Else
            If Options.ToUpper.Contains("ACHAT") Then
                SBW.AddLog("Loading module achat...", SBW.iDebugLevel.DEBUG_LOW)
                Modules.Add(New clsModuleAchat)
            End If
            If Options.ToUpper.Contains("BASEREF") Then
                SBW.AddLog("Loading module BASEREF...", SBW.iDebugLevel.DEBUG_LOW)
                Modules.Add(New clsModuleBaseReference)
            End If
        End If

    End Sub

#End Region
#End Region

#Region "Methods"

    Public Overridable Sub SBOapp_RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)


    End Sub

    Public MustOverride Sub SBOapp_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef bubbleEvent As Boolean)

    Public MustOverride Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

    Public MustOverride Sub SBOapp_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

    Public MustOverride Function CheckInstall(ByRef Modif As Boolean) As Boolean

    Public Overridable Function CheckSQLInstall(Optional ByVal pForce As Boolean = False) As Boolean
        Return True
    End Function

    Public Overridable Sub InitMenu()

    End Sub

    Public Overridable Sub CloseMenu()

    End Sub

#End Region

    Public Function getLastError() As String
        ' For example, code -1 with description "Boom" gives "#Err:-1 : Boom (Source : ... ;
        ' StackTrace=...)".
        Return "#Err:" & LastErrorCode.ToString & " : " & LastErrorDescription & " (Source : " & LastErrorSource & " ; StackTrace=" & LastStackTrace & ")"
    End Function

    Protected Sub ShowLastError()
        ' AppName is prepended directly, with no separator.
        SBW.StatusBarSetText(AppName & getLastError(), SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
    End Sub

    ''' <summary>
    ''' Handlers call this so that getLastError reflects only the latest failure.
    ''' </summary>
    Protected Sub ResetError()
        LastErrorDescription = ""
        LastErrorCode = 0
        LastErrorSource = ""
        LastStackTrace = ""
    End Sub

    ''' <summary>
    ''' Lance le setstatusBar de SBOTOOLS
    ''' </summary>
    ''' <param name="pMessage">Message à afficher</param>
    ''' <param name="pIsError">Si c'est en tant que erreur ou information (False -> information)</param>
    ''' <remarks></remarks>
    Public Shared Sub SetStatusBar(pMessage As String, pIsError As Boolean)
        ' Errors stay on the status bar for the medium duration and information for the short one;
        ' CInt is needed because IIf returns Object.
        SBW.SetStatusBarMessage(pMessage, CInt(IIf(pIsError, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoMessageTime.bmt_Short)), pIsError)
    End Sub

    Public Sub New()
        ' Every module constructed rewrites this shared path with the same value.
        LogoFileRightClick = System.Windows.Forms.Application.StartupPath & "\petitLogoO.jpg"
    End Sub

    Private Shared _ImportArticle As B1_SolriTix_BaseRefLib.clsArticleForBaseRef = Nothing

    Public Shared ReadOnly Property SharedTools_ImportArticle() As B1_SolriTix_BaseRefLib.clsArticleForBaseRef
        Get
            ' The helper is created once, on first access, with AppName, sbocomp and ADOcnSBO as
            ' they are at that moment, so those must be set beforehand.
            If _ImportArticle Is Nothing Then
                _ImportArticle = New B1_SolriTix_BaseRefLib.clsArticleForBaseRef(AppName, sbocomp, ADOcnSBO, AddressOf clsModules.SetStatusBar)
            End If
            Return _ImportArticle
        End Get
    End Property

End Class
