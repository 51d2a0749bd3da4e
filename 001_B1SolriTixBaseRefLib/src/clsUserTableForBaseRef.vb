Imports MG2S_SBOClass

''' <summary>
''' Imports mapped file rows into a user table: each row is looked up by a key column, then inserted
''' or updated with plain SQL inside a company transaction.
''' </summary>
Public Class clsUserTableForBaseRef
    Inherits clsObjectForBaseRef

    ''' <summary>
    ''' Kept with its leading "@" as the SQL table name; Substring(1) gives the bare name that
    ''' UserTables and the error file expect.
    ''' </summary>
    Dim TableName As String = Nothing

    ''' <summary>
    ''' When empty, rows are matched on "Code" and both Code and Name must be mapped. Otherwise rows
    ''' are matched on this column, and any mapped Code is ignored, so new rows get a generated
    ''' Code.
    ''' </summary>
    Public ImportToSAP_SpecificKeyField As String = ""
    ''' <summary>
    ''' Last numeric Code handed out, or -1 when not yet known. It persists across rows, so
    ''' consecutive inserts usually skip the MAX query.
    ''' </summary>
    Dim ImportToSAP_NextCode As Integer = -1

    Private Sub New(ByVal pAppName As String, ByRef pComp As SAPbobsCOM.Company, ByRef pAdocn As ADODB.Connection, ByVal pSetStatusBar As dlg_SetStatusBar)
        MyBase.New(pAppName, pComp, pAdocn, pSetStatusBar)
    End Sub

    Public Sub New(ByVal ptableName As String, ByVal pAppName As String, ByRef pComp As SAPbobsCOM.Company, ByRef pAdocn As ADODB.Connection, ByVal pSetStatusBar As dlg_SetStatusBar)
        MyBase.New(pAppName, pComp, pAdocn, pSetStatusBar)
        TableName = ptableName

        ' Strips a leading "@", takes the name as spelled in OUTB via a case-insensitive lookup,
        ' then adds the "@" prefix back, so "@abc" and "ABC" end up the same.
        If TableName IsNot Nothing Then
            If TableName.StartsWith("@") Then TableName = TableName.Substring(1)
            TableName = "@" + SBOTools.GetSelect("SELECT UPPER(""TableName"") from OUTB where UPPER(""TableName"")=UPPER('" + MG2S_ClassLib.Objets.StrClean(TableName, False) + "')")
        End If


        ' A lookup that finds nothing leaves just "@", which is rejected here along with a missing
        ' name.
        If TableName Is Nothing OrElse TableName = "@" Then Throw New Exception("Table non valide")
    End Sub

    Public Overrides ReadOnly Property MappageDefinition(ByVal pTypeImportDefinition As enImportObjectType) As clsMapps
        Get
            ' Rebuilt only on first use or when the import type changes, so the same definition is
            ' reused across calls for one type.
            If _MappageDefinition Is Nothing OrElse pTypeImportDefinition <> _ImportObjectType Then
                _ImportObjectType = pTypeImportDefinition
                _MappageDefinition = New clsMapps(Me, _ImportObjectType, TableName)
            End If
            Return _MappageDefinition
        End Get
    End Property

    Public Overrides Sub GenereErrorFile(ByVal pFileName As String, ByVal pPreviewContainer As Object)
        ' Error rows are tied back to the source through "#RowNum", and the file is labelled with
        ' the table name without "@".
        GenereErrorFile(pFileName, pPreviewContainer, "#RowNum", TableName.Substring(1))
    End Sub
    Public Overrides Function ImportToSAP(ByRef pContainer As Object, Optional ByVal NotifyAvancement As dlg_ImportToSAP_NotifyAvancement = Nothing) As Boolean
        If ImportToSAP_SpecificKeyField = "" Then
            If Not ListOfTrancodedColumns.ContainsKey("Code") OrElse Not ListOfTrancodedColumns.ContainsKey("Name") Then Throw New Exception("Les zones Code et Name ne sont pas mappées")
        End If

        ' A custom key must itself be mapped, because every row lookup filters on it.
        If ImportToSAP_SpecificKeyField <> "" AndAlso Not ListOfTrancodedColumns.ContainsKey(ImportToSAP_SpecificKeyField) Then Throw New Exception("La zone " + ImportToSAP_SpecificKeyField + " n'est pas mappée")

        Dim SpecificKeyField As String = ImportToSAP_SpecificKeyField
        If SpecificKeyField = "" Then SpecificKeyField = "Code"

        Dim HasError As Boolean = False
        ' Cleared at the start so a stop request left from an earlier run cannot cancel this one.
        ImportToSAP_StopCurrentImport = False
        Dim AccessToCont As New ContainerAccessTools(pContainer)
        Dim RowCount As Integer = pContainer.Rows.Count

        For i As Integer = 0 To RowCount - 1
            ' Rows already marked "OK" are skipped, so running the import again only retries rows
            ' that failed, were ignored or were never run.
            If AccessToCont.ContainerReadValue("Statut Import", i) <> "OK" Then
                If NotifyAvancement IsNot Nothing Then
                    NotifyAvancement(i + 1, RowCount, "Enregistrement " + AccessToCont.ContainerReadValue(SpecificKeyField, i))
                End If
                ' "#RowNum" links the grid row to its key in ListOfTrancodedRows, since sorting or
                ' filtering the grid can change the index i.
                Dim RowNum As Integer = AccessToCont.ContainerReadValue("#RowNum", i)
                Dim merror As String()
                If ImportToSAP_IsTest Then
                    merror = ImportRowNumber(RowNum, True)
                Else
                    merror = ImportRowNumber(RowNum, False)
                End If

                If ImportToSAP_IsTest Then
                    AccessToCont.ContainerWriteValue("Statut Import", i, "TEST : " + merror(0))
                Else
                    AccessToCont.ContainerWriteValue("Statut Import", i, merror(0))
                End If

                ' merror is the array from ImportRowNumber: index 0 is the status, index 1 is
                ' "ADD" or "MAJ", and index 2 is the detail text.
                If merror(1) = "ADD" Then
                    AccessToCont.ContainerWriteValue("Détail", i, "Création" + IIf(merror(2) <> "", " : " + merror(2), ""))
                Else
                    AccessToCont.ContainerWriteValue("Détail", i, "Mise à jour" + IIf(merror(2) <> "", " : " + merror(2), ""))
                End If
                ' Only "ERREUR" makes the result False. "IGNORE" rows leave it True.
                If merror(0) = "ERREUR" Then HasError = True
            End If

            ' Checked after each row, so the current row always finishes. The flag is reset so the
            ' next run starts normally.
            If ImportToSAP_StopCurrentImport = True Then ImportToSAP_StopCurrentImport = False : Exit For
        Next

        Return Not HasError
    End Function


    ''' <summary>
    ''' Returns {status, "ADD"/"MAJ", detail}. With pTest the SQL runs, then the transaction is
    ''' rolled back, so constraint errors still show up but nothing is kept.
    ''' </summary>
    Public Function ImportRowNumber(ByVal pRow As Integer, ByVal pTest As Boolean) As String()
        Dim lRst As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim mret(2) As String
        mret(0) = ""
        mret(1) = "ADD"
        mret(2) = ""

        Dim mTry As Integer = 1

        Dim MeasCursor As New MG2S_ClassLib.clsChrono(True, True)

        Try
            Dim aRow As Hashtable = ListOfTrancodedRows(pRow)
            ' A row whose fields all mapped to Nothing never reaches ListOfTrancodedRows, so it is
            ' reported here.
            If aRow Is Nothing Then mret(0) = "ERREUR" : mret(2) = "Ligne inéxistante" : GoTo EndImport

            Dim SpecificKeyField As String = "Code"
            Dim SpecificKeyFieldWhere As String = " Where ""Code"" = @NEXTCODE "
            If ImportToSAP_SpecificKeyField <> "" Then SpecificKeyField = ImportToSAP_SpecificKeyField
            Dim Code As String = ""
            Dim Name As String = ""

            Dim exists As Boolean = False
            ' Upper-cases both sides, so a row value "abc" matches a stored "ABC". If a record is
            ' found, its Code is kept and used in the UPDATE.
            lRst.DoQuery("SELECT ""Code"", ""Name"" from """ + TableName + """ where UPPER(""" + SpecificKeyField + """)='" + MG2S_ClassLib.Objets.StrClean(aRow(SpecificKeyField).ToString.ToUpper, False) + "'")

            If Not lRst.EoF Then : Code = lRst.Fields.Item(0).Value.ToString : Name = lRst.Fields.Item(1).Value.ToString : mret(1) = "MAJ" : exists = True

            End If

            ' Creation mode never touches existing records, and modification mode never creates
            ' new ones. Both cases return "IGNORE" without opening a transaction.
            If exists And ImportToSAP_ImportMode = enImportMode.eCreation Then
                mret(0) = "IGNORE"
                mret(2) = "Cette entrée existe déja dans la table"
                GoTo EndImport
            End If
            If Not exists And ImportToSAP_ImportMode = enImportMode.eModification Then
                mret(0) = "IGNORE"
                mret(2) = "Aucun enregistrement concordant trouvé"
                GoTo EndImport
            End If

            Dim UpdateSet As String = ""
            ' Keys other than Code, Name and "U_" fields are dropped. Code is taken from the row
            ' only when it is the match key. Name goes into the SET only for existing records,
            ' because new records get it through the INSERT.
            For Each zKey As String In aRow.Keys
                If zKey = "Code" AndAlso SpecificKeyField = "Code" Then
                    Code = aRow(zKey)
                ElseIf zKey = "Name" Then
                    Name = aRow(zKey)
                    If exists Then
                        If UpdateSet <> "" Then UpdateSet += ", "
                        UpdateSet += " ""Name""='" + MG2S_ClassLib.Objets.StrClean(Name, False) + "' "
                    End If
                ElseIf zKey.StartsWith("U_") Then
                    Dim uFldKey As String = zKey
                    If UpdateSet <> "" Then UpdateSet += ", "
                    ' Uses the type names recorded by SetMapps. Dates are written as yyyyMMdd
                    ' text, strings are quoted after StrClean, and numbers go in unquoted through
                    ' Str.
                    Select Case ListOfTrancodedColumnTypes(zKey)
                        Case "System.DateTime"
                            UpdateSet += " """ + zKey + """='" + Format(aRow(zKey), "yyyyMMdd") + "' "
                        Case "System.String"
                            UpdateSet += " """ + zKey + """='" + MG2S_ClassLib.Objets.StrClean(aRow(zKey).ToString, False) + "' "
                        Case Else
                            UpdateSet += " """ + zKey + """=" + Str(aRow(zKey))
                    End Select
                End If
            Next

            ' Opened only after the read-only lookups, so the INSERT and the UPDATE of "U_" fields
            ' commit or roll back together.
            sbocomp.StartTransaction()

            If exists = False Then
                If Code = "" Then
                    ' Checks whether the code after the cached one is free. For example, with the
                    ' cache at 41, it tests "00000042". If that code is taken, or the cache is -1,
                    ' the code comes from MAX(Code)+1 instead.
                    lRst.DoQuery("Select 1 from """ + TableName + """ where ""Code""='" + (ImportToSAP_NextCode + 1).ToString.PadLeft(8, "0"c) + "'")
                    If ImportToSAP_NextCode = -1 OrElse Not lRst.EoF Then
                        lRst.DoQuery("Select Max(cast(""Code"" as integer)) from """ + TableName + """")
                        If Not lRst.EoF Then
                            ' If MAX is 41, the new Code is 42, padded to "00000042". This assumes
                            ' existing Codes cast to integers.
                            ImportToSAP_NextCode = lRst.Fields.Item(0).Value + 1
                        Else
                            ImportToSAP_NextCode = 1
                        End If
                    Else
                        ImportToSAP_NextCode = ImportToSAP_NextCode + 1
                    End If
                    Code = ImportToSAP_NextCode.ToString.PadLeft(8, "0"c)
                End If
                ' Name falls back to the Code, so an unmapped or empty Name is never inserted
                ' blank.
                If Name = "" Then Name = Code
                lRst.DoQuery("INSERT INTO """ + TableName + """ (""Code"",""Name"") Values ('" + MG2S_ClassLib.Objets.StrClean(Code, False) + "','" + MG2S_ClassLib.Objets.StrClean(Name, False) + "')")
            End If

            If UpdateSet <> "" Then
                ' Also runs right after the INSERT, because the INSERT writes only Code and Name.
                lRst.DoQuery("UPDATE """ + TableName + """ SET " + UpdateSet + " Where ""Code"" = '" + MG2S_ClassLib.Objets.StrClean(Code, False) + "' ")
            End If

            If pTest = True Then
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            Else
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
            End If

            mret(0) = "OK"
        Catch ex As Exception
            ' Rolls back only if the transaction was opened, since a failure before
            ' StartTransaction leaves none open.
            If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)

            mret(0) = "ERREUR"
            If ex.InnerException IsNot Nothing Then
                mret(2) = ex.Message + " ( " + ex.InnerException.Message + ")"
            Else
                mret(2) = ex.Message
            End If
        End Try

' Reached from the GoTo jumps, the catch and normal completion, so the recordset is released on
' every path.
EndImport:
        If System.Runtime.InteropServices.Marshal.IsComObject(lRst) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(lRst)
        Return mret
    End Function

    ''' <summary>
    ''' Registers one target column and fills that column for every file row, keyed by row index.
    ''' "U_" targets are typed from the user field definition; other targets are kept as strings.
    ''' </summary>
    Public Overrides Sub SetMapps(ByVal TargetZU As String, ByVal TargetField As String, ByVal SourceField As String, ByVal SourceValue As String, ByVal SourceDevise As String)
        Dim sboob As SAPbobsCOM.SBObob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Dim ActTable As SAPbobsCOM.UserTable = sbocomp.UserTables.Item(TableName.Substring(1))
        If TargetField.StartsWith("U_") Then

            ListOfTrancodedColumns.Add(TargetZU, TargetField)

            Dim FieldType As SAPbobsCOM.BoFieldTypes
            Try
                ' Any failure reading the field definition becomes the message that the user field
                ' does not exist.
                FieldType = ActTable.UserFields.Fields.Item(TargetField).Type

                ' Field types other than these four get no entry in ListOfTrancodedColumnTypes.
                Select Case FieldType
                    Case SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFieldTypes.db_Memo
                        ListOfTrancodedColumnTypes.Add(TargetZU, GetType(String).ToString)

                    Case SAPbobsCOM.BoFieldTypes.db_Numeric
                        ListOfTrancodedColumnTypes.Add(TargetZU, GetType(Integer).ToString)

                    Case SAPbobsCOM.BoFieldTypes.db_Float
                        ListOfTrancodedColumnTypes.Add(TargetZU, GetType(Double).ToString)

                    Case SAPbobsCOM.BoFieldTypes.db_Date
                        ListOfTrancodedColumnTypes.Add(TargetZU, GetType(DateTime).ToString)

                End Select
            Catch ex As Exception
                Throw New Exception("Impossible de mapper le champ " + TargetField + ". La ZU n'éxiste pas.")
            End Try

            For i As Integer = 0 To ListOfFileRow.Count - 1
                Dim ZInput As New Hashtable
                If ListOfFileRow.ContainsKey(i) Then ZInput = ListOfFileRow(i)
                ' A Nothing value leaves that row out for this column. If every mapping returns
                ' Nothing for a row, the row never exists in ListOfTrancodedRows.
                Dim ZValue As String = GetValue(SourceField, SourceValue, ZInput)

                If ZValue IsNot Nothing Then
                    Dim aRow As New Hashtable
                    ' Each Hashtable is taken out and added back so one row collects all its
                    ' mapped columns.
                    If ListOfTrancodedRows.ContainsKey(i) Then
                        aRow = ListOfTrancodedRows(i)
                        ListOfTrancodedRows.Remove(i)
                    End If
                    ' The first value mapped to a target wins, and later mappings to the same
                    ' target are skipped.
                    If Not aRow.Contains(TargetZU) Then
                        Select Case FieldType
                            Case SAPbobsCOM.BoFieldTypes.db_Numeric
                                ' xVal turns the text into a number, and CInt then rounds it for
                                ' integer fields.
                                aRow.Add(TargetZU, CInt(MG2S_ClassLib.Objets.xVal(ZValue)))
                            Case SAPbobsCOM.BoFieldTypes.db_Float
                                aRow.Add(TargetZU, MG2S_ClassLib.Objets.xVal(ZValue))
                            Case SAPbobsCOM.BoFieldTypes.db_Date
                                Dim mrst As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                Dim mDate As Date = Nothing
                                Try
                                    ' Tries SBOTools' parser first, then the DI API's
                                    ' Format_StringToDate. A failure in either stays silent until
                                    ' both leave the default date.
                                    mDate = SBOTools.DStr2Date(ZValue)
                                Catch ex As Exception
                                End Try
                                If mDate = Nothing Then
                                    Try
                                        mrst = sboob.Format_StringToDate(ZValue)
                                        If Not mrst.EoF Then
                                            mDate = mrst.Fields.Item(0).Value
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                                ' A value that neither parser accepts stops the whole mapping
                                ' instead of being stored as an empty date.
                                If mDate = Nothing Then Throw New Exception("Impossible de mapper le champ " + TargetField + ". La valeur '" + ZValue + "' n'est pas une date valide.")
                                aRow.Add(TargetZU, mDate)
                            Case Else
                                aRow.Add(TargetZU, ZValue)
                        End Select
                    End If
                    ListOfTrancodedRows.Add(i, aRow)
                End If
            Next

        Else
            ' Code, Name and other non-"U_" targets are always typed as strings.
            ListOfTrancodedColumns.Add(TargetZU, TargetField)
            ListOfTrancodedColumnTypes.Add(TargetZU, GetType(String).ToString)

            For i As Integer = 0 To ListOfFileRow.Count - 1
                Dim ZInput As New Hashtable
                If ListOfFileRow.ContainsKey(i) Then ZInput = ListOfFileRow(i)
                Dim ZValue As String = GetValue(SourceField, SourceValue, ZInput)

                If ZValue IsNot Nothing Then
                    Dim aRow As New Hashtable
                    If ListOfTrancodedRows.ContainsKey(i) Then
                        aRow = ListOfTrancodedRows(i)
                        ListOfTrancodedRows.Remove(i)
                    End If
                    ' There is no Contains check here, so mapping the same non-"U_" target twice
                    ' makes Hashtable.Add throw on the duplicate key.
                    aRow.Add(TargetZU, ZValue)
                    ListOfTrancodedRows.Add(i, aRow)
                End If
            Next
        End If
    End Sub

End Class
