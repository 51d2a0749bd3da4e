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
        Partial Public Class UI

            ''' <summary>A form's DataTable filled from a query, with the columns named in SpecificColFormat given
            ''' that type (quantity, price, amount...) instead of the one read from the query.</summary>
            Public Class DataTable
                Private ReadOnly _DataTable As SAPbouiCOM.DataTable
                Public ReadOnly SpecificColFormat As New Dictionary(Of String, SAPbouiCOM.BoFieldsType)

                Public Sub New(ByVal pDataTable As SAPbouiCOM.DataTable)
                    _DataTable = pDataTable
                End Sub

                Public Sub ExecuteQuery(ByVal pSQL As String, Optional ByVal pComp As SAPbobsCOM.Company = Nothing)
                    Dim rs As SAPbobsCOM.Recordset = If(pComp, SBOcomp).GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    rs.DoQuery(pSQL)
                    _DataTable.Clear()
                    For i As Integer = 0 To rs.Fields.Count - 1
                        Dim f As SAPbobsCOM.Field = rs.Fields.Item(i)
                        Dim t As SAPbouiCOM.BoFieldsType
                        If SpecificColFormat.ContainsKey(f.Name) Then
                            t = SpecificColFormat(f.Name)
                        Else
                            Select Case f.Type
                                Case SAPbobsCOM.BoFieldTypes.db_Numeric : t = SAPbouiCOM.BoFieldsType.ft_Integer
                                Case SAPbobsCOM.BoFieldTypes.db_Float : t = SAPbouiCOM.BoFieldsType.ft_Float
                                Case SAPbobsCOM.BoFieldTypes.db_Date : t = SAPbouiCOM.BoFieldsType.ft_Date
                                Case SAPbobsCOM.BoFieldTypes.db_Memo : t = SAPbouiCOM.BoFieldsType.ft_Text
                                Case Else : t = SAPbouiCOM.BoFieldsType.ft_AlphaNumeric
                            End Select
                        End If
                        _DataTable.Columns.Add(f.Name, t)
                    Next
                    Dim r As Integer = 0
                    While Not rs.EoF
                        _DataTable.Rows.Add(1)
                        For i As Integer = 0 To rs.Fields.Count - 1
                            _DataTable.SetValue(i, r, rs.Fields.Item(i).Value)
                        Next
                        r += 1
                        rs.MoveNext()
                    End While
                End Sub
            End Class

            Public Class ComboBox
                ''' <summary>Replaces the valid values of a combo box with the rows of a query (value, description;
                ''' a one-column query gives the value as description), after an empty one when pWithEmpty.</summary>
                Public Shared Sub LoadValidValuesByInLine(ByVal pCombo As SAPbouiCOM.ComboBox, ByVal pSQL As String, Optional ByVal pWithEmpty As Boolean = False)
                    While pCombo.ValidValues.Count > 0
                        pCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
                    End While
                    FillValidValues(pCombo.ValidValues, pSQL, pWithEmpty)
                End Sub

                ''' <summary>The same for the combo box pItemUID of form pFormUID.</summary>
                Public Shared Sub LoadValidValuesByXML(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pSQL As String, Optional ByVal pWithEmpty As Boolean = False)
                    LoadValidValuesByInLine(SBOapp.Forms.Item(pFormUID).Items.Item(pItemUID).Specific, pSQL, pWithEmpty)
                End Sub
            End Class

            Public Class Grid
                ''' <summary>Replaces the valid values of a combo box column of a grid with the rows of a query.</summary>
                Public Shared Sub LoadValidValuesByInLine(ByVal pColumn As SAPbouiCOM.ComboBoxColumn, ByVal pSQL As String, Optional ByVal pWithEmpty As Boolean = False)
                    While pColumn.ValidValues.Count > 0
                        pColumn.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
                    End While
                    FillValidValues(pColumn.ValidValues, pSQL, pWithEmpty)
                End Sub
            End Class

            Private Shared Sub FillValidValues(ByVal pValues As SAPbouiCOM.ValidValues, ByVal pSQL As String, ByVal pWithEmpty As Boolean)
                If pWithEmpty Then pValues.Add("", "")
                Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                rs.DoQuery(pSQL)
                While Not rs.EoF
                    Dim v As String = rs.Fields.Item(0).Value.ToString
                    If pValues.Item(v) Is Nothing Then pValues.Add(v, If(rs.Fields.Count > 1, rs.Fields.Item(1).Value.ToString, v))
                    rs.MoveNext()
                End While
            End Sub
        End Class
    End Module
End Namespace
