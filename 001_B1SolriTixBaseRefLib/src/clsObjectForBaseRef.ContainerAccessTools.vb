Partial Public MustInherit Class clsObjectForBaseRef

    Partial Public Class ContainerAccessTools

        ''' <summary>
        ''' Runs pSQL into pContainer: a UI DataTable (a grid's) or a DI Recordset runs it itself, a
        ''' .NET DataTable is filled with its columns and rows; with Nothing there is nothing to fill.
        ''' </summary>
        Public Shared Sub ContainerExecuteQuery(ByRef pContainer As Object, ByVal pSQL As String, ByVal pAdo As ADODB.Connection)
            If TypeOf (pContainer) Is SAPbouiCOM.DataTable Then
                CType(pContainer, SAPbouiCOM.DataTable).ExecuteQuery(pSQL)
            ElseIf TypeOf (pContainer) Is SAPbobsCOM.Recordset Then
                CType(pContainer, SAPbobsCOM.Recordset).DoQuery(pSQL)
            ElseIf TypeOf (pContainer) Is System.Data.DataTable Then
                Dim Dt As System.Data.DataTable = CType(pContainer, System.Data.DataTable)
                Dim Rs As ADODB.Recordset = pAdo.Execute(pSQL)
                Dt.Clear()
                Dt.Columns.Clear()
                For i As Integer = 0 To Rs.Fields.Count - 1
                    Dt.Columns.Add(Rs.Fields.Item(i).Name, GetType(Object))
                Next
                While Not Rs.EOF
                    Dim Row As System.Data.DataRow = Dt.NewRow
                    For i As Integer = 0 To Rs.Fields.Count - 1
                        Row(i) = Rs.Fields.Item(i).Value
                    Next
                    Dt.Rows.Add(Row)
                    Rs.MoveNext()
                End While
            End If
        End Sub

        ''' <summary>The value of column pColName in row pRow (0-based) of the container.</summary>
        Public Function ContainerReadValue(ByVal pColName As String, ByVal pRow As Integer) As Object
            Select Case ContainerType
                Case enContainerType.Sap_DataTable
                    Return CType(Container, SAPbouiCOM.DataTable).GetValue(pColName, pRow)
                Case enContainerType.Sap_RecordSet
                    Return RecordsetAt(pRow).Fields.Item(pColName).Value
                Case Else
                    Return CType(Container, System.Data.DataTable).Rows(pRow)(pColName)
            End Select
        End Function

        ''' <summary>Sets column pColName of row pRow (0-based) of the container to pValue.</summary>
        Public Sub ContainerWriteValue(ByVal pColName As String, ByVal pRow As Integer, ByVal pValue As Object)
            Select Case ContainerType
                Case enContainerType.Sap_DataTable
                    CType(Container, SAPbouiCOM.DataTable).SetValue(pColName, pRow, pValue)
                Case enContainerType.Sap_RecordSet
                    RecordsetAt(pRow).Fields.Item(pColName).Value = pValue
                Case Else
                    CType(Container, System.Data.DataTable).Rows(pRow)(pColName) = pValue
            End Select
        End Sub

        ' A DI recordset reads forward only: it is moved to its row pRow.
        Private Function RecordsetAt(ByVal pRow As Integer) As SAPbobsCOM.Recordset
            Dim Rs As SAPbobsCOM.Recordset = CType(Container, SAPbobsCOM.Recordset)
            Rs.MoveFirst()
            For i As Integer = 1 To pRow
                Rs.MoveNext()
            Next
            Return Rs
        End Function

    End Class

End Class
