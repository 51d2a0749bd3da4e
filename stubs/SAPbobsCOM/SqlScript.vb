' Stand-in only: the small part of SAP HANA's SQLScript that the project's HANA branch sends to the server, run on
' the SQLite company file (used by Recordset.DoQuery, and so DataTable.ExecuteQuery, and by the ADODB stand-in).
' CREATE FUNCTION/PROCEDURE keeps the definition in the company file (table SQLSCRIPT_OBJECTS), DROP FUNCTION/PROCEDURE
' removes it; CALL "name"(args) runs a procedure; "name"(args) in a query runs a table function into a temporary
' table that the query reads in its place. A body: declarations "name type;" before BEGIN; statements split at ";";
' parameters and variables, ":name" or bare, bound as values (text or number as declared; a date as yyyy-MM-dd);
' SELECT ... INTO v1, v2 (first row; no row leaves them as they were); v := expr; IF cond THEN ... [ELSE ...] END IF;
' RETURN SELECT ...; any other statement run with the values bound. Every statement goes through Company.TranslateSql.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace SAPbobsCOM
    Public NotInheritable Class SqlScript
        Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Private Shared _Temp As Integer = 0

        Private Class Var
            Public ReadOnly Affinity As String
            Private ReadOnly _IsDate As Boolean
            Public Value As Object

            Public Sub New(ByVal type As String, ByVal v As Object)
                Affinity = If(Regex.IsMatch(type, "CHAR|TEXT|CLOB|DATE|TIME", RegexOptions.IgnoreCase), "TEXT", If(Regex.IsMatch(type, Company.DecimalType, RegexOptions.IgnoreCase), "REAL", "NUMERIC"))
                _IsDate = Regex.IsMatch(type, "DATE|TIME", RegexOptions.IgnoreCase)
                Assign(v)
            End Sub

            Public Sub Assign(ByVal v As Object)
                If TypeOf v Is DBNull Then v = Nothing
                If _IsDate AndAlso TypeOf v Is String AndAlso Regex.IsMatch(CStr(v), "^\d{8}$") Then v = CStr(v).Insert(6, "-").Insert(4, "-")
                Value = v
            End Sub
        End Class

        Private Class IfNode
            Public Cond As String
            Public [Then] As List(Of Object)
            Public [Else] As New List(Of Object)
        End Class

        ''' <summary>Runs one statement of the project's SQL: newCommand makes a command on the company file (in its open
        ''' transaction), read gets the rows (none for CREATE, DROP and CALL of a function or procedure).</summary>
        Public Shared Sub Run(ByVal newCommand As Func(Of String, SqliteCommand), ByVal sql As String, ByVal read As Action(Of SqliteDataReader))
            Dim temps As New List(Of String)
            Try
                Dim m As Match = Regex.Match(sql, "^\s*(CREATE|DROP)\s+(FUNCTION|PROCEDURE)\s+""?(\w+)""?", Opts)
                Dim c As Match = Regex.Match(sql, "^\s*CALL\s+""?(\w+)""?\s*\((.*)\)\s*;?\s*$", Opts)
                If m.Success AndAlso m.Groups(1).Value.ToUpperInvariant = "CREATE" Then
                    Exec(newCommand, "INSERT INTO SQLSCRIPT_OBJECTS (Name, Type, Definition) VALUES (@v0, @v1, @v2)", m.Groups(3).Value, m.Groups(2).Value.ToUpperInvariant, sql)
                    sql = ""
                ElseIf m.Success Then
                    ' A DROP of a name that is not stored deletes nothing and raises no error,
                    ' where HANA reports an invalid function or procedure name.
                    Exec(newCommand, "DELETE FROM SQLSCRIPT_OBJECTS WHERE Name = @v0 AND Type = @v1", m.Groups(3).Value, m.Groups(2).Value.ToUpperInvariant)
                    sql = ""
                ElseIf c.Success Then
                    ' A CALL gives the caller no rows, where HANA returns both the procedure's
                    ' result sets and its OUT parameters: here the procedure's plain SELECT
                    ' statements run without handing back their result, and its OUT parameters
                    ' stay inside it.
                    RunObject(newCommand, c.Groups(1).Value, Evaluate(newCommand, c.Groups(2).Value, Nothing, temps), temps)
                    sql = ""
                End If
                Using cmd As SqliteCommand = Query(newCommand, sql, Nothing, temps)
                    Using r As SqliteDataReader = cmd.ExecuteReader()
                        read(r)
                    End Using
                End Using
            Finally
                For Each t As String In temps
                    Exec(newCommand, "DROP TABLE IF EXISTS temp.""" & t & """")
                Next
            End Try
        End Sub

        ''' <summary>A command of the statement: table functions called in it run first, variables bound as @v0, @v1...</summary>
        Private Shared Function Query(ByVal newCommand As Func(Of String, SqliteCommand), ByVal sql As String, ByVal vars As Dictionary(Of String, Var), ByVal temps As List(Of String)) As SqliteCommand
            Dim names As New List(Of String)
            Using cmd As SqliteCommand = newCommand("SELECT Name FROM SQLSCRIPT_OBJECTS WHERE Type = 'FUNCTION'")
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    While r.Read()
                        names.Add(Regex.Escape(r.GetString(0)))
                    End While
                End Using
            End Using
            Dim re As New Regex("""?\b(" & String.Join("|", names) & ")\b""?\s*\(", Opts)
            Dim m As Match = re.Match(sql)
            While names.Count > 0 AndAlso m.Success
                Dim close As Integer = Closing(sql, m.Index + m.Length - 1)
                Dim t As String = RunObject(newCommand, m.Groups(1).Value, Evaluate(newCommand, sql.Substring(m.Index + m.Length, close - m.Index - m.Length), vars, temps), temps)
                sql = sql.Substring(0, m.Index) & "temp.""" & t & """" & sql.Substring(close + 1)
                m = re.Match(sql)
            End While
            Dim values As New List(Of Object)
            If vars IsNot Nothing Then
                Dim ids As MatchCollection = Regex.Matches(Mask(sql, False), "(?<![\w.@$#:])(:?)([A-Za-z_]\w*)")
                For k As Integer = ids.Count - 1 To 0 Step -1
                    Dim v As Var = Nothing
                    If vars.TryGetValue(ids(k).Groups(2).Value, v) Then
                        values.Add(v.Value)
                        sql = sql.Substring(0, ids(k).Index) & "CAST(@v" & (values.Count - 1) & " AS " & v.Affinity & ")" & sql.Substring(ids(k).Index + ids(k).Length)
                    End If
                Next
            End If
            Dim q As SqliteCommand = newCommand(Company.TranslateSql(sql))
            For i As Integer = 0 To values.Count - 1
                q.Parameters.AddWithValue("@v" & i, If(values(i), DBNull.Value))
            Next
            Return q
        End Function

        Private Shared Sub Exec(ByVal newCommand As Func(Of String, SqliteCommand), ByVal sql As String, ParamArray values As Object())
            Using cmd As SqliteCommand = newCommand(sql)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@v" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>The values of a list of expressions (a call's arguments), the variables bound.</summary>
        Private Shared Function Evaluate(ByVal newCommand As Func(Of String, SqliteCommand), ByVal exprs As String, ByVal vars As Dictionary(Of String, Var), ByVal temps As List(Of String)) As List(Of Object)
            Dim l As New List(Of Object)
            If exprs.Trim = "" Then Return l
            Using cmd As SqliteCommand = Query(newCommand, "SELECT " & exprs, vars, temps)
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    If r.Read() Then
                        For i As Integer = 0 To r.FieldCount - 1
                            l.Add(r.GetValue(i))
                        Next
                    End If
                End Using
            End Using
            Return l
        End Function

        ''' <summary>Runs a stored function or procedure with its arguments; a function's rows go to a new temporary
        ''' table, whose name is returned.</summary>
        Private Shared Function RunObject(ByVal newCommand As Func(Of String, SqliteCommand), ByVal name As String, ByVal args As List(Of Object), ByVal temps As List(Of String)) As String
            Dim def As String
            Using cmd As SqliteCommand = newCommand("SELECT Definition FROM SQLSCRIPT_OBJECTS WHERE Name = @v0")
                cmd.Parameters.AddWithValue("@v0", name)
                def = TryCast(cmd.ExecuteScalar(), String)
            End Using
            If def Is Nothing Then Throw New SqliteException("invalid name of function or procedure: " & name, 1)
            Dim m As Match = Regex.Match(def, "^\s*CREATE\s+\w+\s+""?\w+""?\s*\(", Opts)
            Dim p As Integer = Closing(def, m.Length - 1)
            Dim params As String = def.Substring(m.Length, p - m.Length)
            Dim rest As String = def.Substring(p + 1)
            Dim returns As String = Nothing
            m = Regex.Match(rest, "^\s*RETURNS\s+TABLE\s*\(", Opts)
            If m.Success Then
                p = Closing(rest, m.Length - 1)
                returns = rest.Substring(m.Length, p - m.Length)
                rest = rest.Substring(p + 1)
            End If
            m = Regex.Match(StripComments(rest), "^\s*(?:LANGUAGE\s+SQLSCRIPT\s*)?(?:SQL\s+SECURITY\s+\w+\s*)?AS\b(.*?)\bBEGIN\b(.*)\bEND\b\s*;?\s*$", Opts)

            Dim vars As New Dictionary(Of String, Var)(StringComparer.OrdinalIgnoreCase)
            For Each s As String In SplitTop(params)
                Dim d As Match = Regex.Match(s, "^\s*(?:(?:IN|OUT|INOUT)\s+)?""?(\w+)""?\s+(.*)$", Opts)
                ' Arguments are matched to parameters by position. A parameter past the last
                ' argument starts as null, where HANA rejects a call that lacks an argument for a
                ' parameter with no DEFAULT.
                If d.Success Then vars(d.Groups(1).Value) = New Var(d.Groups(2).Value, If(vars.Count < args.Count, args(vars.Count), Nothing))
            Next
            For Each s As String In m.Groups(1).Value.Split(";"c)
                Dim d As Match = Regex.Match(s, "^\s*""?(\w+)""?\s+(\S.*)$", Opts)
                If d.Success Then vars(d.Groups(1).Value) = New Var(d.Groups(2).Value, Nothing)
            Next
            Dim t As String = Nothing
            If returns IsNot Nothing Then
                t = "sqlscript_" & Threading.Interlocked.Increment(_Temp)
                temps.Add(t)
                Exec(newCommand, "CREATE TEMP TABLE """ & t & """ (" & returns & ")")
            End If
            Dim body As String = m.Groups(2).Value
            RunBlock(newCommand, ParseBlock(body, Mask(body, False), 0), vars, t, temps)
            Return t
        End Function

        Private Shared Sub RunBlock(ByVal newCommand As Func(Of String, SqliteCommand), ByVal nodes As List(Of Object), ByVal vars As Dictionary(Of String, Var), ByVal t As String, ByVal temps As List(Of String))
            For Each n As Object In nodes
                Dim f As IfNode = TryCast(n, IfNode)
                If f IsNot Nothing Then
                    Dim yes As Boolean = Convert.ToInt64(Evaluate(newCommand, "CASE WHEN (" & f.Cond & ") THEN 1 ELSE 0 END", vars, temps)(0)) = 1
                    RunBlock(newCommand, If(yes, f.Then, f.Else), vars, t, temps)
                    Continue For
                End If
                Dim s As String = CStr(n)
                Dim ret As Match = Regex.Match(s, "^\s*RETURN\b", Opts)
                Dim asg As Match = Regex.Match(s, "^\s*:?(\w+)\s*:=", Opts)
                Dim into As Match = Regex.Match(Mask(s, True), "^\s*SELECT\b.*?\bINTO\b(.*?)(?=\bFROM\b|$)", Opts)
                If ret.Success Then
                    ' The RETURN query's rows are added to the function's temporary table and the
                    ' block goes on with the statements after it, where HANA's RETURN ends the
                    ' function.
                    s = "INSERT INTO temp.""" & t & """ " & Company.TranslateSql(s.Substring(ret.Length).Trim)
                ElseIf asg.Success Then
                    vars(asg.Groups(1).Value).Assign(Evaluate(newCommand, s.Substring(asg.Length), vars, temps)(0))
                    Continue For
                ElseIf into.Success Then
                    Dim targets As String() = s.Substring(into.Groups(1).Index, into.Groups(1).Length).Split(","c)
                    Dim intoAt As Integer = into.Groups(1).Index - 4
                    Using cmd As SqliteCommand = Query(newCommand, s.Substring(0, intoAt) & " " & s.Substring(into.Index + into.Length), vars, temps)
                        Using r As SqliteDataReader = cmd.ExecuteReader()
                            ' With no row the targets keep their values and no error is raised,
                            ' where HANA's SELECT INTO raises a no-data-found error.
                            If r.Read() Then
                                For i As Integer = 0 To targets.Length - 1
                                    vars(targets(i).Trim.TrimStart(":"c)).Assign(r.GetValue(i))
                                Next
                            End If
                        End Using
                    End Using
                    Continue For
                End If
                Using cmd As SqliteCommand = Query(newCommand, s, vars, temps)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Sub

        ''' <summary>The statements of a body, IF ... THEN ... [ELSE ...] END IF as an IfNode, up to the end, an ELSE or an
        ''' END IF (mk: the body with its quoted text blanked).</summary>
        Private Shared Function ParseBlock(ByVal b As String, ByVal mk As String, ByRef pos As Integer) As List(Of Object)
            Dim nodes As New List(Of Object)
            ' Only IF, THEN, ELSE and END IF are parsed as control flow. An ELSEIF, a loop or a
            ' cursor, all of which HANA's SQLScript has, is taken as a plain statement ending at
            ' the next semicolon.
            Dim re As New Regex("\G\s*(?:(?<stop>ELSE\b|END\s+IF\b|$)|IF\b(?<cond>.*?)\bTHEN\b|(?<stmt>[^;]*)(?:;|$))", Opts)
            Do
                Dim m As Match = re.Match(mk, pos)
                If m.Groups("stop").Success Then pos = m.Groups("stop").Index : Return nodes
                pos = m.Index + m.Length
                If m.Groups("cond").Success Then
                    Dim f As New IfNode With {.Cond = b.Substring(m.Groups("cond").Index, m.Groups("cond").Length)}
                    f.Then = ParseBlock(b, mk, pos)
                    m = New Regex("\GELSE\b", Opts).Match(mk, pos)
                    If m.Success Then
                        pos += m.Length
                        f.Else = ParseBlock(b, mk, pos)
                    End If
                    m = New Regex("\G\s*END\s+IF\s*;?", Opts).Match(mk, pos)
                    If Not m.Success Then Throw New SqliteException("END IF expected: " & b.Substring(pos), 1)
                    pos += m.Length
                    nodes.Add(f)
                ElseIf m.Groups("stmt").Value.Trim <> "" Then
                    nodes.Add(b.Substring(m.Groups("stmt").Index, m.Groups("stmt").Length))
                End If
            Loop
        End Function

        ''' <summary>The text with what stands between quotes blanked (and, with parens, what stands between parentheses).</summary>
        Private Shared Function Mask(ByVal s As String, ByVal parens As Boolean) As String
            Dim c As Char() = s.ToCharArray
            Dim q As Char = Nothing
            Dim depth As Integer = 0
            For i As Integer = 0 To c.Length - 1
                If q <> Nothing Then
                    If s(i) = q Then q = Nothing Else c(i) = " "c
                ElseIf s(i) = "'"c OrElse s(i) = """"c Then
                    q = s(i)
                ElseIf parens AndAlso s(i) = "("c Then
                    depth += 1
                ElseIf parens AndAlso s(i) = ")"c Then
                    depth -= 1
                ElseIf depth > 0 Then
                    c(i) = " "c
                End If
            Next
            Return New String(c)
        End Function

        ''' <summary>The position of the parenthesis that closes the one at open.</summary>
        Friend Shared Function Closing(ByVal s As String, ByVal open As Integer) As Integer
            Dim mk As String = Mask(s, False)
            Dim depth As Integer = 0
            For i As Integer = open To mk.Length - 1
                If mk(i) = "("c Then depth += 1
                If mk(i) = ")"c Then depth -= 1
                If depth = 0 Then Return i
            Next
            Throw New SqliteException("')' expected: " & s.Substring(open), 1)
        End Function

        ''' <summary>The parts of a list split at its commas outside parentheses and quotes.</summary>
        Private Shared Function SplitTop(ByVal s As String) As List(Of String)
            Dim l As New List(Of String)
            Dim mk As String = Mask(s, True)
            Dim start As Integer = 0
            For i As Integer = 0 To mk.Length
                If i = mk.Length OrElse mk(i) = ","c Then l.Add(s.Substring(start, i - start)) : start = i + 1
            Next
            Return l
        End Function

        Private Shared Function StripComments(ByVal s As String) As String
            Dim mk As String = Mask(s, False)
            Dim sb As New Text.StringBuilder
            Dim i As Integer = 0
            While i < s.Length
                If mk(i) = "-"c AndAlso i + 1 < s.Length AndAlso mk(i + 1) = "-"c Then
                    While i < s.Length AndAlso s(i) <> vbLf(0)
                        i += 1
                    End While
                Else
                    sb.Append(s(i))
                    i += 1
                End If
            End While
            Return sb.ToString
        End Function
    End Class
End Namespace
