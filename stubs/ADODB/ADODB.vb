' Stand-in for ADODB (Microsoft ActiveX Data Objects, a Windows COM library): Connection.Open/Execute
' and the Recordset that Execute returns, run on the SQLite file of the SAP Business One stand-in's
' company database (the SQL run by the DI stand-in's SAPbobsCOM.SqlScript, made fit for SQLite by Company.TranslateSql).
' Only the members that the project's files call.
Imports Microsoft.Data.Sqlite

Namespace ADODB

  Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
  End Enum

  Public Class Connection
    Private _cn As SqliteConnection
    Public Property ConnectionString As String = ""
    Public Property CommandTimeout As Integer = 30

    ''' <summary>Opens the company database file named by "Data Source=" (or the whole string when it is a bare path).</summary>
    Public Sub Open(Optional ByVal ConnectionString As String = "", Optional ByVal UserID As String = "", Optional ByVal Password As String = "", Optional ByVal Options As Integer = -1)
      ' UserID, Password and Options are ignored in this stub, unlike ADODB, which hands them to
      ' the provider.
      If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
      Dim file As String = Me.ConnectionString
      If file.Contains("=") Then
        Dim b As New System.Data.Common.DbConnectionStringBuilder()
        b.ConnectionString = file
        file = ""
        For Each k As String In New String() {"Data Source", "DataSource", "Filename"}
          If b.ContainsKey(k) Then file = CStr(b(k)) : Exit For
        Next
        If file = "" Then Throw New ArgumentException("ADODB stand-in: no Data Source in the connection string")
      End If
      SQLitePCL.Batteries_V2.Init()
      _cn = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = file, .Mode = SqliteOpenMode.ReadWrite}.ToString())
      _cn.Open()
    End Sub

    Public ReadOnly Property State As Integer
      Get
        Return If(_cn IsNot Nothing AndAlso _cn.State = System.Data.ConnectionState.Open, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
      End Get
    End Property

    ''' <summary>Runs one statement; a query returns its rows in a Recordset.</summary>
    Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
      If State <> ObjectStateEnum.adStateOpen Then Throw New InvalidOperationException("ADODB stand-in: the connection is closed")
      Dim rs As Recordset = Nothing
      Dim n As Integer
      SAPbobsCOM.SqlScript.Run(Function(s) New SqliteCommand(s, _cn) With {.CommandTimeout = CommandTimeout}, CommandText,
        Sub(rd)
          rs = New Recordset(rd)
          n = rd.RecordsAffected
        End Sub)
      RecordsAffected = n
      Return rs
    End Function

    Public Sub Close()
      If _cn IsNot Nothing Then _cn.Dispose() : _cn = Nothing
    End Sub
  End Class

  ''' <summary>A forward list of the rows that Execute read.</summary>
  Public Class Recordset
    Private ReadOnly _names As New List(Of String)
    Private ReadOnly _rows As New List(Of Object())
    Private _pos As Integer = 0

    Friend Sub New(ByVal rd As SqliteDataReader)
      For i As Integer = 0 To rd.FieldCount - 1
        _names.Add(rd.GetName(i))
      Next
      While rd.Read()
        Dim r(rd.FieldCount - 1) As Object
        rd.GetValues(r)
        _rows.Add(r)
      End While
    End Sub

    Public ReadOnly Property EOF As Boolean
      Get
        Return _pos >= _rows.Count
      End Get
    End Property

    Public ReadOnly Property BOF As Boolean
      Get
        Return _rows.Count = 0 OrElse _pos < 0
      End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
      Get
        ' Gives the true row count whatever the cursor, unlike ADODB, where the default
        ' forward-only cursor gives -1.
        Return _rows.Count
      End Get
    End Property

    Public Sub MoveNext()
      ' Moving past the end raises no error here, unlike ADODB, which raises one when EOF is
      ' already true.
      _pos += 1
    End Sub

    Public Sub MoveFirst()
      _pos = 0
    End Sub

    Public ReadOnly Property Fields As Fields
      Get
        Return New Fields(Me)
      End Get
    End Property

    Friend ReadOnly Property Names As List(Of String)
      Get
        Return _names
      End Get
    End Property

    Friend Function Value(ByVal i As Integer) As Object
      If EOF Then Throw New InvalidOperationException("ADODB stand-in: no current record")
      Return _rows(_pos)(i)
    End Function

    Public Sub Close()
      ' Only the rows are dropped, so the field names stay readable and EOF turns true, unlike
      ' ADODB, which raises an error on use of a closed Recordset.
      _rows.Clear()
    End Sub
  End Class

  Public Class Fields
    Private ReadOnly _rs As Recordset

    Friend Sub New(ByVal rs As Recordset)
      _rs = rs
    End Sub

    Public ReadOnly Property Count As Integer
      Get
        Return _rs.Names.Count
      End Get
    End Property

    ''' <summary>A field by position or by name.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
      Get
        Dim i As Integer
        If TypeOf Index Is String Then
          i = _rs.Names.FindIndex(Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase))
          If i < 0 Then Throw New IndexOutOfRangeException("ADODB stand-in: no field " & CStr(Index))
        Else
          i = CInt(Index)
        End If
        Return New Field(_rs, i)
      End Get
    End Property
  End Class

  Public Class Field
    Private ReadOnly _rs As Recordset
    Private ReadOnly _i As Integer

    Friend Sub New(ByVal rs As Recordset, ByVal i As Integer)
      _rs = rs : _i = i
    End Sub

    Public ReadOnly Property Name As String
      Get
        Return _rs.Names(_i)
      End Get
    End Property

    Public ReadOnly Property Value As Object
      Get
        Return _rs.Value(_i)
      End Get
    End Property
  End Class

End Namespace
