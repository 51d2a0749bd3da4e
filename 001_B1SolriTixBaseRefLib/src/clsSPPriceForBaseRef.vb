' Turns the rows of an import file into special prices for the SAP Business One company, in three
' stages that share the transcoded row and column tables. SetMapps runs once per mapped source
' column and fills, for every file row index, a Hashtable of typed values, along with a catalogue
' of column labels and type names. InterpreteValues and ExpandRows can then reshape those rows.
' TranscoddedLoad copies the rows into a timed temporary table, fills InternalDT and loads a
' preview ordered by "Prix". ImportToSAP then walks that preview one price group at a time. It
' calls ImportRowNumber, which writes the staging tables and rebuilds the ERP special price
' through GetFromBaseRef, so TranscoddedLoad must run before any import.
Imports MG2S_ClassLib.Objets
Imports MG2S_SBOClass.SBOTools.DI
Imports MG2S_SBOClass.SBOTools.SBO

''' <summary>
''' Works on ListOfFileRow, ListOfTrancodedRows, ListOfTrancodedColumns, ListOfTrancodedColumnTypes,
''' sbocomp, AdocnSBO and LastImportErrors, none of which is declared in this class. The transcoded
''' tables are keyed by row index (0..Count-1) and by target key, and the column catalogue maps each
''' key to the label used as the column name further down.
''' </summary>
Public Class clsSPPriceForBaseRef
    Inherits clsObjectForBaseRef

    ''' <summary>
    ''' Table mémoire utilisée pour optimiser les imports et créer l'ensemble des transactions
    ''' </summary>
    ''' <remarks></remarks>
    Dim InternalDT As New DataTable

    Public Sub New(ByVal pAppName As String, ByRef pComp As SAPbobsCOM.Company, _
              ByRef pAdocn As ADODB.Connection, ByVal pSetStatusBar As dlg_SetStatusBar)
        MyBase.New(pAppName, pComp, pAdocn, pSetStatusBar)
    End Sub

    ''' <summary>
    ''' Records one mapping and evaluates it against every file row. There are three routes: the
    ''' "Create@SAP" flag, an "IT." interpreter column, or a "table.field" target whose user-field
    ''' type decides the stored .NET type. Each route adds the column to both catalogues with
    ''' Hashtable.Add, so a key that is already present throws, except on the table.field route,
    ''' which renames duplicates. Rows are merged by taking the existing row Hashtable out, adding
    ''' the new cell and putting it back under the same index.
    ''' </summary>
    Public Overrides Sub SetMapps(ByVal TargetZU As String, ByVal TargetField As String, ByVal SourceField As String, ByVal SourceValue As String, ByVal SourceDevise As String)

        ' The flag column is labelled "Créer" and typed String. A row with no value gets "N", and
        ' values are uppercased, so "y" is stored as "Y".
        If TargetZU = "Create@SAP" Then
            ListOfTrancodedColumns.Add(TargetZU, "Créer")
            ListOfTrancodedColumnTypes.Add(TargetZU, GetType(String).ToString)

            ' Indexes run from 0 to Count-1 whether or not each key exists. A missing index gives
            ' GetValue an empty Hashtable instead of failing.
            For I As Integer = 0 To ListOfFileRow.Count - 1
                Dim FileRow As Hashtable = New Hashtable
                If ListOfFileRow.ContainsKey(I) Then FileRow = ListOfFileRow(I)

                Dim vValue As String = GetValue(SourceField, SourceValue, FileRow)

                If vValue Is Nothing Then
                    vValue = "N"
                End If

                If Not vValue Is Nothing Then
                    Dim TrancodedRow As Hashtable = New Hashtable
                    If ListOfTrancodedRows.ContainsKey(I) Then
                        TrancodedRow = ListOfTrancodedRows(I)
                        ' The row is removed before being re-added because Hashtable.Add throws on
                        ' an existing key.
                        ListOfTrancodedRows.Remove(I)
                    End If
                    TrancodedRow.Add(TargetZU, vValue.ToUpper)
                    ListOfTrancodedRows.Add(I, TrancodedRow)
                End If
            Next
            ' Leaving here keeps the flag out of the field-typing path below, which would need a
            ' "table.field" target.
            Exit Sub
        End If

        Dim vNow As DateTime = Now
        ' A SourceField or TargetField of "-1" leaves all state untouched.
        If SourceField <> "-1" Then
            If TargetField = "-1" Then
                Exit Sub
            End If

            ' The three user tables are opened only to read the declared type of the target field.
            ' oBob serves as a second parser for dates the first parser rejects.
            Dim UT2 As SAPbobsCOM.UserTable = sbocomp.UserTables.Item("MG2S_DVT_OSPP")
            Dim UT3 As SAPbobsCOM.UserTable = sbocomp.UserTables.Item("MG2S_DVT_SPP1")
            Dim UT4 As SAPbobsCOM.UserTable = sbocomp.UserTables.Item("MG2S_DVT_SPP2")
            Dim oBob As SAPbobsCOM.SBObob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

            ' For interpreter columns the key and the label are both TargetZU ("IT.<name>"). That
            ' is why the check on the labels below can refuse a second interpreter: only one
            ' interpreter column may exist.
            If TargetZU.StartsWith("IT.") Then
                For Each vColumn As String In ListOfTrancodedColumns.Values
                    If vColumn.StartsWith("IT.") Then
                        Throw New Exception("Impossible de mapper la colonne " & SourceField & " a l'interpreteur " & vColumn.Substring(3) & ". Seul une colonne peut être interprétée.")
                    End If
                Next

                ListOfTrancodedColumns.Add(TargetZU, TargetZU)
                ListOfTrancodedColumnTypes.Add(TargetZU, GetType(String).ToString)

                For I As Integer = 0 To ListOfFileRow.Count - 1
                    Dim FileRow As Hashtable = New Hashtable
                    If ListOfFileRow.ContainsKey(I) Then FileRow = ListOfFileRow(I)

                    Dim vValue As String = GetValue(SourceField, SourceValue, FileRow)
                    Dim TrancodedRow As Hashtable = New Hashtable
                    If ListOfTrancodedRows.ContainsKey(I) Then
                        TrancodedRow = ListOfTrancodedRows(I)
                        ListOfTrancodedRows.Remove(I)
                    End If

                    ' Interpreter input stays as the raw string, possibly Nothing.
                    ' InterpreteValues later hands these rows to the interpreter unchanged.
                    If Not TrancodedRow.Contains(TargetZU) Then TrancodedRow.Add(TargetZU, vValue)
                    ListOfTrancodedRows.Add(I, TrancodedRow)
                Next
            Else
                ' A TargetField such as "SPP1.FromDate" gives reftable "SPP1" and reffield
                ' "U_FromDate". Without a dot, IndexOf returns -1 and Substring throws.
                Dim reftable = TargetField.Substring(0, TargetField.IndexOf("."))
                Dim reffield = "U_" & TargetField.Substring(TargetField.IndexOf(".") + 1)

                Dim vFieldType As SAPbobsCOM.BoFieldTypes
                ' A reftable other than OSPP, SPP1 or SPP2 leaves vFieldType at its default value.
                Select Case reftable
                    Case "OSPP"
                        vFieldType = UT2.UserFields.Fields.Item(reffield).Type
                    Case "SPP1"
                        vFieldType = UT3.UserFields.Fields.Item(reffield).Type
                    Case "SPP2"
                        vFieldType = UT4.UserFields.Fields.Item(reffield).Type
                End Select

                ' A repeated target gets a numbered key and a suffixed label. A second mapping to
                ' "SPP1.Price" becomes key ".1.SPP1.Price" with label "SPP1.Price(1)", and a third
                ' becomes ".2.SPP1.Price" with "SPP1.Price(2)". ExpandRows later turns these
                ' numbered keys into extra rows.
                Dim ii As Integer = 0
                While ListOfTrancodedColumns.ContainsKey(TargetZU)
                    ii = ii + 1
                    TargetZU = "." & ii.ToString & "." & TargetField
                End While

                If ii <> 0 Then TargetField = TargetField & "(" & ii.ToString & ")"

                ListOfTrancodedColumns.Add(TargetZU, TargetField)
                Try
                    ' Alpha and Memo map to String, Numeric to Integer, Float to Double and Date
                    ' to DateTime. Any other field type adds no type entry, and TranscoddedLoad
                    ' then falls back to its default column handling.
                    Select Case vFieldType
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
                    Throw New Exception("Impossible de mapper le champ " & TargetField & ". La ZU n'éxiste pas.")
                End Try

                For I As Integer = 0 To ListOfFileRow.Count - 1
                    Dim FileRow As Hashtable = New Hashtable
                    If ListOfFileRow.ContainsKey(I) Then FileRow = ListOfFileRow(I)

                    Dim vValue As String = GetValue(SourceField, SourceValue, FileRow)
                    ' A row with no value gets no cell for this key, so later lookups of that key
                    ' in the row return Nothing.
                    If vValue Is Nothing Then Continue For

                    Dim TrancodedRow As Hashtable = New Hashtable
                    If ListOfTrancodedRows.ContainsKey(I) Then
                        TrancodedRow = ListOfTrancodedRows(I)
                        ListOfTrancodedRows.Remove(I)
                    End If
                    ' A cell already present under this key is kept, so the first value written
                    ' for a row wins.
                    If Not TrancodedRow.Contains(TargetZU) Then

                        Select Case vFieldType
                            Case SAPbobsCOM.BoFieldTypes.db_Numeric
                                ' CInt rounds half to even, so a numeric field fed 2.5 by xVal
                                ' stores 2.
                                TrancodedRow.Add(TargetZU, CInt(xVal(vValue)))
                            Case SAPbobsCOM.BoFieldTypes.db_Float
                                TrancodedRow.Add(TargetZU, xVal(vValue))
                            Case SAPbobsCOM.BoFieldTypes.db_Date
                                Dim dDate As Date
                                Dim vRs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                Try
                                    ' Date parsing has two tries whose errors are swallowed:
                                    ' DStr2Date first, then the company's Format_StringToDate,
                                    ' which returns a one-row recordset. If dDate is still
                                    ' Date.MinValue after both, the whole mapping fails with an
                                    ' error naming the value. An input that really means
                                    ' 01/01/0001 therefore fails as well.
                                    dDate = MG2S_SBOClass.SBOTools.DStr2Date(vValue)
                                Catch ex As Exception

                                End Try

                                If dDate = Date.MinValue Then
                                    Try
                                        vRs = oBob.Format_StringToDate(vValue)
                                        If Not vRs.EoF Then
                                            dDate = vRs.Fields.Item(0).Value
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If

                                If dDate = Date.MinValue Then
                                    Throw New Exception("Impossible de mapper le champ " & TargetField & ". La valeur '" & vValue & "' n'est pas une date valide.")
                                End If

                                TrancodedRow.Add(TargetZU, dDate)

                            Case Else
                                TrancodedRow.Add(TargetZU, vValue)
                        End Select

                    End If
                    ' The row is re-added even when this mapping changed nothing in it, because it
                    ' was removed above.
                    ListOfTrancodedRows.Add(I, TrancodedRow)
                Next

            End If

        End If
    End Sub

    ''' <summary>
    ''' Applies the single interpreter column, if any, to every transcoded row. The "IT." column is
    ''' dropped from the catalogue, and the interpreter's own output columns (ListOfCol names and
    ''' types) are appended where no mapped column already has that key. Each input row may yield
    ''' several output rows. All of them are renumbered 0,1,2,… and reduced to the final column set.
    ''' Without an interpreter column the method returns before changing anything.
    ''' </summary>
    Public Sub InterpreteValues()
        Dim EmptyDataQualityTypes As New System.Collections.Hashtable
        Dim EmptyDataQualityLevels As New System.Collections.Hashtable
        Dim EmptyTrancodedColumns As New System.Collections.Hashtable
        Dim EmptyTrancodedColumnTypes As New System.Collections.Hashtable
        Dim vInterpreteur As clsInterpreteurs = Nothing
        Dim vColunmCle As String = ""

        For Each Column As String In Me.ListOfTrancodedColumns.Keys
            If Column.StartsWith("IT.") Then
                ' The interpreter is looked up by the text after "IT.", so key "IT.Tarif" looks up
                ' "Tarif".
                vInterpreteur = clsInterpreteurs.ListOfInterpreteur(Column.Substring(3))
            Else
                EmptyTrancodedColumns.Add(Column, Me.ListOfTrancodedColumns(Column))
                EmptyTrancodedColumnTypes.Add(Column, Me.ListOfTrancodedColumnTypes(Column))
            End If
        Next

        If vInterpreteur Is Nothing Then Exit Sub

        For Each ColName As String In vInterpreteur.ListOfCol.Keys
            If Not EmptyTrancodedColumns.ContainsKey(ColName) Then
                EmptyTrancodedColumns.Add(ColName, ColName)
                EmptyTrancodedColumnTypes.Add(ColName, vInterpreteur.ListOfCol(ColName))
            End If
        Next

        Dim NewTrancodedRows As New System.Collections.Hashtable
        For Each r As Integer In Me.ListOfTrancodedRows.Keys
            Dim interpreted As Hashtable = vInterpreteur.InterpreteRow(ListOfTrancodedRows(r))
            For Each k As Integer In interpreted.Keys
                Dim row As Hashtable = interpreted(k)
                Dim outrow As New Hashtable
                ' Hashtable's indexer returns Nothing for a missing key, so a column the
                ' interpreter did not fill becomes an empty cell instead of an error.
                For Each c As String In EmptyTrancodedColumns.Keys
                    outrow.Add(c, row(c))
                Next
                ' Using the current Count as key numbers rows densely from 0, which the 0..Count-1
                ' loops in TranscoddedLoad rely on.
                NewTrancodedRows.Add(NewTrancodedRows.Count, outrow)
            Next
        Next

        ' All three tables are swapped at the end, so an exception from the interpreter leaves the
        ' previous state intact.
        ListOfTrancodedRows = NewTrancodedRows
        ListOfTrancodedColumns = EmptyTrancodedColumns
        ListOfTrancodedColumnTypes = EmptyTrancodedColumnTypes

    End Sub

    ''' <summary>
    ''' Spreads the numbered duplicate columns made by SetMapps over extra rows. Each input row
    ''' becomes MaxDynamicExpand+1 rows, and row i takes ".i.&lt;col&gt;" where that key exists,
    ''' otherwise the plain column. With keys "SPP1.Price", ".1.SPP1.Price" and ".2.SPP1.Price", one
    ''' file row becomes three rows priced from the plain column, then from ".1.", then from ".2.".
    ''' Numbered keys are removed from the catalogue, and the plain columns keep their labels and
    ''' types.
    ''' </summary>
    Public Sub ExpandRows()
        Dim MaxDynamicExpand As Integer = 0
        Dim EmptyTrancodedColumns As New System.Collections.Hashtable
        Dim EmptyTrancodedColumnTypes As New System.Collections.Hashtable

        For Each Column As String In Me.ListOfTrancodedColumns.Keys
            If Column.StartsWith(".") Then
                ' The number is read between the leading dot and the next dot: ".12.SPP1.Price"
                ' becomes "12.SPP1.Price", then "12", then 12.
                Dim colName = Column.Substring(1)
                colName = colName.Substring(0, colName.IndexOf("."))
                If MaxDynamicExpand < CInt(colName) Then
                    MaxDynamicExpand = CInt(colName)
                End If
            Else
                EmptyTrancodedColumns.Add(Column, Me.ListOfTrancodedColumns(Column))
                EmptyTrancodedColumnTypes.Add(Column, Me.ListOfTrancodedColumnTypes(Column))
            End If
        Next

        Dim NewTrancodedRows As New System.Collections.Hashtable

        For Each r As Integer In ListOfTrancodedRows.Keys
            Dim TrancodedRow As Hashtable = ListOfTrancodedRows(r)
            ' Index 0 always reads the plain column, since SetMapps never creates ".0." keys. A
            ' row without a value under a numbered key repeats the plain value in that extra row.
            For i As Integer = 0 To MaxDynamicExpand
                Dim NewRow As New Hashtable

                For Each c As String In EmptyTrancodedColumns.Keys
                    Dim CellValue As Object
                    If TrancodedRow.ContainsKey("." & i.ToString & "." & c) Then
                        CellValue = TrancodedRow("." & i.ToString & "." & c)
                    Else
                        CellValue = TrancodedRow(c)
                    End If
                    NewRow.Add(c, CellValue)
                Next
                ' Output rows are numbered densely from 0, as TranscoddedLoad expects.
                NewTrancodedRows.Add(NewTrancodedRows.Count, NewRow)
            Next
        Next

        ListOfTrancodedRows = NewTrancodedRows
        ListOfTrancodedColumns = EmptyTrancodedColumns
        ListOfTrancodedColumnTypes = EmptyTrancodedColumnTypes
    End Sub

    ''' <summary>
    ''' Fills InternalDT, and creates and drops the temporary table, without a preview container.
    ''' The Boolean result is discarded, so a failure shows only in LastImportErrors.
    ''' </summary>
    Public Sub PreloadDataTable()
        TranscoddedLoad(Nothing)
    End Sub

    ''' <summary>
    ''' Four texts are built side by side from the same column walk: the CREATE TABLE statement, the
    ''' INSERT column list, a per-row SELECT template with ["key"] placeholders, and the preview
    ''' query. InternalDT columns are added in the same order. When isB1HVersion is set, rows reach
    ''' the temporary table through batched INSERT … SELECT … FROM DUMMY UNION ALL statements;
    ''' otherwise InternalDT is bulk-copied. The preview, ordered by Prix, is then run into
    ''' pContainer, and the table is dropped in Finally. It returns True on success, or False with
    ''' LastImportErrors set.
    ''' </summary>
    Public Overrides Function TranscoddedLoad(ByRef pContainer As Object, Optional ByVal pWithProceedInfo As Boolean = False) As Boolean
        Dim vStr As New System.Text.StringBuilder("")
        Dim vProceedStr As System.Text.StringBuilder
        Dim dtInserted As Boolean = False

        Dim oBob As SAPbobsCOM.SBObob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Dim resultats As Boolean

        ' The name carries the current time down to the second, in yyyyMMddHHmmss form.
        Dim TempTableName As String = "TMP_TRANS_" & Format(Now, "yyyyMMddHHmmss")
        Dim vNow As DateTime = Now

        InternalDT = New DataTable

        Try
            '***************************************************
            'CREATION DE LA TABLE TEMPORAIRE
            '***************************************************

            vProceedStr = New Text.StringBuilder("")
            vStr = New Text.StringBuilder("")

            ' Column SQL types follow the type names: Int32 to Integer, Double to Numeric(19,6),
            ' String to ntext, DateTime to DateTime, and anything else (including no type entry)
            ' to nvarchar(100).
            vStr.Append("CREATE TABLE """ & TempTableName & """ ( ")
            vStr.Append("""Prix"" nvarchar(4000)")

            ' With pWithProceedInfo, the preview adds a computed "Statut Import" column set to
            ' 'Non Traité' and an empty "Détail" column. ImportToSAP reads and overwrites both in
            ' the container.
            If pWithProceedInfo = True Then vProceedStr.Append("Select ""Prix"", cast('Non Traité' as varchar(20)) ""Statut Import"", cast('' as varchar(8000)) ""Détail"",")
            If pWithProceedInfo = False Then vProceedStr.Append("Select ""Prix"", ")

            ' "Prix" and "Créer dans SAP" are added first and in the same order as in CREATE
            ' TABLE, because the bulk copy below maps columns by position.
            InternalDT.Columns.Add("Prix", GetType(String))

            vStr.Append(",""Créer dans SAP"" nvarchar(10)")
            vProceedStr.Append("""Créer dans SAP""")

            Dim SelectRowInfo As New System.Text.StringBuilder("Insert Into " & TempTableName & " (""Prix"",""Créer dans SAP""")
            ' Each bracketed key is a placeholder that the row loop replaces with a literal for
            ' that row's value, or with null.
            Dim SelectRowDetail As String = "SELECT [""Prix""], [""Créer dans SAP""]"
            InternalDT.Columns.Add("Créer dans SAP", GetType(String))
            For Each ColName As String In Me.ListOfTrancodedColumns.Keys
                ' The flag column gets no typed column of its own. Its value only feeds the fixed
                ' "Créer dans SAP" column, which the inserts always set to NULL.
                If Not ColName = "Create@SAP" Then
                    vProceedStr.Append("," & """" & ColName & """")
                    SelectRowInfo.Append("," & """" & StrClean(ListOfTrancodedColumns(ColName).ToString, False) & """")
                    SelectRowDetail = SelectRowDetail & ",[""" & ColName & """]"

                    Select Case ListOfTrancodedColumnTypes(ColName)
                        Case GetType(Integer).ToString
                            InternalDT.Columns.Add(ListOfTrancodedColumns(ColName).ToString, GetType(Integer))
                            vStr.Append("," & """" & StrClean(ListOfTrancodedColumns(ColName).ToString, False) & """ Integer")
                        Case GetType(Double).ToString
                            InternalDT.Columns.Add(ListOfTrancodedColumns(ColName).ToString, GetType(Double))
                            vStr.Append("," & """" & StrClean(ListOfTrancodedColumns(ColName).ToString, False) & """ Numeric(19,6)")
                        Case GetType(String).ToString
                            InternalDT.Columns.Add(ListOfTrancodedColumns(ColName).ToString, GetType(String))
                            vStr.Append("," & """" & StrClean(ListOfTrancodedColumns(ColName).ToString, False) & """ ntext")
                        Case GetType(DateTime).ToString
                            InternalDT.Columns.Add(ListOfTrancodedColumns(ColName).ToString, GetType(DateTime))
                            vStr.Append("," & """" & StrClean(ListOfTrancodedColumns(ColName).ToString, False) & """ DateTime")
                        Case Else
                            InternalDT.Columns.Add(ListOfTrancodedColumns(ColName).ToString, GetType(String))
                            vStr.Append("," & """" & StrClean(ListOfTrancodedColumns(ColName).ToString, False) & """ nvarchar(100)")
                    End Select
                End If

            Next
            SelectRowInfo.Append(") ")

            AdocnSBO.Execute(vStr.ToString & " )")
            ' Setting the flag as soon as the table exists makes Finally drop it even if a later
            ' step throws.
            dtInserted = True

            '***************************************************
            'REMPLISSAGE DE LA TABLE TEMPORAIRE
            '***************************************************

            Dim vStrInsert As New Text.StringBuilder("")
            Dim rowcount As Integer = 0

            For I As Integer = 0 To ListOfTrancodedRows.Count - 1
                Dim SelectRow As New Text.StringBuilder(SelectRowDetail & " FROM DUMMY")

                Dim TrancodedRow As Hashtable = New Hashtable
                ' A missing index gives an empty row, whose cells all go to the database as null.
                If ListOfTrancodedRows.ContainsKey(I) Then TrancodedRow = ListOfTrancodedRows(I)

                Dim vNewRow As DataRow = InternalDT.NewRow
                ' Prix groups the rows of one special price: "Article : 'A1' ; Part. :'C1'" by
                ' partner or "Article : 'A1' ; Liste n°2" by list. The partner wins when the row
                ' has one. Mapping neither aborts the whole load.
                If ListOfTrancodedColumns.ContainsKey("OSPP.CardCode") AndAlso Not TrancodedRow("OSPP.CardCode") Is Nothing Then
                    vNewRow("Prix") = "Article : '" + TrancodedRow("OSPP.ItemCode") + "' ; Part. :'" + TrancodedRow("OSPP.CardCode").ToString + "'"
                ElseIf ListOfTrancodedColumns.ContainsKey("OSPP.ListNum") Then
                    vNewRow("Prix") = "Article : '" + TrancodedRow("OSPP.ItemCode") + "' ; Liste n°" + TrancodedRow("OSPP.ListNum").ToString
                Else
                    Throw New Exception("Impossible de procéder à l'import. Vous devez renseigner au moins un des deux champs OSPP.ListNum, OSPP.CardCode")
                End If
                ' Without isB1HVersion the SELECT text is still assembled, but only the InternalDT
                ' rows are sent, through the bulk copy.
                If isB1HVersion Then SelectRow.Replace("[""Prix""]", "'" & StrClean(vNewRow("Prix"), False) & "'")

                For Each ColName As String In Me.ListOfTrancodedColumns.Keys
                    If Not ColName = "Create@SAP" Then
                        If TrancodedRow.ContainsKey(ColName) AndAlso Not TrancodedRow(ColName) Is Nothing Then
                            ' Each type gets its own literal form: Int32 as plain text, Double
                            ' through ValClean, String quoted through StrClean, and DateTime
                            ' quoted through Date2SQL. Any other type name is treated as an enum
                            ' of the SAPbobsCOM interop assembly.
                            Select Case ListOfTrancodedColumnTypes(ColName)

                                Case GetType(Integer).ToString
                                    vNewRow.Item(ListOfTrancodedColumns(ColName)) = TrancodedRow(ColName)
                                    If isB1HVersion Then SelectRow.Replace("[""" & ColName & """]", TrancodedRow(ColName).ToString)
                                Case GetType(Double).ToString
                                    vNewRow.Item(ListOfTrancodedColumns(ColName)) = TrancodedRow(ColName)
                                    If isB1HVersion Then SelectRow.Replace("[""" & ColName & """]", ValClean(TrancodedRow(ColName), False, True))
                                Case GetType(String).ToString
                                    vNewRow.Item(ListOfTrancodedColumns(ColName)) = TrancodedRow(ColName)
                                    If isB1HVersion Then SelectRow.Replace("[""" & ColName & """]", "'" & StrClean(TrancodedRow(ColName), False) & "'")
                                Case GetType(DateTime).ToString
                                    vNewRow.Item(ListOfTrancodedColumns(ColName)) = TrancodedRow(ColName)
                                    If isB1HVersion Then SelectRow.Replace("[""" & ColName & """]", "'" & Date2SQL(CDate(TrancodedRow(ColName)), False, False) & "'")
                                Case Else
                                    Try
                                        ' GetType is called with throwOnError False and ignoreCase
                                        ' True, so an unknown type name returns Nothing and
                                        ' Enum.Parse then throws. In that case the catch writes
                                        ' null and leaves the DataTable cell empty. A type such as
                                        ' SAPbobsCOM.BoYesNoEnum with a cell "tyes" stores "tYES".
                                        Dim EnumType As Type = Type.GetType(ListOfTrancodedColumnTypes(ColName).ToString & ",Interop.SAPbobsCOM", False, True)
                                        Dim EnumItem As Object = System.Enum.Parse(EnumType, TrancodedRow(ColName), True)
                                        vNewRow.Item(ListOfTrancodedColumns(ColName)) = EnumItem.ToString
                                        If isB1HVersion Then SelectRow.Replace("[""" & ColName & """]", "'" & StrClean(EnumItem.ToString, False) & "'")
                                    Catch ex As Exception
                                        If isB1HVersion Then SelectRow.Replace("[""" & ColName & """]", "null")
                                    End Try
                            End Select

                        Else
                            If isB1HVersion Then SelectRow = SelectRow.Replace("[""" & ColName & """]", "null")
                        End If
                    End If
                Next
                SelectRow.Replace("[""Créer dans SAP""]", "NULL")
                ' IIf puts " UNION ALL " before every row except the first of a batch.
                vStrInsert.Append(IIf(rowcount > 0, " UNION ALL " & vbNewLine, "") + SelectRow.ToString)
                rowcount = rowcount + 1

                ' rowcount only exceeds 1000 after the 1001st row, so batches hold 1001 rows. 2500
                ' rows are sent as 1001, 1001, and 498 by the flush after the loop.
                If isB1HVersion AndAlso rowcount > 1000 Then
                    rowcount = 0
                    AdocnSBO.Execute(SelectRowInfo.ToString & vStrInsert.ToString)
                    vStrInsert.Clear()
                End If
                InternalDT.Rows.Add(vNewRow)
                dtInserted = True

            Next

            If isB1HVersion AndAlso rowcount > 0 Then
                AdocnSBO.Execute(SelectRowInfo.ToString & vStrInsert.ToString)
            End If

            ' Ordering by Prix keeps all rows of one price next to each other, which the group
            ' detection in ImportToSAP depends on.
            vProceedStr.Append(" from """ & TempTableName & """ ORDER BY ""Prix""")

            If dtInserted Then
                If Not isB1HVersion Then
                    ' Without ColumnMappings, SqlBulkCopy matches columns by position, so
                    ' InternalDT must keep the CREATE TABLE column order.
                    Dim bulkCopy As New SqlClient.SqlBulkCopy(Me.SQLCnx)
                    bulkCopy.DestinationTableName = TempTableName
                    bulkCopy.WriteToServer(InternalDT)
                End If

                '***************************************************
                'LECTURE DES DONNEES
                '***************************************************

                Me.SetStatusBar.Invoke(AppName & " : Chargement des données recodifiées en mémoire effectuée " & (Now - vNow).TotalSeconds.ToString & " secondes", False)
                vNow = Now

                ' The preview reads the temporary table through AdocnSBO before Finally drops it,
                ' so the container has to hold the data itself.
                ContainerAccessTools.ContainerExecuteQuery(pContainer, vProceedStr.ToString, AdocnSBO)

                resultats = True

                Me.SetStatusBar.Invoke(AppName & " : Lecture des données effectuée mémoire en " & (Now - vNow).TotalSeconds.ToString & " secondes", False)
            Else
                LastImportErrors = "No Data Found"
                resultats = False
            End If

        Catch ex As Exception
            ' Any failure, including a missing OSPP.CardCode and OSPP.ListNum mapping, ends the
            ' load with False and the message kept in LastImportErrors.
            LastImportErrors = ex.Message
            resultats = False
        Finally
            If dtInserted Then
                AdocnSBO.Execute("DROP TABLE " & TempTableName)
            End If
        End Try

        Return resultats
    End Function

    ''' <summary>
    ''' Imports one price group, the InternalDT rows whose Prix equals pPrixId. The first row
    ''' resolves the item, the partner or the "*&lt;ListNum&gt;" code, and the header command. Every
    ''' row adds a period command, plus a quantity command when SPP2 is mapped. All commands run in
    ''' one company transaction in the order deletes, header, periods, quantities, and
    ''' GetFromBaseRef then rebuilds the ERP special price. It returns {status "OK"/"ERREUR", "ADD"
    ''' or "MAJ" when a staging header already existed, detail message}; errors are reported there
    ''' and never thrown.
    ''' </summary>
    Public Function ImportRowNumber(ByVal pPrixId As String, ByVal RemoveOldPer As Boolean, ByVal RemoveOldQte As Boolean, ByVal pWithTestSBO As Boolean, ByVal pTest As Boolean) As String()
        Dim oRs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oPrice As SAPbobsCOM.SpecialPrices = Nothing
        Dim returnValue(2) As String : returnValue(0) = "" : returnValue(1) = "ADD" : returnValue(2) = ""
        Dim vItemSPP_LIST_NUM As Integer = 1
        Try
            '**************************************************************************************************************************
            '        RECUPERATION ET VERIFICATION DE LA DEFINITION DES LIGNES DE PRIX
            '**************************************************************************************************************************
            Dim InternalDataRows() As DataRow = InternalDT.Select("Prix='" & StrClean(pPrixId, False) & "'")
            Dim isOSPP_ToImport As Boolean = False
            Dim isOSPP_Updated As Boolean = False
            Dim OSPP_IsUpdate As Boolean = False

            Static randomCardCodePart As Integer = -1
            Dim OpDeletePriceInBasket As New Hashtable
            Dim OpCreatePriceInHead As String = ""
            Dim OpCreatePriceInBasket As New Hashtable
            Dim OpCreatePriceInFooter As New Hashtable
            Dim forceOSPP As Boolean = False
            Dim vOSPP_Code As String = ""

            Dim createSPP1 As Boolean = False
            Dim createSPP2 As Boolean = False
            ' These are the values for absent arguments. Without isB1HVersion they are SQL null.
            ' With it, ToDate gets '18991231', numeric arguments get -1 and strings get ''.
            ' vDefCurrency supplies ListNum, Price and Discount alike.
            Dim vDefSPPList As String = "null"
            Dim vDefCurrency As String = "null"
            Dim vNullString As String = "null"
            If isB1HVersion Then
                vDefSPPList = "'18991231'"
                vDefCurrency = "-1"
                vNullString = "''"
            End If

            ' Removing periods also removes their quantity lines. The SPP2 delete is queued first
            ' because it finds its rows through the SPP1 codes, which the SPP1 delete would
            ' already have removed.
            If RemoveOldPer Then
                RemoveOldQte = True
            End If

            '**************************************************************************************************************************
            '        CREATION DE LA REQUETE DE MISE A JOUR
            '**************************************************************************************************************************
            If RemoveOldQte Then
                ' @ItemCode and @CardCode stay as text here and are replaced only when the command
                ' runs, once vItemCodeInItem and vCardCodeInBP are known from the first row.
                OpDeletePriceInBasket.Add(OpDeletePriceInBasket.Count, "DELETE FROM ""@MG2S_DVT_SPP2"" where ""U_SPP1_ID"" in (select ""Code"" From ""@MG2S_DVT_SPP1"" where ""U_OSPP_ID"" in (Select ""Code"" from ""@MG2S_DVT_OSPP"" where ""U_ItemCode""=@ItemCode and ""U_CardCode"" = @CardCode) ) " & vbNewLine)
            End If

            If RemoveOldPer Then
                OpDeletePriceInBasket.Add(OpDeletePriceInBasket.Count, "DELETE FROM ""@MG2S_DVT_SPP1"" where ""U_OSPP_ID"" in (Select ""Code"" from ""@MG2S_DVT_OSPP"" where ""U_ItemCode""=@ItemCode and ""U_CardCode""= @CardCode) " & vbNewLine)
            End If

            ' Period commands need a mapped SPP1.FromDate column, and quantity commands also need
            ' SPP2.Amount. Without FromDate, no SPP2 line is built even if Amount is mapped.
            If InternalDT.Columns.Contains("SPP1.FromDate") Then
                createSPP1 = True
                If InternalDT.Columns.Contains("SPP2.Amount") Then
                    createSPP2 = True
                End If
            End If

            Dim hasTests As Boolean = False
            Dim isAllTestOrNone As Boolean = True
            Dim vItemCode As String = Nothing
            Dim vItemCodeInItem As String = Nothing
            Dim vCardCodeInBP As String = Nothing
            Dim vItemListNum As Integer = 0

            '**************************************************************************************************************************
            '        CREATION DE LA REQUETE C#
            '**************************************************************************************************************************
            For Each vDataRow As DataRow In InternalDataRows

                ' isAllTestOrNone only marks the first row: the item, partner, list and header
                ' values all come from it, and later rows add only period and quantity lines.
                If isAllTestOrNone Then
                    isAllTestOrNone = False
                    vItemCodeInItem = vDataRow("OSPP.ItemCode")
                    vItemCode = vItemCodeInItem
                    ' The item is matched case-insensitively on ItemCode or U_SYMETIX_DVT_ItemCode,
                    ' and vItemCode takes the ERP code. Staging queries and procedure calls keep
                    ' using the file value vItemCodeInItem.
                    oRs.DoQuery("Select ""ItemCode"" from OITM where UPPER(""ItemCode"") =UPPER('" & StrClean(vItemCode, False) & "') or UPPER(""U_SYMETIX_DVT_ItemCode"") =UPPER('" & StrClean(vItemCode, False) & "')")
                    ' hasTests becomes True when the file code matches an item by ItemCode or
                    ' U_SYMETIX_DVT_ItemCode, ignoring case. It also makes the ERP push below
                    ' mandatory.
                    If Not oRs.EoF Then
                        hasTests = True
                        vItemCode = oRs.Fields.Item(0).Value
                    End If


                    If vItemCode Is Nothing OrElse vItemCode = "" Then
                        returnValue.SetValue("ERREUR", 0)
                        returnValue.SetValue("Code article non défini", 2)
                        Return returnValue
                    End If

                    ' DBNull cells leave the partner Nothing or the list 0, so a list number of 0
                    ' counts as no list.
                    If InternalDT.Columns.Contains("OSPP.CardCode") AndAlso Not vDataRow("OSPP.CardCode") Is DBNull.Value Then vCardCodeInBP = vDataRow("OSPP.CardCode")
                    If InternalDT.Columns.Contains("OSPP.ListNum") AndAlso Not vDataRow("OSPP.ListNum") Is DBNull.Value Then vItemListNum = vDataRow("OSPP.ListNum")


                    If vCardCodeInBP Is Nothing OrElse vCardCodeInBP = "" Then
                        If vItemListNum = 0 Then
                            returnValue.SetValue("ERREUR", 0)
                            returnValue.SetValue("Impossible d'importer un prix spécial sans Partenaire ni liste de prix", 2)
                            Return returnValue
                        End If

                    End If

                    If Not vCardCodeInBP Is Nothing AndAlso vCardCodeInBP <> "" Then
                        oRs.DoQuery("Select 1 from OSPP where UPPER(""ItemCode"")=UPPER('" & StrClean(vItemCode, False) & "') and UPPER(""CardCode"") = UPPER('" & StrClean(vCardCodeInBP, False) & "')")

                    Else
                        ' A list price is keyed by "*" plus the list number, so list 2 becomes
                        ' "*2". GetFromBaseRef recognises the leading "*", and the staging
                        ' commands store it as the card code.
                        forceOSPP = True
                        vCardCodeInBP = "*" & vItemListNum.ToString
                        oRs.DoQuery("Select 1 from OSPP where UPPER(""ItemCode"")=UPPER('" & StrClean(vItemCode, False) & "') and UPPER(""CardCode"") = UPPER('*" & vItemListNum.ToString & "')")
                    End If

                    ' OSPP_IsUpdate means the ERP already has a special price for this item and
                    ' key, and it also makes the ERP push below run.
                    OSPP_IsUpdate = Not oRs.EoF
                    If OSPP_IsUpdate OrElse pWithTestSBO OrElse hasTests Then
                        isOSPP_ToImport = True
                    End If

                    ' When the ERP price exists, MG2S_DVT_SPPRICE_COPY_SAP is called with the key
                    ' and the resolved item code before the staging header is looked up. The exec
                    ' or CALL syntax follows isB1HVersion.
                    If OSPP_IsUpdate Then
                        If forceOSPP Then
                            If Not isB1HVersion Then
                                oRs.DoQuery("exec MG2S_DVT_SPPRICE_COPY_SAP '*" & vItemListNum.ToString & "', '" & StrClean(vItemCode, False) & "'")
                            Else
                                oRs.DoQuery("CALL ""MG2S_DVT_SPPRICE_COPY_SAP"" ('*" & vItemListNum.ToString & "', '" & StrClean(vItemCode, False) & "')")
                            End If
                        Else
                            If Not isB1HVersion Then
                                oRs.DoQuery("exec MG2S_DVT_SPPRICE_COPY_SAP '" & StrClean(vCardCodeInBP, False) & "', '" & StrClean(vItemCode, False) & "'")
                            Else
                                oRs.DoQuery("CALL ""MG2S_DVT_SPPRICE_COPY_SAP"" ('" & StrClean(vCardCodeInBP, False) & "', '" & StrClean(vItemCode, False) & "')")
                            End If
                        End If
                    End If

                    ' The staging lookup uses the file's item code. A list price is matched on
                    ' U_ListNum and a partner price on U_CardCode. A match turns the result into
                    ' "MAJ".
                    If forceOSPP Then
                        oRs.DoQuery("Select ""Code"" from ""@MG2S_DVT_OSPP"" where UPPER(""U_ItemCode"")=UPPER('" & StrClean(vItemCodeInItem, False) & "') and UPPER(""U_ListNum"") =UPPER('" & vItemListNum.ToString & "')")
                    Else
                        oRs.DoQuery("Select ""Code"" from ""@MG2S_DVT_OSPP"" where UPPER(""U_ItemCode"")=UPPER('" & StrClean(vItemCodeInItem, False) & "') and UPPER(""U_CardCode"") = UPPER('" & StrClean(vCardCodeInBP, False) & "')")
                    End If


                    If Not oRs.EoF Then
                        returnValue.SetValue("MAJ", 1)
                        isOSPP_Updated = True
                        vOSPP_Code = oRs.Fields.Item(0).Value
                    End If

                    ' The header command keeps @ItemCode and @CardCode for execution time. Every
                    ' other placeholder is filled here from the first row or from the defaults
                    ' above, and Discount is sent quoted.
                    If Not isB1HVersion Then
                        OpCreatePriceInHead = "Exec MG2S_DVT_SPPRICE_OSPP_ADD @ItemCode , @CardCode , @ListNum , @Price , @Currency , @Discount , @AutoUpdate"
                    Else
                        OpCreatePriceInHead = "CALL ""MG2S_DVT_SPPRICE_OSPP_ADD"" (@ItemCode , @CardCode , @ListNum , @Price , @Currency , @Discount , @AutoUpdate)"
                    End If

                    If InternalDT.Columns.Contains("OSPP.ListNum") Then
                        OpCreatePriceInHead = OpCreatePriceInHead.Replace("@ListNum", ValClean(vDataRow("OSPP.ListNum"), False, True))
                    Else
                        OpCreatePriceInHead = OpCreatePriceInHead.Replace("@ListNum", vDefCurrency)
                    End If

                    If InternalDT.Columns.Contains("OSPP.Price") Then
                        OpCreatePriceInHead = OpCreatePriceInHead.Replace("@Price", ValClean(vDataRow("OSPP.Price"), False, True))
                    Else
                        OpCreatePriceInHead = OpCreatePriceInHead.Replace("@Price", vDefCurrency)
                    End If

                    If InternalDT.Columns.Contains("OSPP.Currency") Then
                        OpCreatePriceInHead = OpCreatePriceInHead.Replace("@Currency", "'" & StrClean(vDataRow("OSPP.Currency"), False) & "'")
                    Else
                        OpCreatePriceInHead = OpCreatePriceInHead.Replace("@Currency", vNullString)
                    End If


                    If InternalDT.Columns.Contains("OSPP.Discount") Then
                        OpCreatePriceInHead = OpCreatePriceInHead.Replace("@Discount", "'" & ValClean(vDataRow("OSPP.Discount"), False, True) & "'")
                    Else
                        OpCreatePriceInHead = OpCreatePriceInHead.Replace("@Discount", vDefCurrency)
                    End If

                    If InternalDT.Columns.Contains("OSPP.AutoUpdate") Then
                        OpCreatePriceInHead = OpCreatePriceInHead.Replace("@AutoUpdate", "'" & StrClean(vDataRow("OSPP.AutoUpdate"), False) & "'")
                    Else
                        OpCreatePriceInHead = OpCreatePriceInHead.Replace("@AutoUpdate", vNullString)
                    End If

                End If

                ' Each row of the group, the first included, queues one period command. An absent
                ' SPP1.ListNum sends 0, and an absent or empty ToDate sends vDefSPPList.
                If createSPP1 Then
                    Dim linetocreate As String
                    Dim linetocreate2 As String

                    If Not isB1HVersion Then
                        linetocreate = "Exec MG2S_DVT_SPPRICE_SPP1_ADD @ItemCode, @CardCode , @ListNum  , @Price , @Currency , @Discount , @FromDate , @ToDate , @AutoUpdate"
                    Else
                        linetocreate = "CALL ""MG2S_DVT_SPPRICE_SPP1_ADD"" (@ItemCode, @CardCode , @ListNum  , @Price , @Currency , @Discount , @FromDate , @ToDate , @AutoUpdate)"
                    End If

                    ' A row with an empty FromDate cannot be converted to Date, so the cast throws
                    ' and the whole group ends as "ERREUR".
                    Dim vDateDeb As Date = vDataRow("SPP1.FromDate")

                    If InternalDT.Columns.Contains("SPP1.ListNum") Then
                        linetocreate = linetocreate.Replace("@ListNum", ValClean(vDataRow("SPP1.ListNum"), False, True))
                    Else
                        linetocreate = linetocreate.Replace("@ListNum", "0")
                    End If


                    linetocreate = linetocreate.Replace("@FromDate", "'" & Date2SQL(vDateDeb, False, False) & "'")

                    If InternalDT.Columns.Contains("SPP1.ToDate") AndAlso Not vDataRow("SPP1.ToDate") Is DBNull.Value Then
                        linetocreate = linetocreate.Replace("@ToDate", "'" & Date2SQL(vDataRow("SPP1.ToDate"), False, False) & "'")
                    Else
                        linetocreate = linetocreate.Replace("@ToDate", vDefSPPList)
                    End If

                    If InternalDT.Columns.Contains("SPP1.Price") Then
                        linetocreate = linetocreate.Replace("@Price", ValClean(vDataRow("SPP1.Price"), False, True))
                    Else
                        linetocreate = linetocreate.Replace("@Price", vDefCurrency)
                    End If

                    If InternalDT.Columns.Contains("SPP1.Currency") Then
                        linetocreate = linetocreate.Replace("@Currency", "'" & StrClean(vDataRow("SPP1.Currency"), False) & "'")
                    Else
                        linetocreate = linetocreate.Replace("@Currency", vNullString)
                    End If

                    If InternalDT.Columns.Contains("SPP1.Discount") Then
                        linetocreate = linetocreate.Replace("@Discount", "'" & ValClean(vDataRow("SPP1.Discount"), False, True) & "'")
                    Else
                        linetocreate = linetocreate.Replace("@Discount", vDefCurrency)
                    End If

                    If InternalDT.Columns.Contains("SPP1.AutoUpdate") Then
                        linetocreate = linetocreate.Replace("@AutoUpdate", "'" & StrClean(vDataRow("SPP1.AutoUpdate"), False) & "'")
                    Else
                        linetocreate = linetocreate.Replace("@AutoUpdate", vNullString)
                    End If

                    ' Using the current Count as key numbers the commands 0..n-1 in row order,
                    ' which the execution loops follow.
                    OpCreatePriceInBasket.Add(OpCreatePriceInBasket.Count, linetocreate & vbNewLine)

                    If createSPP2 Then
                        If Not isB1HVersion Then
                            linetocreate2 = "EXEC MG2S_DVT_SPPRICE_SPP2_ADD @ItemCode , @CardCode , @FromDate ,  @Amount , @Price , @Currency , @Discount"
                        Else
                            linetocreate2 = "CALL ""MG2S_DVT_SPPRICE_SPP2_ADD"" (@ItemCode , @CardCode , @FromDate ,  @Amount , @Price , @Currency , @Discount)"
                        End If

                        ' The quantity command gets the same FromDate as its row's period command;
                        ' no other period identifier is passed to it.
                        linetocreate2 = linetocreate2.Replace("@FromDate", "'" & Date2SQL(vDateDeb, False, False) & "'")
                        ' SPP2.Amount has no default: createSPP2 is only set when this column
                        ' exists.
                        linetocreate2 = linetocreate2.Replace("@Amount", ValClean(vDataRow("SPP2.Amount"), False, True))

                        If InternalDT.Columns.Contains("SPP2.Price") Then
                            linetocreate2 = linetocreate2.Replace("@Price", ValClean(vDataRow("SPP2.Price"), False, True))
                        Else
                            linetocreate2 = linetocreate2.Replace("@Price", vDefCurrency)
                        End If

                        If InternalDT.Columns.Contains("SPP2.Currency") Then
                            linetocreate2 = linetocreate2.Replace("@Currency", "'" & StrClean(vDataRow("SPP2.Currency"), False) & "'")
                        Else
                            linetocreate2 = linetocreate2.Replace("@Currency", vNullString)
                        End If

                        If InternalDT.Columns.Contains("SPP2.Discount") Then
                            linetocreate2 = linetocreate2.Replace("@Discount", "'" & ValClean(vDataRow("SPP2.Discount"), False, True) & "'")
                        Else
                            linetocreate2 = linetocreate2.Replace("@Discount", vDefCurrency)
                        End If

                        OpCreatePriceInFooter.Add(OpCreatePriceInFooter.Count, linetocreate2 & vbNewLine)
                    End If

                End If
            Next

            ' The staging writes, any ERP price change made by GetFromBaseRef, and the final
            ' commit or rollback all happen inside this one transaction.
            sbocomp.StartTransaction()
            Dim ValCheck As String = ""
            For i As Integer = 0 To OpDeletePriceInBasket.Count - 1
                ' Both placeholders are filled with the file's item code and the partner or
                ' "*<ListNum>" key, each cleaned with StrClean and quoted.
                oRs.DoQuery(OpDeletePriceInBasket.Item(i).ToString.Replace("@CardCode", "'" & StrClean(vCardCodeInBP, False) & "'").Replace("@ItemCode", "'" & StrClean(vItemCodeInItem, False) & "'"))
            Next

            oRs.DoQuery(OpCreatePriceInHead.Replace("@CardCode", "'" & StrClean(vCardCodeInBP, False) & "'").Replace("@ItemCode", "'" & StrClean(vItemCodeInItem, False) & "'"))

            For i As Integer = 0 To OpCreatePriceInBasket.Count - 1
                oRs.DoQuery(OpCreatePriceInBasket.Item(i).ToString.Replace("@CardCode", "'" & StrClean(vCardCodeInBP, False) & "'").Replace("@ItemCode", "'" & StrClean(vItemCodeInItem, False) & "'"))
            Next
            For i As Integer = 0 To OpCreatePriceInFooter.Count - 1
                oRs.DoQuery(OpCreatePriceInFooter.Item(i).ToString.Replace("@CardCode", "'" & StrClean(vCardCodeInBP, False) & "'").Replace("@ItemCode", "'" & StrClean(vItemCodeInItem, False) & "'"))
            Next
            returnValue.SetValue("OK", 0)

            '**************************************************************************************************************************
            '                VALIDATION DE LA REQUETE : RECUPERATION DU PRIX
            '**************************************************************************************************************************
            Dim et As Integer = 0

            If isOSPP_ToImport Then
                ' The test-item path in GetFromBaseRef is enabled only when simulation is asked
                ' for, no ERP price exists and the item is not found in OITM. Any nonzero result
                ' rolls everything back and returns "ERREUR" with the description.
                et = GetFromBaseRef(vItemCodeInItem, vCardCodeInBP, vItemListNum, pWithTestSBO AndAlso Not OSPP_IsUpdate AndAlso Not hasTests)
                If et <> 0 Then
                    returnValue.SetValue("ERREUR", 0)
                    returnValue.SetValue("Import du prix dans SAP : " & LastImportErrors, 2)
                    If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    Return returnValue
                End If
            End If

            '**************************************************************************************************************************
            '                POUR LES TESTS : RECUPERATION DU PRIX
            '**************************************************************************************************************************
            If pWithTestSBO AndAlso Not OSPP_IsUpdate AndAlso Not hasTests Then
                If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                sbocomp.StartTransaction()
                For i As Integer = 0 To OpDeletePriceInBasket.Count - 1
                    oRs.DoQuery(OpDeletePriceInBasket.Item(i).ToString.Replace("@CardCode", "'" & StrClean(vCardCodeInBP, False) & "'").Replace("@ItemCode", "'" & StrClean(vItemCodeInItem, False) & "'"))
                Next
                oRs.DoQuery(OpCreatePriceInHead.Replace("@CardCode", "'" & StrClean(vCardCodeInBP, False) & "'").Replace("@ItemCode", "'" & StrClean(vItemCodeInItem, False) & "'"))
                For i As Integer = 0 To OpCreatePriceInBasket.Count - 1
                    oRs.DoQuery(OpCreatePriceInBasket.Item(i).ToString.Replace("@CardCode", "'" & StrClean(vCardCodeInBP, False) & "'").Replace("@ItemCode", "'" & StrClean(vItemCodeInItem, False) & "'"))
                Next
                For i As Integer = 0 To OpCreatePriceInFooter.Count - 1
                    oRs.DoQuery(OpCreatePriceInFooter.Item(i).ToString.Replace("@CardCode", "'" & StrClean(vCardCodeInBP, False) & "'").Replace("@ItemCode", "'" & StrClean(vItemCodeInItem, False) & "'"))
                Next
            End If

            '**************************************************************************************************************************
            '                FIN DE LA TRANSACTION
            '**************************************************************************************************************************
            If pTest Then
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            Else
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
            End If
            returnValue.SetValue("OK", 0)

        Catch ex As Exception
            ' Any exception rolls back an open transaction and reports its message, with the inner
            ' message in parentheses when there is one.
            If sbocomp.InTransaction Then
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If

            returnValue.SetValue("ERREUR", 0)
            If Not ex.InnerException Is Nothing Then
                returnValue.SetValue(ex.Message & " ( " & ex.InnerException.Message & ")", 2)
            Else
                returnValue.SetValue(ex.Message, 2)
            End If

        End Try

        Return returnValue
    End Function

#Region "Concept SBO"
    ''' <summary>
    ''' Pushes every staging header for one item to the ERP through GetFromBaseRef, in recordset
    ''' order. It stops at the first nonzero result and returns that code, or 0 when all succeed or
    ''' no header exists.
    ''' </summary>
    Public Function GetPricesFromBaseRef(ByVal pItemCodeBaseRef As String) As Object

        Using vCompany As New BusinessObjectManager(Nothing)
            Dim vRecordSetSource As SAPbobsCOM.Recordset
            Dim vReturn As Integer
            vRecordSetSource = vCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            vRecordSetSource.DoQuery("Select * from ""@MG2S_DVT_OSPP"" where Upper(""U_ItemCode"") = UPPER('" & StrClean(pItemCodeBaseRef, False) & "')")

            While Not vRecordSetSource.EoF And vReturn = 0
                vReturn = GetFromBaseRef(pItemCodeBaseRef, vRecordSetSource.Fields.Item("U_CardCode").Value.ToString, vRecordSetSource.Fields.Item("U_ListNum").Value, False)
                vRecordSetSource.MoveNext()
            End While
            Return vReturn
        End Using
    End Function

    ''' <summary>
    ''' Rebuilds one ERP special price from the staging tables. It resolves the item (ItemCode or
    ''' U_SYMETIX_DVT_ItemCode) and the partner code case-insensitively, removes the ERP price if
    ''' one exists, and fills a SpecialPrices object from the OSPP header, the SPP1 periods and the
    ''' SPP2 quantity lines before adding it. It returns 0 on success or the DI error code, or -1 on
    ''' an exception, with the description kept in LastImportErrors.
    ''' </summary>
    Private Function GetFromBaseRef(ByVal ItemCodeBaseRef As String, ByVal CardCode As String, ByVal ListNum As Integer, Optional ByVal isSboTest As Boolean = False) As Integer
        Dim vReturn As Integer
        Dim ret As Boolean
        Dim vItemCode As String
        Dim vListPrix As Boolean
        Dim vDataId As String
        Dim vPrixId As String
        Dim vPrice As SAPbobsCOM.SpecialPrices
        Dim vRecordSet As SAPbobsCOM.Recordset
        Dim vRecordsetSPP As SAPbobsCOM.Recordset
        Dim vItems As SAPbobsCOM.Items
        Dim vDetail_SPP1 As SAPbobsCOM.SpecialPricesDataAreas
        Dim vDetail_SPP2 As SAPbobsCOM.SpecialPricesQuantityAreas

        Try
            Using vCompany As New BusinessObjectManager(sbocomp)
                vPrice = vCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oSpecialPrices)
                vRecordSet = vCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                vRecordsetSPP = vCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                ' A key starting with "*" marks a price-list price, so the partner lookup is
                ' skipped and the removal below uses GetByKeyDiscounts with ListNum.
                vListPrix = CardCode.StartsWith("*")

                vItemCode = ItemCodeBaseRef
                vRecordSet.DoQuery("Select ""ItemCode"" from OITM where UPPER(""ItemCode"") = UPPER('" & StrClean(ItemCodeBaseRef, False) & "') or  UPPER(""U_SYMETIX_DVT_ItemCode"") = UPPER('" & StrClean(ItemCodeBaseRef, False) & "')")

                If Not vRecordSet.EoF Then
                    vItemCode = vRecordSet.Fields.Item(0).Value.ToString
                End If

                vPrice.ItemCode = vItemCode

                If Not vListPrix Then
                    ' The partner code is replaced by the casing stored in OCRD when found, so
                    ' later queries and CardCode use the ERP's spelling.
                    vRecordSet.DoQuery("Select ""CardCode"" from OCRD where UPPER(""CardCode"") = UPPER('" & StrClean(CardCode, False) & "')")
                    If Not vRecordSet.EoF Then
                        CardCode = vRecordSet.Fields.Item(0).Value.ToString
                    End If
                End If

                vRecordSet.DoQuery("Select 1 from OSPP where UPPER(""ItemCode"") = UPPER('" & StrClean(vItemCode, False) & "') and UPPER(""CardCode"") =UPPER('" & StrClean(CardCode, False) & "')")

                If vRecordSet.EoF Then

                    ' In simulation, an item missing from OITM is replaced by a new
                    ' MG2S_DVT_TESTITEM with price 15 on every price list, and the special price
                    ' is aimed at that item. ImportRowNumber rolls this back.
                    If isSboTest = True Then

                        vRecordSet.DoQuery("Select 1 from OITM where UPPER(""ItemCode"") = UPPER('" & StrClean(vItemCode, False) & "')")
                        If vRecordSet.EoF Then
                            vItems = vCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                            vItems.ItemCode = "MG2S_DVT_TESTITEM"
                            vItems.SalesItem = SAPbobsCOM.BoYesNoEnum.tYES
                            vItems.PurchaseItem = SAPbobsCOM.BoYesNoEnum.tYES

                            'Prix de base
                            For idxPrix As Integer = 0 To vItems.PriceList.Count - 1
                                vItems.PriceList.SetCurrentLine(idxPrix)
                                vItems.PriceList.Price = 15
                            Next

                            'Création de test
                            vReturn = vItems.Add
                            If vReturn <> 0 Then
                                LastImportErrors = sbocomp.GetLastErrorDescription
                                Return vReturn
                            End If

                            'Id du prix
                            vPrice.ItemCode = "MG2S_DVT_TESTITEM"
                        End If

                        ' The empty query forces EoF, so the removal step below is skipped for a
                        ' price that does not exist yet.
                        vRecordSet.DoQuery("Select 1 from OSPP where 1=2")
                    End If
                End If

                If Not vRecordSet.EoF Then
                    'Suppression du prix de base
                    If vListPrix Then
                        ret = vPrice.GetByKeyDiscounts(vItemCode, ListNum)
                    Else
                        ret = vPrice.GetByKey(vItemCode, CardCode)
                    End If

                    ' GetByKey returns False when no price is found, in which case nothing is
                    ' removed and the object is filled from scratch.
                    If ret Then

                        'Check si existe entete
                        vReturn = vPrice.Remove
                        If vReturn <> 0 Then
                            LastImportErrors = sbocomp.GetLastErrorDescription
                            Return vReturn
                        End If
                    End If
                End If

                vListPrix = CardCode.StartsWith("*")

                ' The staging header is read with the file's item code and the resolved partner
                ' code, ignoring case.
                vRecordSet.DoQuery("Select * from ""@MG2S_DVT_OSPP"" where UPPER(""U_ItemCode"")= UPPER('" & StrClean(ItemCodeBaseRef, False) & "') and UPPER(""U_CardCode"") =UPPER('" & StrClean(CardCode, False) & "')")
                vDataId = ""

                If Not vRecordSet.EoF Then
                    vDataId = vRecordSet.Fields.Item("Code").Value

                    If Not vListPrix Then
                        vPrice.CardCode = CardCode
                    End If

                    vPrice.PriceListNum = vRecordSet.Fields.Item("U_ListNum").Value
                    If Not vRecordSet.Fields.Item("U_Price").IsNull Then
                        vPrice.Price = vRecordSet.Fields.Item("U_Price").Value
                    End If
                    If Not vRecordSet.Fields.Item("U_Currency").IsNull Then
                        vPrice.Currency = vRecordSet.Fields.Item("U_Currency").Value
                    End If
                    If Not vRecordSet.Fields.Item("U_Discount").IsNull Then
                        vPrice.DiscountPercent = vRecordSet.Fields.Item("U_Discount").Value
                    End If
                    ' Only "Y" gives tYES; any other stored value, empty included, gives tNO.
                    vPrice.AutoUpdate = CInt(IIf(vRecordSet.Fields.Item("U_AutoUpdate").Value = "Y", SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO))
                    vPrice.SourcePrice = SAPbobsCOM.SourceCurrencyEnum.scDocumentCurrency
                End If

                vRecordSet.DoQuery("Select * from ""@MG2S_DVT_SPP1"" where ""U_OSPP_ID""= '" & StrClean(vDataId, False) & "' ")

                If Not vRecordSet.EoF Then
                    ' The lines left in the object are deleted from the last one backwards while
                    ' their DateFrom is later than the cut-off date in the code. The first staging
                    ' period is then written onto the line that remains.
                    vDetail_SPP1 = vPrice.SpecialPricesDataAreas
                    vDetail_SPP1.SetCurrentLine(vDetail_SPP1.Count - 1)
                    While vDetail_SPP1.DateFrom > New Date(1950, 1, 1)
                        vDetail_SPP1.Delete()
                        If vDetail_SPP1.Count > 0 Then
                            vDetail_SPP1.SetCurrentLine(vDetail_SPP1.Count - 1)
                        End If
                    End While

                    ' Each period fills the current line, and Add is called only when another
                    ' record follows. This leaves no empty trailing line for Add to reject.
                    While Not vRecordSet.EoF
                        vPrixId = vRecordSet.Fields.Item("Code").Value
                        vDetail_SPP1.DateFrom = vRecordSet.Fields.Item("U_FromDate").Value

                        If Not vRecordSet.Fields.Item("U_ToDate").IsNull Then
                            vDetail_SPP1.Dateto = vRecordSet.Fields.Item("U_ToDate").Value
                        End If

                        If Not vRecordSet.Fields.Item("U_ListNum").IsNull Then
                            vDetail_SPP1.PriceListNo = vRecordSet.Fields.Item("U_ListNum").Value
                        End If

                        If Not vRecordSet.Fields.Item("U_Price").IsNull Then
                            vDetail_SPP1.SpecialPrice = vRecordSet.Fields.Item("U_Price").Value
                        End If

                        If Not vRecordSet.Fields.Item("U_Currency").IsNull Then
                            vDetail_SPP1.PriceCurrency = vRecordSet.Fields.Item("U_Currency").Value
                        End If

                        If Not vRecordSet.Fields.Item("U_Discount").IsNull Then
                            vDetail_SPP1.Discount = vRecordSet.Fields.Item("U_Discount").Value
                        End If

                        vDetail_SPP1.AutoUpdate = CInt(IIf(vRecordSet.Fields.Item("U_AutoUpdate").Value = "Y", SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO))

                        'Gestion du tarif dégressif
                        vRecordsetSPP.DoQuery("Select * from ""@MG2S_DVT_SPP2"" where ""U_SPP1_ID""= '" & StrClean(vPrixId, False) & "' ")

                        vDetail_SPP2 = vDetail_SPP1.SpecialPricesQuantityAreas
                        ' Quantity lines use the same pattern: fill the current line, then call
                        ' Add only if another SPP2 record follows for this period.
                        While Not vRecordsetSPP.EoF
                            vDetail_SPP2.Quantity = vRecordsetSPP.Fields.Item("U_Amount").Value
                            If Not vRecordsetSPP.Fields.Item("U_Price").IsNull Then
                                vDetail_SPP2.SpecialPrice = vRecordsetSPP.Fields.Item("U_Price").Value
                            End If

                            If Not vRecordsetSPP.Fields.Item("U_Currency").IsNull Then
                                vDetail_SPP2.PriceCurrency = vRecordsetSPP.Fields.Item("U_Currency").Value
                            End If

                            If Not vRecordsetSPP.Fields.Item("U_Discount").IsNull Then
                                vDetail_SPP2.Discountin = vRecordsetSPP.Fields.Item("U_Discount").Value
                            End If

                            vRecordsetSPP.MoveNext()
                            If Not vRecordsetSPP.EoF Then
                                vDetail_SPP2.Add()
                            End If

                        End While

                        vRecordSet.MoveNext()

                        'Pour qu'il reste bien sur la derniere date.
                        If Not vRecordSet.EoF Then
                            vDetail_SPP1.Add()
                        End If
                    End While
                End If
                ' The rebuilt price is added whether or not a staging header was found. The object
                ' then holds only what was set above.
                vReturn = vPrice.Add
                If vReturn <> 0 Then
                    LastImportErrors = sbocomp.GetLastErrorDescription
                End If
                Return vReturn
            End Using

        Catch ex As Exception
            LastImportErrors = ex.Message
            Return -1
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Walks the preview container row by row. The first row of each Prix group whose status is not
    ''' "OK" is imported through ImportRowNumber, its status and detail are written back, and,
    ''' except for eArticles imports, the same result is copied to the following rows of the group.
    ''' It returns False when any group ended with "ERREUR", and stops early when
    ''' ImportToSAP_StopCurrentImport is set.
    ''' </summary>
    Public Overrides Function ImportToSAP(ByRef pContainer As Object, Optional ByVal NotifyAvancement As dlg_ImportToSAP_NotifyAvancement = Nothing) As Boolean
        Dim resultats As Boolean = False
        Me.ImportToSAP_StopCurrentImport = False
        Dim basecnt As New ContainerAccessTools(pContainer)
        Dim vRecordSet As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


        Dim vCurrentIdPrix As String = ""
        Dim vMaxProgress As Integer

        Dim vDateTraitementREF As DateTime = Now

        vMaxProgress = pContainer.Rows.Count

        For I As Integer = 0 To vMaxProgress - 1
            '****************************************************************************************
            '               TRAITEMENT DES LIGNES CONCERNEES
            '****************************************************************************************


            'Traitement d'une ligne ayant un statut non OK et apartenant a un nouveau prix
            If vCurrentIdPrix <> basecnt.ContainerReadValue("Prix", I) Then

                vCurrentIdPrix = basecnt.ContainerReadValue("Prix", I)

                ' Only the exact status "OK" is skipped, so a test result such as "TEST : OK" is
                ' imported again on the next run.
                If basecnt.ContainerReadValue("Statut Import", I) <> "OK" Then

                    If Not (NotifyAvancement Is Nothing) Then
                        NotifyAvancement.Invoke(I + 1, vMaxProgress, CStr("Prix " + basecnt.ContainerReadValue("Prix", I)))
                    End If


                    Dim ret() As String
                    If Me.ImportToSAP_IsTest Then
                        ret = ImportRowNumber(basecnt.ContainerReadValue("Prix", I), Me.ImportToSAP_RemoveOldPer, Me.ImportToSAP_RemoveOldQte, Me.ImportToSAP_WithSimulation, True)
                    Else
                        ret = ImportRowNumber(basecnt.ContainerReadValue("Prix", I), Me.ImportToSAP_RemoveOldPer, Me.ImportToSAP_RemoveOldQte, Me.ImportToSAP_WithSimulation, False)
                    End If

                    If Me.ImportToSAP_IsTest Then
                        basecnt.ContainerWriteValue("Statut Import", I, "TEST : " & ret(0))

                    Else
                        basecnt.ContainerWriteValue("Statut Import", I, ret(0))
                    End If


                    ' The detail reads "Création" or "Mise à jour", followed by " : " and
                    ' ImportRowNumber's message when there is one.
                    If ret(1) = "ADD" Then
                        basecnt.ContainerWriteValue("Détail", I, "Création" + IIf(ret(2) = "", "", " : " & ret(2)))
                    Else
                        basecnt.ContainerWriteValue("Détail", I, "Mise à jour" + IIf(ret(2) = "", "", " : " & ret(2)))
                    End If

                    If Not Me.ImportObjectType = enImportObjectType.eArticles Then
                        Dim vCurentRow As String = basecnt.ContainerReadValue("Détail", I)
                        Dim vCurentRowStatus As String = basecnt.ContainerReadValue("Statut Import", I)

                        ' Copying stops at the first row with a different Prix. Later rows of the
                        ' same group are therefore not visited again by the outer loop's import
                        ' branch.
                        For J As Integer = I + 1 To pContainer.Rows.Count - 1

                            If vCurrentIdPrix = basecnt.ContainerReadValue("Prix", J) Then
                                basecnt.ContainerWriteValue("Détail", J, vCurentRow)
                                basecnt.ContainerWriteValue("Statut Import", J, vCurentRowStatus)
                            Else
                                Exit For
                            End If
                        Next

                    End If

                    ' resultats only records that some group failed, and the function returns its
                    ' negation.
                    If ret(0) = "ERREUR" Then resultats = True

                End If

            End If

            ' The stop flag is checked after each row and reset, so the next call starts normally.
            If Me.ImportToSAP_StopCurrentImport Then
                Me.ImportToSAP_StopCurrentImport = False
                Exit For
            End If

        Next

        Return Not resultats
    End Function

    Public Overrides Sub GenereErrorFile(ByVal pFileName As String, ByVal pPreviewContainer As Object)
        ' The key column is passed as "Prix" together with "Price".
        GenereErrorFile(pFileName, pPreviewContainer, "Prix", "Price")
    End Sub

    ''' <summary>
    ''' Both options are read by ImportToSAP and passed to ImportRowNumber, where RemoveOldPer also
    ''' forces RemoveOldQte.
    ''' </summary>
    Public ImportToSAP_RemoveOldPer As Boolean = False
    Public ImportToSAP_RemoveOldQte As Boolean = False

End Class
