Imports System.IO

''' <summary>
''' A stand-in company file with the reference base's user tables (006's dvtc_BaseRef.o1umd), the SBOTools
''' connection and the ADO connection that 001's import classes use, and small files written on the fly.
''' </summary>
Friend Class LibHost
    Implements IDisposable

    ''' <summary>
    ''' Each host gets its own temporary folder, holding the company database and every file written
    ''' by File. Dispose deletes it.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "BaseRefLib_" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Comp As New SAPbobsCOM.Company
    Public ReadOnly Ado As New ADODB.Connection
    Public ReadOnly Status As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(Dir)
        Comp.CompanyDB = Path.Combine(Dir, "company.sqlite")
        If Comp.Connect() <> 0 Then Throw New Exception(Comp.GetLastErrorDescription)
        ' The shared SBOTools connection must point at this company before CheckInstall creates
        ' the user tables in it. Tests that share it cannot run in parallel.
        MG2S_SBOClass.SBOTools.SBOcomp = Comp
        MG2S_SBOClass.SBOTools.CheckInstall(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dvtc_BaseRef.o1umd"), True, False, True, False)
        ' Opened on the same database path as the company, so ADO reads see the rows written
        ' through the DI connection.
        Ado.Open(Comp.CompanyDB)
    End Sub

    ''' <summary>
    ''' Given as the status-bar callback. Every message is kept, whatever pIsError says.
    ''' </summary>
    Public Sub StatusBar(ByVal pMessage As String, ByVal pIsError As Boolean)
        Status.Add(pMessage)
    End Sub

    ''' <summary>Writes a text file (lines joined with CR LF) and returns its path.</summary>
    Public Function File(ByVal name As String, ParamArray lines As String()) As String
        Dim p As String = Path.Combine(Dir, name)
        ' Every line, the last included, ends with CR LF. File("c.csv", "") therefore writes a
        ' lone CR LF, which LoadFile reports as empty.
        IO.File.WriteAllText(p, String.Join(vbCrLf, lines) & vbCrLf, Text.Encoding.GetEncoding("iso-8859-1"))
        Return p
    End Function

    Public Sub Exec(ByVal sql As String, ParamArray values As Object())
        Dim rs As SAPbobsCOM.Recordset = Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' The values fill @p0, @p1 and so on, in the order they are passed.
        rs.DoQuery(sql, values)
    End Sub

    Public Function Articles() As B1_SolriTix_BaseRefLib.clsArticleForBaseRef
        Return New B1_SolriTix_BaseRefLib.clsArticleForBaseRef("BaseRefTests", Comp, Ado, AddressOf StatusBar)
    End Function

    ''' <summary>
    ''' Builds a separator-based format. By default it has a header line and a start line of 0.
    ''' </summary>
    Public Shared Function Fmt(ByVal sep As String, Optional ByVal header As Boolean = True, Optional ByVal start As Integer = 0) As B1_SolriTix_BaseRefLib.clsObjectForBaseRef.str_FileFormat
        Dim f As B1_SolriTix_BaseRefLib.clsObjectForBaseRef.str_FileFormat
        f.format = B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format.Separateur
        f.Separateur = sep
        f.HasColName = header
        f.startdata = start
        Return f
    End Function

    ''' <summary>
    ''' ADO is closed before the company disconnects. A failure to delete the folder is swallowed,
    ''' so disposal never throws for it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Ado.Close()
        Comp.Disconnect()
        Try
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub
End Class
