' Stand-in members of the maker's MG2S_ClassLib that 003_QualeLia calls beyond the stand-in's core:
' ADOTools.ColumnExists (on an ADO connection) and Objets.ValClean (a value as SQL text).
Namespace MG2S_ClassLib
    Partial Public Class ADOTools
        ''' <summary>True when the table has the column. The company file holds one database, so pDataBase and
        ''' pServerType choose nothing here.</summary>
        Public Shared Function ColumnExists(ByVal pCn As ADODB.Connection, ByVal pDataBase As String, ByVal pTable As String, ByVal pColumn As String, ByVal pServerType As Integer) As Boolean
            Dim rs As ADODB.Recordset = pCn.Execute("SELECT * FROM """ & pTable.Replace("""", """""") & """ WHERE 1=0")
            For i As Integer = 0 To rs.Fields.Count - 1
                If String.Equals(rs.Fields(i).Name, pColumn, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function
    End Class

    Partial Public Module Objets
        ''' <summary>A value as it is written in SQL: a number with "." as decimal separator (pInvariant), a date as
        ''' yyyyMMdd, a text with its quotes doubled; in quotes when pWithQuotes.</summary>
        Public Function ValClean(ByVal pValue As Object, Optional ByVal pWithQuotes As Boolean = False, Optional ByVal pInvariant As Boolean = True) As String
            Dim c As Globalization.CultureInfo = If(pInvariant, Globalization.CultureInfo.InvariantCulture, Globalization.CultureInfo.CurrentCulture)
            Dim s As String
            If pValue Is Nothing OrElse TypeOf pValue Is DBNull Then
                s = ""
            ElseIf TypeOf pValue Is Date Then
                s = CDate(pValue).ToString("yyyyMMdd", c)
            ElseIf TypeOf pValue Is IFormattable Then
                s = CType(pValue, IFormattable).ToString(Nothing, c)
            Else
                s = pValue.ToString.Replace("'", "''")
            End If
            Return If(pWithQuotes, "'" & s & "'", s)
        End Function
    End Module
End Namespace
