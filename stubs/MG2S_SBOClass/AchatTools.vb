' Stand-in for the maker's MG2S_SBOClass.SBOTools members that 001_B1SolriTixBaseRefLib and
' 006_B1SolriTixAchatTools call beyond the stand-in's core. Written from those callers.
Namespace MG2S_SBOClass
    Partial Public Module SBOTools

        ''' <summary>A date text read in the user's date format, else as yyyyMMdd; an error when it is neither.</summary>
        Public Function DStr2Date(ByVal pDate As String) As Date
            Dim d As Date
            If Date.TryParse(pDate, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, d) Then Return d
            Return Date.ParseExact(pDate, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Runs a statement on the company.</summary>
        Public Sub SQLExec(ByVal pSQL As String, Optional ByVal pComp As SAPbobsCOM.Company = Nothing)
            Dim rs As SAPbobsCOM.Recordset = If(pComp, SBOcomp).GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery(pSQL)
        End Sub

        ''' <summary>An open ADO.NET connection to the company's SQL Server database (SQL Server only).</summary>
        Public Function GetSQLDataConnexion() As System.Data.SqlClient.SqlConnection
            Dim cn As New System.Data.SqlClient.SqlConnection("Server=" & SBOcomp.Server & ";Database=" & SBOcomp.CompanyDB & ";User Id=" & SBOcomp.DbUserName & ";Password=" & SBOcomp.DbPassword)
            cn.Open()
            Return cn
        End Function

        Partial Public Class DI
            Public Class UserTables
                ''' <summary>Collects rows for a user table (columns and their SQL values, without Code and Name) and
                ''' inserts them on Flush, each under the next free numeric Code (also its Name). pBatchSize rows
                ''' push a Flush by themselves; 0 waits for Flush.</summary>
                Public Class InsertManager
                    Private ReadOnly _Table As String
                    Private ReadOnly _BatchSize As Integer
                    Private ReadOnly _Rows As New List(Of KeyValuePair(Of String, String))

                    Public Sub New(ByVal pTableName As String, Optional ByVal pBatchSize As Integer = 0)
                        _Table = pTableName
                        _BatchSize = pBatchSize
                    End Sub

                    Public Sub Push(ByVal pColumns As String, ByVal pValues As String)
                        _Rows.Add(New KeyValuePair(Of String, String)(pColumns, pValues))
                        If _BatchSize > 0 AndAlso _Rows.Count >= _BatchSize Then Flush(Nothing)
                    End Sub

                    Public Sub Flush(ByVal pRecordset As SAPbobsCOM.Recordset)
                        Dim rs As SAPbobsCOM.Recordset = If(pRecordset, SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset))
                        Dim NextCode As Integer = CInt(Val(GetSelect("SELECT COALESCE(MAX(CAST(""Code"" AS INTEGER)),0)+1 FROM """ & _Table & """")))
                        For Each r As KeyValuePair(Of String, String) In _Rows
                            rs.DoQuery("INSERT INTO """ & _Table & """ (""Code"", ""Name"", " & r.Key & ") VALUES ('" & NextCode & "', '" & NextCode & "', " & r.Value & ")")
                            NextCode += 1
                        Next
                        _Rows.Clear()
                    End Sub
                End Class
            End Class
        End Class
    End Module
End Namespace
