' Stand-in members of the maker's MG2S_ClassLib that 003_QualeLia calls beyond the stand-in's core:
' ADOTools.ColumnExists (on an ADO connection).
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
End Namespace
