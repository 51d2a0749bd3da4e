' Stand-in for SAPbobsCOM.UserTablesMD, UserFieldsMD (with ValidValuesMD) and UserKeysMD (DI API user
' metadata): Add creates the table "@NAME", the column U_Name or the index on the company file and records it
' in OUTB, CUFD (+ UFD1 for valid values) or OUKD (+ UKD1), as the client keeps them.
Namespace SAPbobsCOM
    Partial Public Class UserTablesMD
        Private ReadOnly _Comp As Company
        Public Property TableName As String = ""
        Public Property TableDescription As String = ""
        Public Property TableType As BoUTBTableType = BoUTBTableType.bott_NoObject

        ''' <summary>
        ''' Several metadata objects can coexist here with nothing to release between them. The DI
        ''' API expects each earlier UserTablesMD, UserFieldsMD or UserKeysMD to be released before
        ''' the next one is used.
        ''' </summary>
        Friend Sub New(ByVal pComp As Company)
            _Comp = pComp
        End Sub

        Public Function GetByKey(ByVal pTableName As String) As Boolean
            Dim rs As New QueryResult
            rs.Load(_Comp, "SELECT ""TableName"", ""Descr"", ""ObjectType"" FROM OUTB WHERE ""TableName""=@p0", pTableName.TrimStart("@"c))
            If rs.Rows.Count = 0 Then Return False
            TableName = rs.Rows(0)(0) : TableDescription = rs.Rows(0)(1) : TableType = CInt(rs.Rows(0)(2))
            Return True
        End Function

        Public Function Add() As Integer
            Try
                Dim name As String = TableName.TrimStart("@"c)
                ' Names up to 50 characters: 006 names its free-goods table IXVINOR_SELRETIA_GRATUITS (25).
                If name = "" OrElse name.Length > 50 Then Return _Comp.SetError(-5002, "Invalid table name '" & name & "'")
                If GetByKey(name) Then Return _Comp.SetError(-2035, "Table '" & name & "' already exists")
                Dim cols As String
                Select Case TableType
                    Case BoUTBTableType.bott_Document
                        cols = """DocEntry"" INTEGER PRIMARY KEY, ""DocNum"" INTEGER, ""Canceled"" NVARCHAR(1) DEFAULT 'N', ""Object"" NVARCHAR(20)"
                    Case BoUTBTableType.bott_DocumentLines
                        cols = """DocEntry"" INTEGER NOT NULL, ""LineId"" INTEGER NOT NULL, ""VisOrder"" INTEGER, ""Object"" NVARCHAR(20), PRIMARY KEY (""DocEntry"", ""LineId"")"
                    Case BoUTBTableType.bott_MasterData
                        cols = """Code"" NVARCHAR(50) PRIMARY KEY, ""Name"" NVARCHAR(100), ""DocEntry"" INTEGER, ""Canceled"" NVARCHAR(1) DEFAULT 'N', ""Object"" NVARCHAR(20)"
                    Case BoUTBTableType.bott_MasterDataLines
                        cols = """Code"" NVARCHAR(50) NOT NULL, ""LineId"" INTEGER NOT NULL, ""Object"" NVARCHAR(20), PRIMARY KEY (""Code"", ""LineId"")"
                    Case Else
                        cols = """Code"" NVARCHAR(50) PRIMARY KEY, ""Name"" NVARCHAR(100)"
                End Select
                _Comp.Execute("CREATE TABLE ""@" & name & """ (" & cols & ")")
                _Comp.Execute("INSERT INTO OUTB (""TableName"", ""Descr"", ""ObjectType"") VALUES (@p0, @p1, @p2)", name, TableDescription, CInt(TableType))
                Return _Comp.SetError(0, "")
            Catch ex As Exception
                Return _Comp.SetError(-1, ex.Message)
            End Try
        End Function

        Public Function Update() As Integer
            Try
                If _Comp.Execute("UPDATE OUTB SET ""Descr""=@p1 WHERE ""TableName""=@p0", TableName.TrimStart("@"c), TableDescription) = 0 Then Return _Comp.SetError(-2028, "No matching records found")
                Return _Comp.SetError(0, "")
            Catch ex As Exception
                Return _Comp.SetError(-1, ex.Message)
            End Try
        End Function

        Public Function Remove() As Integer
            Try
                Dim name As String = TableName.TrimStart("@"c)
                If Not GetByKey(name) Then Return _Comp.SetError(-2028, "No matching records found")
                _Comp.Execute("DROP TABLE ""@" & name & """")
                _Comp.Execute("DELETE FROM OUTB WHERE ""TableName""=@p0", name)
                _Comp.Execute("DELETE FROM UFD1 WHERE ""TableID""=@p0", "@" & name)
                _Comp.Execute("DELETE FROM CUFD WHERE ""TableID""=@p0", "@" & name)
                Return _Comp.SetError(0, "")
            Catch ex As Exception
                Return _Comp.SetError(-1, ex.Message)
            End Try
        End Function
    End Class

    Partial Public Class UserFieldsMD
        Private ReadOnly _Comp As Company
        Public Property TableName As String = ""
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Type As BoFieldTypes = BoFieldTypes.db_Alpha
        Public Property SubType As BoFldSubTypes = BoFldSubTypes.st_None
        Public Property EditSize As Integer = 10
        Public Property Mandatory As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property DefaultValue As String = ""
        Public Property LinkedTable As String = ""
        Public ReadOnly Property FieldID As Integer = -1
        Public ReadOnly Property ValidValues As New ValidValuesMD

        Public Property Size As Integer
            Get
                Return EditSize
            End Get
            Set(ByVal value As Integer)
                EditSize = value
            End Set
        End Property

        Friend Sub New(ByVal pComp As Company)
            _Comp = pComp
        End Sub

        ''' <summary>CUFD's TableID: a user table as "@NAME" (given with or without "@"), a system table as is.</summary>
        Private Function TableID() As String
            If TableName.StartsWith("@") Then Return TableName
            If CInt(_Comp.Scalar("SELECT COUNT(*) FROM OUTB WHERE ""TableName""=@p0", TableName)) > 0 Then Return "@" & TableName
            Return TableName
        End Function

        Public Function GetByKey(ByVal pTableName As String, ByVal pFieldID As Integer) As Boolean
            TableName = pTableName
            Dim rs As New QueryResult
            rs.Load(_Comp, "SELECT ""AliasID"", ""Descr"", ""TypeID"", ""EditType"", ""EditSize"", ""Dflt"", ""NotNull"", ""RTable"" FROM CUFD WHERE ""TableID""=@p0 AND ""FieldID""=@p1", TableID(), pFieldID)
            If rs.Rows.Count = 0 Then Return False
            Dim r As Object() = rs.Rows(0)
            Name = r(0) : Description = r(1) : Type = "AMNDB".IndexOf(CStr(r(2))) : SubType = If(CStr(r(3)) = "", 0, AscW(CStr(r(3))))
            EditSize = r(4) : DefaultValue = r(5) : Mandatory = If(CStr(r(6)) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO) : LinkedTable = r(7)
            _FieldID = pFieldID
            ValidValues.Clear()
            rs.Load(_Comp, "SELECT ""FldValue"", ""Descr"" FROM UFD1 WHERE ""TableID""=@p0 AND ""FieldID""=@p1 ORDER BY ""IndexID""", TableID(), pFieldID)
            For Each v As Object() In rs.Rows
                If ValidValues.Value <> "" Then ValidValues.Add()
                ValidValues.Value = v(0) : ValidValues.Description = v(1)
            Next
            Return True
        End Function

        Private Function SqlType() As String
            Select Case Type
                Case BoFieldTypes.db_Memo : Return "NCLOB"
                Case BoFieldTypes.db_Numeric : Return "INTEGER"
                Case BoFieldTypes.db_Date : Return "DATE"
                Case BoFieldTypes.db_Float : Return "NUMERIC(19,6)"
                Case Else : Return "NVARCHAR(" & EditSize & ")"
            End Select
        End Function

        Public Function Add() As Integer
            Try
                Dim tid As String = TableID()
                If _Comp.TableColumns(tid).Count = 0 Then Return _Comp.SetError(-2028, "Table '" & tid & "' not found")
                If CInt(_Comp.Scalar("SELECT COUNT(*) FROM CUFD WHERE ""TableID""=@p0 AND ""AliasID""=@p1", tid, Name)) > 0 Then Return _Comp.SetError(-2035, "Field 'U_" & Name & "' already exists in " & tid)
                Dim id As Integer = CInt(_Comp.Scalar("SELECT COALESCE(MAX(""FieldID""),-1)+1 FROM CUFD WHERE ""TableID""=@p0", tid))
                Dim dflt As String = If(DefaultValue <> "", " DEFAULT '" & DefaultValue.Replace("'", "''") & "'", "")
                For Each t As String In ColumnTables(tid)
                    _Comp.Execute("ALTER TABLE """ & t & """ ADD COLUMN ""U_" & Name & """ " & SqlType() & dflt)
                Next
                _Comp.Execute("INSERT INTO CUFD (""TableID"", ""FieldID"", ""AliasID"", ""Descr"", ""TypeID"", ""EditType"", ""EditSize"", ""Dflt"", ""NotNull"", ""RTable"") VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                              tid, id, Name, Description, "AMNDB".Substring(Type, 1), If(SubType = BoFldSubTypes.st_None, "", ChrW(SubType).ToString), EditSize, DefaultValue, If(Mandatory = BoYesNoEnum.tYES, "Y", "N"), LinkedTable)
                SaveValidValues(tid, id)
                _FieldID = id
                Return _Comp.SetError(0, "")
            Catch ex As Exception
                Return _Comp.SetError(-1, ex.Message)
            End Try
        End Function

        ''' <summary>Saves description, size, default, mandatory, linked table and valid values of the field read by GetByKey.</summary>
        Public Function Update() As Integer
            Try
                Dim tid As String = TableID()
                If _Comp.Execute("UPDATE CUFD SET ""Descr""=@p2, ""EditSize""=@p3, ""Dflt""=@p4, ""NotNull""=@p5, ""RTable""=@p6 WHERE ""TableID""=@p0 AND ""FieldID""=@p1",
                                 tid, FieldID, Description, EditSize, DefaultValue, If(Mandatory = BoYesNoEnum.tYES, "Y", "N"), LinkedTable) = 0 Then Return _Comp.SetError(-2028, "No matching records found")
                SaveValidValues(tid, FieldID)
                Return _Comp.SetError(0, "")
            Catch ex As Exception
                Return _Comp.SetError(-1, ex.Message)
            End Try
        End Function

        Public Function Remove() As Integer
            Try
                Dim tid As String = TableID()
                If _Comp.Execute("DELETE FROM CUFD WHERE ""TableID""=@p0 AND ""FieldID""=@p1", tid, FieldID) = 0 Then Return _Comp.SetError(-2028, "No matching records found")
                _Comp.Execute("DELETE FROM UFD1 WHERE ""TableID""=@p0 AND ""FieldID""=@p1", tid, FieldID)
                _Comp.Execute("ALTER TABLE """ & tid & """ DROP COLUMN ""U_" & Name & """")
                Return _Comp.SetError(0, "")
            Catch ex As Exception
                Return _Comp.SetError(-1, ex.Message)
            End Try
        End Function

        Private Sub SaveValidValues(ByVal tid As String, ByVal id As Integer)
            _Comp.Execute("DELETE FROM UFD1 WHERE ""TableID""=@p0 AND ""FieldID""=@p1", tid, id)
            For i As Integer = 0 To ValidValues.Count - 1
                ValidValues.SetCurrentLine(i)
                If ValidValues.Value <> "" Then
                    _Comp.Execute("INSERT INTO UFD1 (""TableID"", ""FieldID"", ""IndexID"", ""FldValue"", ""Descr"") VALUES (@p0, @p1, @p2, @p3, @p4)", tid, id, i, ValidValues.Value, ValidValues.Description)
                End If
            Next
        End Sub
    End Class

    ''' <summary>Stand-in for SAPbobsCOM.ValidValuesMD: the valid values of a user field, one current line.</summary>
    Partial Public Class ValidValuesMD
        Private ReadOnly _Values As New List(Of String()) From {New String() {"", ""}}
        Private _Cur As Integer = 0

        Public ReadOnly Property Count As Integer
            Get
                Return _Values.Count
            End Get
        End Property

        Public Sub Add()
            _Values.Add(New String() {"", ""})
            _Cur = _Values.Count - 1
        End Sub

        Public Sub SetCurrentLine(ByVal LineNum As Integer)
            _Cur = LineNum
        End Sub

        Friend Sub Clear()
            _Values.Clear()
            _Values.Add(New String() {"", ""})
            _Cur = 0
        End Sub

        Public Property Value As String
            Get
                Return _Values(_Cur)(0)
            End Get
            Set(ByVal v As String)
                _Values(_Cur)(0) = v
            End Set
        End Property

        Public Property Description As String
            Get
                Return _Values(_Cur)(1)
            End Get
            Set(ByVal v As String)
                _Values(_Cur)(1) = v
            End Set
        End Property
    End Class

    Partial Public Class UserKeysMD
        Private ReadOnly _Comp As Company
        Public Property TableName As String = ""
        Public Property KeyName As String = ""
        Public Property Unique As BoYesNoEnum = BoYesNoEnum.tNO
        Public ReadOnly Property Elements As New UserKeysMD_Elements

        Friend Sub New(ByVal pComp As Company)
            _Comp = pComp
        End Sub

        Public Function Add() As Integer
            Try
                Dim name As String = TableName.TrimStart("@"c)
                If CInt(_Comp.Scalar("SELECT COUNT(*) FROM OUKD WHERE ""TableName""=@p0 AND ""KeyName""=@p1", name, KeyName)) > 0 Then Return _Comp.SetError(-2035, "Key '" & KeyName & "' already exists")
                Dim id As Integer = CInt(_Comp.Scalar("SELECT COALESCE(MAX(""KeyId""),0)+1 FROM OUKD WHERE ""TableName""=@p0", name))
                Dim cols As New List(Of String)
                For i As Integer = 0 To Elements.Count - 1
                    Elements.SetCurrentLine(i)
                    cols.Add("""U_" & Elements.ColumnAlias & """")
                    _Comp.Execute("INSERT INTO UKD1 (""TableName"", ""KeyId"", ""ColAlias"") VALUES (@p0, @p1, @p2)", name, id, Elements.ColumnAlias)
                Next
                _Comp.Execute("CREATE " & If(Unique = BoYesNoEnum.tYES, "UNIQUE ", "") & "INDEX """ & name & "_" & KeyName & """ ON ""@" & name & """ (" & String.Join(", ", cols) & ")")
                _Comp.Execute("INSERT INTO OUKD (""TableName"", ""KeyId"", ""KeyName"", ""UniqueKey"") VALUES (@p0, @p1, @p2, @p3)", name, id, KeyName, If(Unique = BoYesNoEnum.tYES, "Y", "N"))
                Return _Comp.SetError(0, "")
            Catch ex As Exception
                Return _Comp.SetError(-1, ex.Message)
            End Try
        End Function
    End Class

    Partial Public Class UserKeysMD_Elements
        Private ReadOnly _Cols As New List(Of String) From {""}
        Private _Cur As Integer = 0

        Public ReadOnly Property Count As Integer
            Get
                Return _Cols.Count
            End Get
        End Property

        Public Sub Add()
            _Cols.Add("")
            _Cur = _Cols.Count - 1
        End Sub

        Public Sub SetCurrentLine(ByVal LineNum As Integer)
            _Cur = LineNum
        End Sub

        Public Property ColumnAlias As String
            Get
                Return _Cols(_Cur)
            End Get
            Set(ByVal v As String)
                _Cols(_Cur) = v
            End Set
        End Property
    End Class
End Namespace
