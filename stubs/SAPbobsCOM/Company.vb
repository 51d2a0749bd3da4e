' Stand-in for SAPbobsCOM.Company, the DI API connection to an SAP Business One company.
' Here the company database is a SQLite file (CompanyDB, or Server\CompanyDB when Server is a folder);
' Connect runs every schema\*.sql file beside this assembly (CREATE TABLE IF NOT EXISTS ...) on it.
' The server type answers HANA, so the project's code takes its HANA branches ("||", FROM DUMMY).
Imports Microsoft.Data.Sqlite

Namespace SAPbobsCOM
    Partial Public Class Company
        Public Property Server As String = ""
        Public Property CompanyDB As String = ""
        Public Property UserName As String = "manager"
        Public Property Password As String = ""
        Public Property DbUserName As String = ""
        Public Property DbPassword As String = ""
        Public Property LicenseServer As String = ""
        Public Property UseTrusted As Boolean = False
        Public Property DbServerType As BoDataServerTypes = BoDataServerTypes.dst_HANADB
        ''' <summary>Version of the DI API (10.0 FP 2011).</summary>
        Public ReadOnly Property Version As Integer = 1000110

        Private _Cn As SqliteConnection
        Private _Tx As SqliteTransaction
        Private _LastErrCode As Integer = 0
        Private _LastErrDesc As String = ""
        Private _NewObjectKey As String = ""
        Private _NewObjectType As String = ""

        Private Shared _SqliteReady As Boolean = False

        ''' <summary>Stand-in only: the SQLite file that holds this company.</summary>
        Public ReadOnly Property DatabaseFile As String
            Get
                If Server <> "" AndAlso IO.Directory.Exists(Server) AndAlso Not IO.Path.IsPathRooted(CompanyDB) Then
                    Return IO.Path.Combine(Server, CompanyDB)
                End If
                Return CompanyDB
            End Get
        End Property

        Public ReadOnly Property Connected As Boolean
            Get
                Return _Cn IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property CompanyName As String
            Get
                Dim rs As New Recordset(Me)
                rs.DoQuery("SELECT ""CompnyName"" FROM OADM")
                Return If(rs.EoF, "", CStr(rs.Fields.Item(0).Value))
            End Get
        End Property

        ''' <summary>Opens the company file (created if missing) and lays the stand-in's schema on it. 0 when connected.</summary>
        Public Function Connect() As Integer
            Try
                If Not _SqliteReady Then
                    SQLitePCL.Batteries_V2.Init()
                    _SqliteReady = True
                End If
                If DatabaseFile = "" Then Return SetError(-111, "No company database given")
                _Cn = New SqliteConnection("Data Source=" & DatabaseFile & ";Default Timeout=30")
                _Cn.Open()
                _Cn.CreateFunction("LEFT_", Function(s As String, n As Long) If(s Is Nothing, Nothing, s.Substring(0, CInt(Math.Min(n, s.Length)))))
                ' HANA's ADD_DAYS(date, n), in the stand-in's stored date form.
                _Cn.CreateFunction("ADD_DAYS", Function(d As String, n As Double) If(d Is Nothing, Nothing, Date.Parse(d, Globalization.CultureInfo.InvariantCulture).AddDays(n).ToString("yyyy-MM-dd")))
                ' Beside this assembly where it was loaded from (CodeBase: test runners may run a shadow copy).
                Dim dir As String = IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(Company).Assembly.CodeBase).LocalPath), "schema")
                If IO.Directory.Exists(dir) Then
                    Dim files As String() = IO.Directory.GetFiles(dir, "*.sql")
                    Array.Sort(files, StringComparer.Ordinal)
                    For Each f As String In files
                        Using cmd As SqliteCommand = NewCommand(IO.File.ReadAllText(f))
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                End If
                Return SetError(0, "")
            Catch ex As Exception
                If _Cn IsNot Nothing Then _Cn.Dispose()
                _Cn = Nothing
                Return SetError(-1, ex.Message)
            End Try
        End Function

        Public Sub Disconnect()
            If _Tx IsNot Nothing Then _Tx.Rollback() : _Tx = Nothing
            If _Cn IsNot Nothing Then _Cn.Dispose()
            _Cn = Nothing
        End Sub

        Public Sub StartTransaction()
            If _Tx IsNot Nothing Then Throw New Runtime.InteropServices.COMException("Transaction already started", -1)
            _Tx = Cn.BeginTransaction()
        End Sub

        Public Sub EndTransaction(ByVal endType As BoWfTransOpt)
            If _Tx Is Nothing Then Throw New Runtime.InteropServices.COMException("No active transaction", -1)
            If endType = BoWfTransOpt.wf_Commit Then _Tx.Commit() Else _Tx.Rollback()
            _Tx.Dispose()
            _Tx = Nothing
        End Sub

        Public ReadOnly Property InTransaction As Boolean
            Get
                Return _Tx IsNot Nothing
            End Get
        End Property

        ''' <summary>Creates a DI object. Types not handled here are created from the class of this assembly named
        ''' after the type without its leading "o" (oItems: Items), through its constructor (Company).</summary>
        Public Function GetBusinessObject(ByVal Object_Type As BoObjectTypes) As Object
            Select Case Object_Type
                Case BoObjectTypes.BoRecordset
                    Return New Recordset(Me)
                Case BoObjectTypes.BoBridge
                    Return New SBObob(Me)
                Case BoObjectTypes.oUserTables
                    Return New UserTablesMD(Me)
                Case BoObjectTypes.oUserFields
                    Return New UserFieldsMD(Me)
                Case BoObjectTypes.oUserKeys
                    Return New UserKeysMD(Me)
            End Select
            If Documents.TablesOf(Object_Type) IsNot Nothing Then Return New Documents(Me, Object_Type)
            Dim t As Type = GetType(Company).Assembly.GetType("SAPbobsCOM." & [Enum].GetName(GetType(BoObjectTypes), Object_Type).Substring(1), False, True)
            If t Is Nothing Then Throw New NotSupportedException("DI object type not in the stand-in: " & Object_Type.ToString)
            Return Activator.CreateInstance(t, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic, Nothing, New Object() {Me}, Nothing)
        End Function

        Public Function GetNewObjectKey() As String
            Return _NewObjectKey
        End Function

        Public Function GetNewObjectType() As String
            Return _NewObjectType
        End Function

        Public Function GetLastErrorCode() As Integer
            Return _LastErrCode
        End Function

        Public Function GetLastErrorDescription() As String
            Return _LastErrDesc
        End Function

        Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
            errCode = _LastErrCode
            errMsg = _LastErrDesc
        End Sub

        ' ---- stand-in plumbing shared by the DI objects ----

        Friend ReadOnly Property Cn As SqliteConnection
            Get
                If _Cn Is Nothing Then Throw New Runtime.InteropServices.COMException("Not connected to a company", -1)
                Return _Cn
            End Get
        End Property

        Friend Function SetError(ByVal code As Integer, ByVal msg As String) As Integer
            _LastErrCode = code
            _LastErrDesc = msg
            Return code
        End Function

        Friend Sub SetNewObject(ByVal key As String, ByVal objType As String)
            _NewObjectKey = key
            _NewObjectType = objType
        End Sub

        ''' <summary>A command on the company file, in the open transaction if any; values bound as @p0, @p1...</summary>
        Friend Const DecimalType As String = "\b(?:NUMERIC|DECIMAL)\s*\(\s*\d+\s*,\s*[1-9]\d*\s*\)"

        Friend Function NewCommand(ByVal sql As String, ParamArray values As Object()) As SqliteCommand
            Dim cmd As SqliteCommand = Cn.CreateCommand()
            ' A decimal type (NUMERIC/DECIMAL with a scale) is made REAL: SQLite's NUMERIC keeps a whole value as an
            ' integer and divides two integers as integers, where SQL Server's and HANA's decimals keep the fraction.
            cmd.CommandText = Text.RegularExpressions.Regex.Replace(sql, DecimalType, "REAL", Text.RegularExpressions.RegexOptions.IgnoreCase)
            cmd.Transaction = _Tx
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, ToDb(values(i)))
            Next
            Return cmd
        End Function

        Friend Function Execute(ByVal sql As String, ParamArray values As Object()) As Integer
            Using cmd As SqliteCommand = NewCommand(sql, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Friend Function Scalar(ByVal sql As String, ParamArray values As Object()) As Object
            Using cmd As SqliteCommand = NewCommand(sql, values)
                Dim o As Object = cmd.ExecuteScalar()
                Return If(o Is Nothing, DBNull.Value, o)
            End Using
        End Function

        ''' <summary>Column names and declared types of a table, in order (empty when it doesn't exist).</summary>
        Friend Function TableColumns(ByVal table As String) As List(Of KeyValuePair(Of String, String))
            Dim l As New List(Of KeyValuePair(Of String, String))
            Using cmd As SqliteCommand = NewCommand("SELECT name, type FROM pragma_table_info(@p0)", table)
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    While r.Read()
                        l.Add(New KeyValuePair(Of String, String)(r.GetString(0), r.GetString(1)))
                    End While
                End Using
            End Using
            Return l
        End Function

        Friend Shared Function ToDb(ByVal v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd")
            If TypeOf v Is [Enum] Then Return Convert.ToInt32(v)
            Return v
        End Function

        ''' <summary>Stand-in only: the one place where the project's SQL is made fit for SQLite. Only what a job's
        ''' query needs: SELECT TOP n (also in a sub-query); HANA's sys.columns (the columns of the company's tables); LEFT(s, n) (a keyword
        ''' in SQLite: called as the connection's function LEFT_); CAST('yyyyMMdd' AS DATETIME) (a date as stored here).</summary>
        Public Shared Function TranslateSql(ByVal sql As String) As String
            sql = Text.RegularExpressions.Regex.Replace(sql, "\bsys\.columns\b", "(SELECT m.name AS table_name, p.name AS column_name, (SELECT file FROM pragma_database_list WHERE name='main') AS schema_name FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type='table')", Text.RegularExpressions.RegexOptions.IgnoreCase)
            sql = Text.RegularExpressions.Regex.Replace(sql, "\bLEFT\s*\(", "LEFT_(", Text.RegularExpressions.RegexOptions.IgnoreCase)
            sql = Text.RegularExpressions.Regex.Replace(sql, "\bCAST\s*\(\s*'(\d{4})-?(\d{2})-?(\d{2})'\s+AS\s+(?:DATETIME|DATE|TIMESTAMP)\s*\)", "'$1-$2-$3'", Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' SELECT TOP n of the statement, or of a sub-query in parentheses.
            Const top As String = "(^\s*|\(\s*)(SELECT\s+(?:DISTINCT\s+)?)TOP\s+(\d+)\s+"
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(sql, top, Text.RegularExpressions.RegexOptions.IgnoreCase)
            While m.Success
                Dim head As String = sql.Substring(0, m.Index) & m.Groups(1).Value & m.Groups(2).Value
                If m.Groups(1).Value.StartsWith("(") Then
                    Dim close As Integer = SqlScript.Closing(sql, m.Index)
                    sql = head & sql.Substring(m.Index + m.Length, close - m.Index - m.Length) & " LIMIT " & m.Groups(3).Value & sql.Substring(close)
                Else
                    sql = head & sql.Substring(m.Length).TrimEnd(" "c, ";"c, vbCr(0), vbLf(0)) & " LIMIT " & m.Groups(3).Value
                End If
                m = Text.RegularExpressions.Regex.Match(sql, top, Text.RegularExpressions.RegexOptions.IgnoreCase)
            End While
            ' UPDATE alias SET alias.col = ... FROM table alias INNER JOIN other ON cond [WHERE w] (HANA): SQLite's UPDATE table
            ' AS alias SET col = ... FROM other WHERE (cond) [AND (w)].
            m = Text.RegularExpressions.Regex.Match(sql, "^\s*UPDATE\s+(\w+)\s+SET\s+(.+?)\s+FROM\s+(""[^""]+""|\w+)\s+\1\s+INNER\s+JOIN\s+(.+?)\s+ON\s+(.+?)(?:\s+WHERE\s+(.+))?$",
                                                     Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
            If m.Success Then
                sql = "UPDATE " & m.Groups(3).Value & " AS " & m.Groups(1).Value & " SET " &
                      Text.RegularExpressions.Regex.Replace(m.Groups(2).Value, "\b" & m.Groups(1).Value & "\.", "") & " FROM " & m.Groups(4).Value &
                      " WHERE (" & m.Groups(5).Value & ")" & If(m.Groups(6).Success, " AND (" & m.Groups(6).Value & ")", "")
            End If
            Return sql
        End Function

        ''' <summary>Kind of a column from its declared type (or, for an expression, from its first value).</summary>
        Friend Shared Function KindOf(ByVal declType As String, ByVal sample As Object) As BoFieldTypes
            Dim d As String = If(declType, "").ToUpperInvariant
            If d <> "" Then
                If d.Contains("INT") Then Return BoFieldTypes.db_Numeric
                If d.Contains("NUM") OrElse d.Contains("DEC") OrElse d.Contains("REAL") OrElse d.Contains("FLOA") OrElse d.Contains("DOUB") Then Return BoFieldTypes.db_Float
                If d.Contains("DATE") OrElse d.Contains("TIME") Then Return BoFieldTypes.db_Date
                If d.Contains("CLOB") Then Return BoFieldTypes.db_Memo
                Return BoFieldTypes.db_Alpha
            End If
            If TypeOf sample Is Long Then Return BoFieldTypes.db_Numeric
            If TypeOf sample Is Double Then Return BoFieldTypes.db_Float
            Return BoFieldTypes.db_Alpha
        End Function

        ''' <summary>A stored value as the DI API hands it: Integer, Double, Date or String; NULL as 0, 0.0, 1899-12-30 or "".</summary>
        Friend Shared Function FromDb(ByVal v As Object, ByVal kind As BoFieldTypes) As Object
            Dim isNull As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
            Select Case kind
                Case BoFieldTypes.db_Numeric
                    If isNull Then Return 0
                    If TypeOf v Is String Then
                        Dim l As Long
                        If Long.TryParse(CStr(v), l) Then v = l Else Return v
                    End If
                    Dim n As Long = Convert.ToInt64(v)
                    If n >= Integer.MinValue AndAlso n <= Integer.MaxValue Then Return CInt(n)
                    Return n
                Case BoFieldTypes.db_Float
                    If isNull Then Return 0.0
                    If TypeOf v Is String Then
                        Dim d As Double
                        If Double.TryParse(CStr(v), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
                        Return v
                    End If
                    Return Convert.ToDouble(v)
                Case BoFieldTypes.db_Date
                    If isNull Then Return #12/30/1899#
                    If TypeOf v Is String OrElse TypeOf v Is Long Then ' text, or yyyyMMdd taken as a number by the DATE column
                        Dim d As Date
                        If Date.TryParseExact(CStr(v), New String() {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss", "yyyyMMdd"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
                    End If
                    Return v
                Case Else
                    If isNull Then Return ""
                    If TypeOf v Is Double Then Return CDbl(v).ToString(Globalization.CultureInfo.InvariantCulture)
                    Return v.ToString
            End Select
        End Function
    End Class
End Namespace
