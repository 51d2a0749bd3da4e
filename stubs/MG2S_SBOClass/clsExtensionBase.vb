' Stand-in for MG2S_SBOClass.clsExtensionBase, the base class of the plug-ins that the maker's extension
' host loads: the host hands each plug-in its client, company, forms and ADO connection, then calls
' CheckInstall and LoadFilter. Only the members that the plug-ins use.
Namespace MG2S_SBOClass
  Public MustInherit Class clsExtensionBase
    Public WithEvents sboapp As SAPbouiCOM.Application
    Public sbocomp As SAPbobsCOM.Company
    Public sboforms As SAPbouiCOM.Forms
    Public adocnSBO As ADODB.Connection

    Public LastErrorCode As Integer = 0
    Public LastErrorDesc As String = ""
    Public LasrErrorSource As String = ""

    ''' <summary>Installs what the plug-in needs; Modif tells whether anything was created.</summary>
    Public Overridable Function CheckInstall(ByRef Modif As Boolean) As Boolean
      Return True
    End Function

    ''' <summary>Adds the plug-in's event filters to the client's.</summary>
    Public Overridable Function LoadFilter() As Boolean
      Return True
    End Function
  End Class
End Namespace
