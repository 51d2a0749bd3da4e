' Stand-in members of SAP Business One's DI API (SAPbobsCOM) that 003_QualeLia calls beyond the stand-in's core:
' SBObob.GetFieldValidValues, Documents.Update, Company.UserSignature, and a user field of the marketing documents'
' rows added on INV1, which gets its column in every document line table.
Namespace SAPbobsCOM
    Partial Public Class SBObob
        ''' <summary>The valid values of a user field (FieldName with its "U_"): value, description.</summary>
        Public Function GetFieldValidValues(ByVal TableName As String, ByVal FieldName As String) As Recordset
            Dim rs As New Recordset(Comp)
            rs.DoQuery("SELECT T1.""FldValue"", T1.""Descr"" FROM UFD1 T1 INNER JOIN CUFD T0 ON T0.""TableID""=T1.""TableID"" AND T0.""FieldID""=T1.""FieldID"" WHERE T0.""TableID""=@p0 AND 'U_' || T0.""AliasID""=@p1 ORDER BY T1.""IndexID""", TableName, FieldName)
            Return rs
        End Function
    End Class

    Partial Public Class Documents
        ''' <summary>Saves the document loaded by GetByKey as it now stands (header and lines: changed values written, a
        ''' line added inserted, a line deleted removed), in one transaction. 0 on success, else an error code with
        ''' GetLastErrorDescription.</summary>
        Public Function Update() As Integer
            Dim own As Boolean = Not _Comp.InTransaction
            If own Then _Comp.StartTransaction()
            Try
                UpdateRow(_Head, Hdr, "DocEntry")
                Dim stored As List(Of DocRow) = ReadRows(_Pref & "1", " WHERE ""DocEntry""=@p0", Hdr.Values("DocEntry"))
                Dim kept As New List(Of Long)
                For Each l As DocRow In _Lines.Rows
                    l.Values("VisOrder") = kept.Count ' the line's place in the document, as Add gives it
                    ' The line total follows the line's price and quantity, as the DI API computes it.
                    If Has(l, "Price") Then l.Values("LineTotal") = Num(l, "Price") * Num(l, "Quantity")
                    If Not Has(l, "LineNum") Then l.Values("LineNum") = stored.Concat(_Lines.Rows).Where(Function(r) Has(r, "LineNum")).Select(Function(r) CLng(Num(r, "LineNum")) + 1).DefaultIfEmpty(0).Max
                    l.Values("DocEntry") = Hdr.Values("DocEntry")
                    kept.Add(CLng(Num(l, "LineNum")))
                    If stored.Exists(Function(r) Num(r, "LineNum") = Num(l, "LineNum")) Then UpdateRow(_Pref & "1", l, "DocEntry", "LineNum") Else Insert(_Pref & "1", l)
                Next
                For Each r As DocRow In stored.Where(Function(x) Not kept.Contains(CLng(Num(x, "LineNum"))))
                    _Comp.Execute("DELETE FROM """ & _Pref & "1"" WHERE ""DocEntry""=@p0 AND ""LineNum""=@p1", r.Values("DocEntry"), r.Values("LineNum"))
                Next
                If own Then _Comp.EndTransaction(BoWfTransOpt.wf_Commit)
                Return _Comp.SetError(0, "")
            Catch ex As Exception
                If own AndAlso _Comp.InTransaction Then _Comp.EndTransaction(BoWfTransOpt.wf_RollBack)
                Return _Comp.SetError(If(TypeOf ex Is DIException, CType(ex, DIException).Code, -1), ex.Message)
            End Try
        End Function

        ''' <summary>Writes the values of a row that differ from the stored row with the same keys.</summary>
        Private Sub UpdateRow(ByVal table As String, ByVal row As DocRow, ParamArray keys As String())
            Dim where As String = ""
            Dim keyVals As New List(Of Object)
            For Each k As String In keys
                If Not row.Values.ContainsKey(k) Then Throw New DIException(-2028, "No matching records found")
                where &= If(where = "", " WHERE ", " AND ") & """" & k & """=@p" & keyVals.Count
                keyVals.Add(row.Values(k))
            Next
            Dim stored As List(Of DocRow) = ReadRows(table, where, keyVals.ToArray)
            If stored.Count = 0 Then Throw New DIException(-2028, "No matching records found")
            Dim sets As New List(Of String), vals As New List(Of Object)(keyVals)
            For Each kv As KeyValuePair(Of String, Object) In row.Values
                If Not stored(0).Values.ContainsKey(kv.Key) Then Throw New DIException(-1, "Field " & kv.Key & " not in table " & table)
                If Not Equals(stored(0).Values(kv.Key), kv.Value) Then
                    sets.Add("""" & kv.Key & """=@p" & vals.Count)
                    vals.Add(kv.Value)
                End If
            Next
            If sets.Count > 0 Then _Comp.Execute("UPDATE """ & table & """ SET " & String.Join(", ", sets) & where, vals.ToArray)
        End Sub
    End Class

    Partial Public Class UserFieldsMD
        Private Shared ReadOnly DocLineTables As String() = {"QUT1", "RDR1", "DLN1", "RDN1", "INV1", "RIN1", "DPI1", "PQT1", "POR1", "PDN1", "RPD1", "PCH1", "RPC1", "DPO1", "DRF1"}

        ''' <summary>The tables that get the column of a field of table tid: for INV1 (the rows of the marketing documents),
        ''' every document line table of the company file that lacks it; else tid.</summary>
        Private Function ColumnTables(ByVal tid As String) As List(Of String)
            If tid <> "INV1" Then Return New List(Of String) From {tid}
            Return DocLineTables.Where(Function(t) _Comp.TableColumns(t).Count > 0 AndAlso Not _Comp.TableColumns(t).Exists(Function(c) c.Key = "U_" & Name)).ToList
        End Function
    End Class
End Namespace

Namespace SAPbobsCOM
    Partial Public Class Company
        ''' <summary>The internal number of the user logged on (UserName), from the users table OUSR.</summary>
        Public ReadOnly Property UserSignature As Integer
            Get
                Return CInt(Scalar("SELECT ""USERID"" FROM OUSR WHERE ""USER_CODE""=@p0", UserName))
            End Get
        End Property
    End Class
End Namespace
