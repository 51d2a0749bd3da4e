' Stand-in for SAPbobsCOM.Recordset, Fields and Field (DI API): DoQuery runs the SQL on the SQLite company file
' (through SqlScript.Run and Company.TranslateSql) and keeps the whole result in memory; Fields give the current row.
Imports Microsoft.Data.Sqlite

Namespace SAPbobsCOM
    Partial Public Class Recordset
        Private ReadOnly _Comp As Company
        Private _Res As New QueryResult
        Private _Pos As Integer = 0
        Private _Fields As Fields

        Friend Sub New(ByVal pComp As Company)
            _Comp = pComp
            _Fields = New Fields(_Res.Names, _Res.Kinds, Function(i) If(EoF OrElse _Pos < 0, Company.FromDb(Nothing, _Res.Kinds(i)), _Res.Rows(_Pos)(i)), Sub(i, v) _Res.Rows(_Pos)(i) = v)
        End Sub

        ''' <summary>Runs the query. Stand-in only: Values, when given, are bound to @p0, @p1...</summary>
        Public Sub DoQuery(ByVal QueryStr As String, ParamArray Values As Object())
            Try
                _Res.Load(_Comp, QueryStr, Values)
            Catch ex As SqliteException
                ' Unlike the DI API, whose COMException carries the server's own message and error
                ' code, this one always has the code -1 and the SQL text in brackets after the
                ' message.
                Throw New Runtime.InteropServices.COMException(ex.Message & " [" & QueryStr & "]", -1)
            End Try
            _Pos = 0
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return _Fields
            End Get
        End Property

        Public ReadOnly Property EoF As Boolean
            Get
                Return _Pos >= _Res.Rows.Count
            End Get
        End Property

        Public ReadOnly Property BoF As Boolean
            Get
                Return _Pos < 0 OrElse _Res.Rows.Count = 0
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                Return _Res.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            If _Pos < _Res.Rows.Count Then _Pos += 1
        End Sub

        Public Sub MovePrevious()
            If _Pos >= 0 Then _Pos -= 1
        End Sub

        Public Sub MoveFirst()
            _Pos = 0
        End Sub

        Public Sub MoveLast()
            _Pos = _Res.Rows.Count - 1
        End Sub
    End Class

    ''' <summary>Stand-in plumbing: a query's column names, kinds and rows, values as the DI API hands them.</summary>
    Friend Class QueryResult
        Public ReadOnly Names As New List(Of String)
        Public ReadOnly Kinds As New List(Of BoFieldTypes)
        Public ReadOnly Rows As New List(Of Object())

        Public Sub Load(ByVal comp As Company, ByVal sql As String, ParamArray values As Object())
            Names.Clear() : Kinds.Clear() : Rows.Clear()
            SqlScript.Run(Function(s) comp.NewCommand(s, values), sql,
                Sub(r)
                    Do
                        If r.FieldCount > 0 Then
                            Names.Clear() : Rows.Clear()
                            Dim decl(r.FieldCount - 1) As String
                            For i As Integer = 0 To r.FieldCount - 1
                                Names.Add(r.GetName(i))
                            Next
                            While r.Read()
                                Dim row(r.FieldCount - 1) As Object
                                r.GetValues(row)
                                If Rows.Count = 0 Then
                                    For i As Integer = 0 To r.FieldCount - 1
                                        decl(i) = DeclaredType(r, i)
                                    Next
                                End If
                                Rows.Add(row)
                            End While
                            Kinds.Clear()
                            For i As Integer = 0 To Names.Count - 1
                                Dim sample As Object = Nothing
                                For Each row As Object() In Rows
                                    If Not TypeOf row(i) Is DBNull Then sample = row(i) : Exit For
                                Next
                                ' An aggregate with no value (MAX over no row) is a number on SQL Server/HANA: the DI API gives 0.
                                If sample Is Nothing AndAlso Text.RegularExpressions.Regex.IsMatch(Names(i), "^\s*(max|min|sum|avg|count)\s*\(", Text.RegularExpressions.RegexOptions.IgnoreCase) Then decl(i) = "INTEGER"
                                ' A column given as CAST(NULL AS type) "name" has that type (an integer column with no value gives 0).
                                If sample Is Nothing Then
                                    Dim c As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(sql, "cast\s*\(\s*null\s+as\s+(\w+)[^)]*\)\s*(?:as\s+)?""" & Text.RegularExpressions.Regex.Escape(Names(i)) & """", Text.RegularExpressions.RegexOptions.IgnoreCase)
                                    If c.Success Then decl(i) = c.Groups(1).Value
                                End If
                                Kinds.Add(Company.KindOf(decl(i), sample))
                            Next
                            For Each row As Object() In Rows
                                For i As Integer = 0 To Names.Count - 1
                                    row(i) = Company.FromDb(row(i), Kinds(i))
                                Next
                            Next
                        End If
                    Loop While r.NextResult()
                End Sub)
        End Sub

        Private Shared Function DeclaredType(ByVal r As SqliteDataReader, ByVal i As Integer) As String
            ' The declared type of a table column; for an expression, the storage type of its first value.
            Dim d As String = r.GetDataTypeName(i)
            Return If(d = "BLOB", "", d)
        End Function
    End Class

    Partial Public Class Fields
        Private ReadOnly _Names As List(Of String)
        Private ReadOnly _Kinds As List(Of BoFieldTypes)
        Friend ReadOnly Getter As Func(Of Integer, Object)
        Friend ReadOnly Setter As Action(Of Integer, Object)

        Friend Sub New(ByVal names As List(Of String), ByVal kinds As List(Of BoFieldTypes), ByVal getter As Func(Of Integer, Object), ByVal setter As Action(Of Integer, Object))
            _Names = names : _Kinds = kinds : Me.Getter = getter : Me.Setter = setter
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Names.Count
            End Get
        End Property

        ''' <summary>A field by position or by name (case-insensitive).</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Dim i As Integer
                If TypeOf Index Is String Then
                    i = _Names.FindIndex(Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If i < 0 Then Throw New Runtime.InteropServices.COMException("Invalid field name: " & CStr(Index), -1)
                Else
                    i = CInt(Index)
                    If i < 0 OrElse i >= _Names.Count Then Throw New Runtime.InteropServices.COMException("Invalid field index: " & i, -1)
                End If
                Return New Field(Me, i, _Names(i), _Kinds(i))
            End Get
        End Property
    End Class

    Partial Public Class Field
        Private ReadOnly _Owner As Fields
        Private ReadOnly _Index As Integer

        Friend Sub New(ByVal owner As Fields, ByVal index As Integer, ByVal name As String, ByVal kind As BoFieldTypes)
            _Owner = owner : _Index = index : Me.Name = name : Me.Type = kind
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As BoFieldTypes

        Public ReadOnly Property Description As String
            Get
                Return Name
            End Get
        End Property

        Public Property Value As Object
            Get
                Return _Owner.Getter(_Index)
            End Get
            Set(ByVal v As Object)
                _Owner.Setter(_Index, v)
            End Set
        End Property
    End Class
End Namespace
