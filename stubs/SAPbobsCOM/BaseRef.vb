' Stand-in for SAPbobsCOM.SBObob (DI API), members that 006's BaseRef module calls (clsModuleBaseReference.4).
Namespace SAPbobsCOM
    Partial Public Class SBObob
        ''' <summary>The columns of a table of the company: FieldName, FieldDesc and FieldType (BoFieldTypes).</summary>
        Public Function GetTableFieldList(ByVal TableName As String) As Recordset
            Dim rs As New Recordset(Comp)
            rs.DoQuery("SELECT name AS ""FieldName"", name AS ""FieldDesc"", CASE WHEN UPPER(type) LIKE '%INT%' THEN 2 WHEN UPPER(type) LIKE 'NUM%' OR UPPER(type) LIKE '%REAL%' OR UPPER(type) LIKE '%FLOA%' OR UPPER(type) LIKE '%DOUB%' THEN 4 WHEN UPPER(type) LIKE '%DATE%' THEN 3 WHEN UPPER(type) LIKE '%CLOB%' THEN 1 ELSE 0 END AS ""FieldType"" FROM pragma_table_info(@p0) ORDER BY cid", TableName)
            Return rs
        End Function
    End Class
End Namespace
