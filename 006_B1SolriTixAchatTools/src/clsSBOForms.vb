' Base class for forms managed by a module. The module matches incoming events to FormUID and
' calls the hooks here, which are empty by default, so a subclass overrides only the ones it
' needs. Form_Load must set FormUID and SBOForm for that matching to work.
Imports SBOW = MG2S_SBOClass.SBOTools

Public MustInherit Class clsSBOForms
    
    Public FormUID As String
    Public SBOForm As SAPbouiCOM.Form


    Public MustOverride Sub Form_Load(Optional ByVal pformUid As String = "")

#Region "Events"
    Public Overridable Sub Form_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

    End Sub
    Public Overridable Sub Form_RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)

    End Sub
    Public Overridable Sub Form_BeforeItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

    End Sub
    Public Overridable Sub Form_MenuEvents(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean)

    End Sub
    Public Overridable Sub Form_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    End Sub
#End Region

    ''' <summary>
    ''' Protected, so only subclasses can create instances.
    ''' </summary>
    Protected Sub New()

    End Sub


End Class
