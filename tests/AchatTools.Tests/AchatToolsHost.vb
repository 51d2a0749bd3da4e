Imports System.IO
Imports System.Threading
Imports B1_SolriTix_Achat_Tools

' The tests of 006 share the add-on's shared state (clsModules): they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the host's part for the tests of 006: a fresh company file (pPrepare may put data in it first), the
''' stand-in SAP client started on it, and 006 started from its own Sub Main as the client starts it (the file as
''' first argument), on its own thread. Ready when Main has installed every module and added their menus.
''' Dispose closes the client: the add-on closes its menus and its Main ends.
''' </summary>
Public Class AchatToolsHost
    Implements IDisposable

    Public ReadOnly File As String = Path.Combine(Path.GetTempPath(), "AchatTools_" & Guid.NewGuid.ToString("N") & ".sqlite")
    Public ReadOnly App As SAPbouiCOM.Application
    Public ReadOnly AddOn As Thread
    ''' <summary>What ended Main with an error, if anything.</summary>
    Public AddOnError As Exception
    Private ReadOnly _Comp As New SAPbobsCOM.Company

    Public Sub New(Optional ByVal pPrepare As Action(Of AchatToolsHost) = Nothing)
        _Comp.CompanyDB = File
        If _Comp.Connect() <> 0 Then Throw New Exception(_Comp.GetLastErrorDescription)
        ' Write-ahead log: the install's many statements each skip a rollback journal (a 006 start takes seconds, not 15).
        Exec("PRAGMA journal_mode=WAL")
        If pPrepare IsNot Nothing Then pPrepare(Me)
        App = SAPbouiCOM.Application.Start(File)
        clsModules.Modules.Clear()
        AddOn = New Thread(Sub()
                               Try
                                   AddOnMain.Main(New String() {File})
                               Catch ex As Exception
                                   AddOnError = ex
                               End Try
                           End Sub)
        AddOn.Start()
        ' Main adds the base reference's menus last (InitMenu of the last module loaded).
        Dim deadline As Date = Now.AddSeconds(60)
        While Not App.Menus.Exists("IXVINOR_DVT_REF_MainMenu")
            If Not AddOn.IsAlive Then Throw New Exception("006 ended while starting", AddOnError)
            If Now > deadline Then Throw New Exception("006 did not start")
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Runs a statement on the company file (values bound as @p0, @p1...).</summary>
    Public Sub Exec(ByVal sql As String, ParamArray values As Object())
        Dim rs As SAPbobsCOM.Recordset = _Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(sql, values)
    End Sub

    ''' <summary>The rows of a query on the company file, as the DI API gives the values.</summary>
    Public Function Rows(ByVal sql As String, ParamArray values As Object()) As List(Of Object())
        Dim rs As SAPbobsCOM.Recordset = _Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(sql, values)
        Dim l As New List(Of Object())
        While Not rs.EoF
            Dim r(rs.Fields.Count - 1) As Object
            For i As Integer = 0 To r.Length - 1
                r(i) = rs.Fields.Item(i).Value
            Next
            l.Add(r)
            rs.MoveNext()
        End While
        Return l
    End Function

    ''' <summary>The module of 006 of that class, as Main loaded it.</summary>
    Public Function ModuleOf(Of T As clsModules)() As T
        For Each m As clsModules In clsModules.Modules
            If TypeOf m Is T Then Return m
        Next
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        App.ShutDown()
        If Not AddOn.Join(TimeSpan.FromSeconds(30)) Then Throw New Exception("006 did not end on the client's shutdown")
        clsModules.ADOcnSBO.Close()
        _Comp.Disconnect()
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        For Each f As String In New String() {File, File & "-wal", File & "-shm"}
            IO.File.Delete(f)
        Next
    End Sub
End Class
