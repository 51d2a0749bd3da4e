' Stand-in for the maker's MG2S_CrystalInterface (Crystal Reports behind an interface): the members that
' 002 VelvoLix and 005 call. The working stand-in is IXVINOR_CrystalTools.
Namespace MG2S_CrystalInterface
  Public Interface ICrystalDefinition

    ''' <summary>Opens a report file.</summary>
    Function loadreport(ByVal pFileName As String) As ICrystalReport

    Interface ICrystalReport
      Inherits IDisposable

      Enum en_ReplaceConType
        None
        SAP_HANA
      End Enum

      Enum en_ModeCnx
        cnxOLEDB
        cnxODBC
      End Enum

      ''' <summary>The names of the report's parameters.</summary>
      ReadOnly Property Params As String()
      ''' <summary>A parameter's value; setting a parameter that the report lacks raises an error.</summary>
      Property ParamValue(ByVal pName As String) As Object
      ''' <summary>The connection type that the report's connections are turned into at logon.</summary>
      Property ReplaceConType As en_ReplaceConType
      Sub setLogon(ByVal pServer As String, ByVal pDatabase As String, ByVal pUser As String, ByVal pPassword As String, Optional ByVal pModeCnx As en_ModeCnx = en_ModeCnx.cnxOLEDB)
      Sub setTrustedLogon(ByVal pServer As String, ByVal pDatabase As String, ByVal pTrusted As Boolean)
      Function getRowsCount() As Integer
      Sub ExportToFile(ByVal pFileName As String)
      Sub PrintTo(ByVal pPrinterName As String, ByVal pCollate As Boolean, ByVal pCopies As Integer)
      ''' <summary>Shows the report in a window until it is closed.</summary>
      Sub Preview()
    End Interface

  End Interface
End Namespace
