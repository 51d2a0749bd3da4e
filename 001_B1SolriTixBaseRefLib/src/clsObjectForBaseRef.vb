Imports System.Xml
Imports MG2S_ClassLib.Objets

''' <summary>
''' Abstract base for importers that load a source file into an in-memory grid of columns and rows,
''' transcode it, and stage it in temporary database tables so containers can be filled with a
''' query. The two storage paths are SAP HANA (batched INSERT ... SELECT ... FROM DUMMY) and SQL
''' Server (DataTable written with SqlBulkCopy).
''' </summary>
Public MustInherit Class clsObjectForBaseRef

    ''' <summary>
    ''' ADO connection that runs every CREATE, INSERT batch and DROP on the temporary tables, and
    ''' that is passed to ContainerExecuteQuery to fill containers.
    ''' </summary>
    Friend AdocnSBO As ADODB.Connection
    Friend sbocomp As SAPbobsCOM.Company
    ''' <summary>
    ''' True when the company runs on HANA. BKFileLoad and TranscoddedLoad then stage rows as SQL
    ''' text batches instead of building a DataTable for SqlBulkCopy.
    ''' </summary>
    Friend isB1HVersion As Boolean = False
    Friend AppName As String
    ''' <summary>
    ''' TranscoddedLoad sets this to the exception message, or to "No Data Found". GenereErrorFile
    ''' throws it as the exception text when the load returns False.
    ''' </summary>
    Public LastImportErrors As String
    Protected dbB1Name As String
    ''' <summary>
    ''' Set by the constructor to the company database name followed by "_DVTC".
    ''' </summary>
    Protected dbDVTCName As String


    ''' <summary>
    ''' Created on first use by SQLCnx and then kept for the life of the instance.
    ''' </summary>
    Protected _SQLCnx As System.Data.SqlClient.SqlConnection = Nothing

    Delegate Sub dlg_SetStatusBar(ByVal pMessage As String, ByVal pIsError As Boolean)
    ''' <summary>
    ''' All progress and error messages go through this delegate. BKFileLoad, TranscoddedLoad and
    ''' GetValue invoke it directly, so a delegate must be supplied to the constructor.
    ''' </summary>
    Public SetStatusBar As dlg_SetStatusBar


    'Pour le chargement du fichier
    Protected ListOfColdefinition As New Hashtable ' Les colonnes du fichier
    ''' <summary>
    ''' Maps each row number to a Hashtable of column number to raw string. A cell that was empty in
    ''' the file has no entry in the inner table.
    ''' </summary>
    Protected ListOfFileRow As New Hashtable ' Les lignes du fichier

    'Particularité XML Pour le chargement du fichier
    Protected _MappageDefinition As clsMapps = Nothing 'Définition des mappages pour chaque colonne.
    ''' <summary>
    ''' Set only by MappageDefinition, together with _MappageDefinition.
    ''' </summary>
    Protected _ImportObjectType As enImportObjectType 'Défini le type de traitement d'import fait par le traitement.

    'Pour la lecture transcoddée du fichier
    Protected ListOfTrancodedColumns As New Hashtable 'Les colonnes du fichier après Transcodification
    ''' <summary>
    ''' Uses the same keys as ListOfTrancodedColumns. Each value is a .NET type name such as
    ''' "System.Int32", or an SAPbobsCOM enum type name, and TranscoddedLoad picks the SQL column
    ''' type and value formatting from it.
    ''' </summary>
    Protected ListOfTrancodedColumnTypes As New Hashtable 'Les colonnes du fichier après Transcodification
    ''' <summary>
    ''' Maps each row number to a Hashtable keyed by column key. A key missing from a row is written
    ''' as NULL on HANA and left unset (DBNull) on SQL Server.
    ''' </summary>
    Protected ListOfTrancodedRows As New Hashtable 'Les lignes du fichier après Transcodification
    ''' <summary>
    ''' Dictionary name, then source value, then target value. GetValue fills it for "Recod"
    ''' mappings, empty results included, so each pair is queried only once until ClearMapps.
    ''' </summary>
    Private RecodCache As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Keyed by the full resolved query text of a "SQL:" Concat mapping, so identical resolved
    ''' queries run once until ClearMapps.
    ''' </summary>
    Private SQLConcatCache As Dictionary(Of String, String) = New Dictionary(Of String, String)

#Region "Abstract Method"
    Public MustOverride Sub SetMapps(ByVal TargetZU As String, ByVal TargetField As String, ByVal SourceField As String, ByVal SourceValue As String, ByVal SourceDevise As String)
    Public MustOverride Sub GenereErrorFile(ByVal pFileName As String, ByVal pPreviewContainer As Object)
    ''' <summary>
    ''' Keeps the company and ADO connection used by every later database call. It also sets the
    ''' shared SBOTools.SBOcomp, so code reading that global afterwards targets this company.
    ''' </summary>
    Public Sub New(ByVal pAppName As String, ByRef pComp As SAPbobsCOM.Company, ByRef pAdocn As ADODB.Connection, ByVal pSetStatusBar As dlg_SetStatusBar)
        'Ecrase de façon définitive le constructeur standard.
        sbocomp = pComp
        isB1HVersion = (sbocomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB)
        dbB1Name = sbocomp.CompanyDB
        dbDVTCName = dbB1Name & "_DVTC"
        AppName = pAppName
        AdocnSBO = pAdocn
        SetStatusBar = pSetStatusBar
        MG2S_SBOClass.SBOTools.SBOcomp = pComp
    End Sub
#End Region

#Region "Lecture du fichier"
    ' les méthodes de base ;
    'Lecture du fichier 1° passe Ajout par colonne le nom .ou par retour un tablo (libellé , type de données)
    Protected ReadOnly Property SQLCnx() As System.Data.SqlClient.SqlConnection
        Get
            ' The connection is built only once. The shared SBOTools.SBOcomp is pointed at this
            ' instance's company for the GetSQLDataConnexion call and then restored, so other
            ' users of the global see their previous value again. The connection is used only by
            ' the SqlBulkCopy calls on the SQL Server path.
            If _SQLCnx Is Nothing Then
                'Dans le cas de l'utilisation de B1 Standard l'objet ADO.net ne peut pas être ouvert simultanément que B1)
                'Donc il n'est pas possible de dupliquer l'objet SBOCOMP à chaque demande comme nous le fesons avec ADO
                Dim x As SAPbobsCOM.Company = MG2S_SBOClass.SBOTools.SBOcomp
                MG2S_SBOClass.SBOTools.SBOcomp = sbocomp
                _SQLCnx = MG2S_SBOClass.SBOTools.GetSQLDataConnexion
                MG2S_SBOClass.SBOTools.SBOcomp = x
            End If

            Return _SQLCnx
        End Get
    End Property

    ''' <summary>
    ''' The new column number is the count before adding, so keys stay contiguous from 0 to Count-1,
    ''' which GetColNum and every column loop rely on. A new column is named "Col no N" until
    ''' renamed; the third column added is "Col no 2".
    ''' </summary>
    Public Function addColumn() As Integer
        Dim NewColNum As Integer = ListOfColdefinition.Count
        ListOfColdefinition.Add(NewColNum, "Col no " & NewColNum.ToString)
        Return NewColNum
    End Function
    ''' <summary>
    ''' Linear, case-sensitive scan against the stored names, which the colName setter has already
    ''' trimmed. Returns -1 when no column matches.
    ''' </summary>
    Public Function GetColNum(ByVal colName As String) As Integer
        For CurentCol As Integer = 0 To ListOfColdefinition.Count - 1
            If ListOfColdefinition(CurentCol) = colName.Trim Then
                Return CurentCol
            End If
        Next
        Return -1
    End Function

    Public ReadOnly Property ColCount() As Integer
        Get
            Return ListOfColdefinition.Count
        End Get
    End Property
    ''' <summary>
    ''' Default property, so Me(n) returns the name of column n. The setter ignores column numbers
    ''' that do not exist and stores the name trimmed.
    ''' </summary>
    Default Public Property colName(ByVal ColNum As Integer) As String
        Get
            Return ListOfColdefinition(ColNum)
        End Get
        Set(ByVal value As String)
            If Not ListOfColdefinition.ContainsKey(ColNum) Then Exit Property
            ListOfColdefinition.Remove(ColNum)
            ListOfColdefinition.Add(ColNum, value.Trim)
        End Set
    End Property

    ''' <summary>
    ''' Numbered like addColumn, as the count before adding, so rows are 0 to Count-1. The new row
    ''' starts with no cells.
    ''' </summary>
    Public Function addRow() As Integer
        Dim NewRowNum As Integer = ListOfFileRow.Count
        ListOfFileRow.Add(NewRowNum, New Hashtable)
        Return NewRowNum
    End Function
    ''' <summary>
    ''' The getter returns Nothing both for an unknown row and for a cell that was never stored.
    ''' </summary>
    Public Property RowValue(ByVal ColNum As Integer, ByVal RowNum As Integer) As Object
        Get
            If ListOfFileRow.ContainsKey(RowNum) Then
                Dim SrcRow As Hashtable = ListOfFileRow(RowNum)
                Return SrcRow(ColNum)
            End If
            Return Nothing
        End Get
        Set(ByVal value As Object)
            ' Empty strings are not stored, and neither is Nothing, which VB compares equal to "".
            ' Empty cells therefore stay absent and are later read as Nothing.
            If value = "" Then Exit Property
            ' A write to a row not yet created through addRow is silently dropped.
            If Not ListOfFileRow.ContainsKey(RowNum) Then Exit Property
            Dim SrcRow As Hashtable = ListOfFileRow(RowNum)
            ListOfFileRow.Remove(RowNum)
            If SrcRow.ContainsKey(ColNum) Then SrcRow.Remove(ColNum)
            SrcRow.Add(ColNum, value)
            ListOfFileRow.Add(RowNum, SrcRow)
        End Set
    End Property

    Public Enum Ref_Format
        Separateur = 0
        Xml_ByValues = 1
        Xml_ByAttributes = 2
    End Enum

    Public Structure str_FileFormat
        Dim format As Ref_Format
        Dim Separateur As String
        Dim HasColName As Boolean
        Dim startdata As Integer
    End Structure

    ''' <summary>
    ''' Clearing _MappageDefinition makes the next MappageDefinition call rebuild the mapping for
    ''' the new columns. Rows and columns already held are not cleared, so a second load appends to
    ''' them. Returns "OK" or an error text.
    ''' </summary>
    Public Function LoadFile(ByVal pFileName As String, ByVal pFileFormat As str_FileFormat) As String
        _MappageDefinition = Nothing
        Select Case pFileFormat.format
            Case Ref_Format.Separateur
                Return LoadFile_Separator(pFileName, pFileFormat.Separateur, pFileFormat.HasColName, pFileFormat.startdata)
            Case Ref_Format.Xml_ByValues
                Return LoadFile_XmlByValue(pFileName)
            Case Ref_Format.Xml_ByAttributes
                Return LoadFile_XmlByAttribute(pFileName)
            Case Else
                Return "Format inconnu"
        End Select
    End Function

    ''' <summary>
    ''' Each child node of the root element becomes one row, and each child element of that row
    ''' becomes a cell in the column named after the element. Columns are created in order of first
    ''' appearance across rows and matched by name. Rows listing their elements in a different
    ''' order, or omitting some, still line up.
    ''' </summary>
    Private Function LoadFile_XmlByValue(ByVal pFileName As String) As String
        Dim AdocmlDoc As New System.Xml.XmlDocument
        ' Without a resolver, the loader does not fetch external DTDs or entities referenced by
        ' the file.
        AdocmlDoc.XmlResolver = Nothing
        Try
            AdocmlDoc.Load(pFileName)
            ' Local name-to-column cache for this load. The GetColNum fallback reuses a column of
            ' the same name left by an earlier load.
            Dim ColToNumRow As New Dictionary(Of String, Integer)
            For Each XmlRow As XmlNode In AdocmlDoc.DocumentElement.ChildNodes
                Dim NewRowNum As Integer = addRow()
                For Each XmlCol As XmlNode In XmlRow.ChildNodes
                    Dim colNum As Integer
                    If ColToNumRow.ContainsKey(XmlCol.Name) Then
                        colNum = ColToNumRow.Item(XmlCol.Name)
                    Else
                        colNum = GetColNum(XmlCol.Name)
                        If colNum = -1 Then
                            colNum = addColumn()
                            Me.colName(colNum) = XmlCol.Name
                        End If
                        ColToNumRow.Add(XmlCol.Name, colNum)
                    End If
                    ' The element's InnerText is stored; empty elements leave no cell because of
                    ' the RowValue setter.
                    RowValue(colNum, NewRowNum) = XmlCol.InnerText
                Next
            Next
        Catch ex As Exception
            Return ex.Message & vbNewLine & ex.StackTrace
        End Try
        Return "OK"
    End Function
    ''' <summary>
    ''' Same grid construction as LoadFile_XmlByValue, but the cells are the attributes of each row
    ''' element rather than its child elements.
    ''' </summary>
    Private Function LoadFile_XmlByAttribute(ByVal pFileName As String) As String
        Dim AdocmlDoc As New System.Xml.XmlDocument
        AdocmlDoc.XmlResolver = Nothing
        Try
            AdocmlDoc.Load(pFileName)
            Dim ColToNumRow As New Dictionary(Of String, Integer)
            For Each XmlRow As XmlNode In AdocmlDoc.DocumentElement.ChildNodes
                Dim NewRowNum As Integer = addRow()
                For Each XmlCol As XmlAttribute In XmlRow.Attributes
                    Dim colNum As Integer
                    If ColToNumRow.ContainsKey(XmlCol.Name) Then
                        colNum = ColToNumRow.Item(XmlCol.Name)
                    Else
                        colNum = GetColNum(XmlCol.Name)
                        If colNum = -1 Then
                            colNum = addColumn()
                            Me.colName(colNum) = XmlCol.Name
                        End If
                        ColToNumRow.Add(XmlCol.Name, colNum)
                    End If
                    RowValue(colNum, NewRowNum) = XmlCol.InnerText
                Next
            Next
        Catch ex As Exception
            Return ex.Message & vbNewLine & ex.StackTrace
        End Try
        Return "OK"
    End Function

    Private Function LoadFile_Separator(ByVal pFileName As String, ByVal pSeparateur As String, ByVal pHasColName As Boolean, ByVal pStartdata As Integer) As String
        Dim AdoStreamFile As System.IO.StreamReader = Nothing
        Try
            Dim psep As String = pSeparateur
            Dim Startdata = pStartdata
            ' Converts the 1-based line number into the 0-based RowNum used by the reading loop.
            If Startdata > 0 Then Startdata -= 1

            If psep = "{TAB}" Then
                psep = Chr(9)
            End If
            Dim FileName As String = pFileName
            ' The whole file is read at once as ISO-8859-1 and then parsed from memory.
            AdoStreamFile = New System.IO.StreamReader(FileName, System.Text.Encoding.GetEncoding("iso-8859-1"))
            Dim TotalFile As String = AdoStreamFile.ReadToEnd()
            AdoStreamFile.Close()
            AdoStreamFile = Nothing

            ' Lone LF characters inside values are protected from ReadLine. Real CRLF line ends
            ' become "^cr", the remaining LFs become "^lf", and "^cr" goes back to CRLF. The ^lf
            ' markers are turned into CR when values are stored. Files without any CRLF skip this
            ' block entirely, quote stripping included.
            If TotalFile.Contains(vbNewLine) Then
                TotalFile = TotalFile.Replace(vbNewLine, "^cr")
                TotalFile = TotalFile.Replace(vbLf, "^lf")
                TotalFile = TotalFile.Replace("^cr", vbNewLine)
                ' Strips quotes next to separators and line ends. With ";" as separator, "a";"b"
                ' followed by CRLF becomes a;b followed by CRLF, after the leading quote is also
                ' removed.
                TotalFile = TotalFile.Replace(psep & """", psep)
                TotalFile = TotalFile.Replace("""" & psep, psep)
                TotalFile = TotalFile.Replace("""" & vbNewLine, vbNewLine)
                TotalFile = TotalFile.Replace(vbNewLine & """", vbNewLine)
                If TotalFile.StartsWith("""") Then TotalFile = TotalFile.Substring(1)
            End If

            Dim AdoReader As New System.IO.StringReader(TotalFile)
            Dim RowNum As Integer = 0
            Dim FirstRow As String = AdoReader.ReadLine
            ' A missing or blank first line is reported as an empty file.
            If FirstRow = "" Then
                Return ("Le fichier est vide")
            End If
            'Recupération des infos sur les colonnes
            Dim NewColunmNum As Integer
            If pHasColName Then
                ' Si la ligne contient le nom de colonne
                ' alors le startdata est au moins 1
                If Startdata = 0 Then Startdata = 1
                For Count As Integer = 0 To FirstRow.Split(psep).Length - 1
                    'Lecture du nom des colonnes
                    NewColunmNum = addColumn()
                    If Startdata >= 1 Then
                        Dim NewCol As String = FirstRow.Split(psep)(Count).Replace("^lf", vbCr)
                        Dim ColIndice As Integer = 2
                        Dim ColNameOK As String = NewCol
                        ' Duplicate header names get a numeric suffix. A;A;A gives A, A(2), A(3):
                        ' the third A finds A taken, then A(2) taken, and settles on A(3).
                        While Me.GetColNum(ColNameOK) <> -1
                            ColNameOK = NewCol & "(" & ColIndice.ToString & ")"
                            ColIndice += 1
                        End While
                        Me.colName(NewColunmNum) = ColNameOK
                    End If
                Next
            Else
                ' Without a header, the first line only counts the columns, which keep their "Col
                ' no N" names. The reader is reopened and RowNum set to -1, so that first line is
                ' read again as data at RowNum 0.
                For Count As Integer = 0 To FirstRow.Split(psep).Length - 1
                    'Si pas de nom de colonne on nomme par le numéro de colonne
                    addColumn()
                Next
                AdoReader.Close()
                AdoReader = New System.IO.StringReader(TotalFile)
                RowNum = -1
            End If

            Dim StartTime As Date = Now
            ' A single column means the separator never occurred in the first line, so the file is
            ' rejected.
            If ColCount = 1 Then
                AdoReader.Close()
                Return ("Le fichier ne semble pas utiliser le séparateur défini en paramètre.")
            End If
            Dim CurrentRow As String = AdoReader.ReadLine
            RowNum += 1
            Dim SplitTime As Double = 0
            Dim AddRowTime As Double = 0
            Dim AddColTime As Double = 0
            Dim InvidTime As Double = 0
            While CurrentRow IsNot Nothing
                Dim tmpTime As Date = Now
                Dim CurrentColList As String() = CurrentRow.Split(psep)
                SplitTime += (Now - tmpTime).TotalMilliseconds
                If Startdata <= RowNum Then
                    tmpTime = Now
                    Dim CurentFileRowNum As Integer = addRow()
                    AddRowTime += (Now - tmpTime).TotalMilliseconds
                    ' A line with a different cell count stops the load with this message. Rows
                    ' added before it, including the empty row just created, remain in
                    ' ListOfFileRow.
                    If CurrentColList.Length <> ColCount Then
                        Return ("Le fichier ne semble pas cohérent. Le nombre de colonne entre les lignes est différents. Cela arrive souvent lorsque le séparateur utlisé pour séparer les colonnes est utilisé dans les valeurs")
                    End If
                    For myNum As Integer = 0 To CurrentColList.Length - 1
                        tmpTime = Now
                        RowValue(myNum, CurentFileRowNum) = CurrentColList(myNum).Replace("^lf", vbCr)
                        AddColTime += (Now - tmpTime).TotalMilliseconds
                    Next
                End If
                tmpTime = Now
                CurrentRow = AdoReader.ReadLine
                RowNum += 1
                InvidTime += (Now - tmpTime).TotalMilliseconds
            End While
            AdoReader.Close()
        Catch ex As Exception
            Return ex.Message & vbNewLine & ex.StackTrace
        End Try
        Return "OK"
    End Function

    ''' <summary>
    ''' Copies the raw file grid into a temporary table TMP_FILE_ followed by a timestamp, then
    ''' fills pContainer from "Select *" on that table. The table is dropped afterwards. Failures go
    ''' to the status bar rather than to the caller.
    ''' </summary>
    Public Sub BKFileLoad(ByRef pContainer As Object)
        Dim ContainerFileLoad As New System.Data.DataTable
        Dim UseContainer As Boolean = True
        Dim SQLInsert As New Text.StringBuilder("")
        Dim SQLValue As String = ""
        Dim SQLInsert1 As String = ""
        Dim TempFileTableName As String = "TMP_FILE_" & Format(Now, "yyyyMMddHHmmss")
        Dim X As Integer = 0
        Try
            '*****************
            'Creation de la table temporaire.
            SQLInsert.Append("CREATE TABLE " & TempFileTableName & " (")
            SQLValue = "Insert Into " & TempFileTableName & " ("
            SQLInsert1 = "SELECT "

            Dim CurrentCol As Integer
            Dim CurentRowNum As Integer
            Dim StartTime As Date = Now
            ' The body runs at most once because of Exit For, and only when the file has at least
            ' one row. It builds the CREATE TABLE with one ntext column per file column, the
            ' INSERT column list, the DataTable columns, and a SELECT template holding a ["name"]
            ' placeholder per column. With zero rows, no table is created and the container is not
            ' queried.
            For CurentRowNum = 0 To ListOfFileRow.Count - 1
                For CurrentCol = 0 To ListOfColdefinition.Count - 1
                    If Not CurrentCol = 0 Then
                        SQLInsert.Append(",")
                        SQLValue = SQLValue & ", "
                        SQLInsert1 = SQLInsert1 & ", "
                    End If
                    ContainerFileLoad.Columns.Add(ListOfColdefinition(CurrentCol).ToString, GetType(String))
                    SQLInsert.Append("""" & StrClean(ListOfColdefinition(CurrentCol).ToString, False) & """ ntext")
                    SQLValue = SQLValue & """" & StrClean(ListOfColdefinition(CurrentCol).ToString, False) & """"
                    SQLInsert1 = SQLInsert1 & "[""" & StrClean(ListOfColdefinition(CurrentCol).ToString, False) & """]"

                Next
                SQLInsert1 = SQLInsert1 & " from dummy "
                SQLValue = SQLValue & ")"
                AdocnSBO.Execute(SQLInsert.ToString & ")")
                ' From here, UseContainer False means the table exists. Both the result query and
                ' the DROP in Finally depend on it.
                UseContainer = False
                Exit For
            Next

            Dim SQLImportBuffer As New System.Text.StringBuilder("")
            Dim ImportRowCount As Integer = 0
            For CurentRowNum = 0 To ListOfFileRow.Count - 1
                ' Each row starts from a copy of the SELECT template. On HANA, columns Code and
                ' Name with row values A1 and an empty cell give SELECT 'A1', null from dummy.
                Dim SQLInsert2 As New System.Text.StringBuilder(SQLInsert1)
                Dim newLine As DataRow = ContainerFileLoad.NewRow()
                Dim SrcRow As New Hashtable
                If ListOfFileRow.ContainsKey(CurentRowNum) Then SrcRow = ListOfFileRow(CurentRowNum)
                For X = 0 To ListOfColdefinition.Count - 1
                    If SrcRow(X) = Nothing Then
                        If isB1HVersion Then
                            SQLInsert2.Replace("[""" & StrClean(ListOfColdefinition(X).ToString, False) & """]", "null")
                        End If
                    Else
                        If isB1HVersion Then
                            SQLInsert2.Replace("[""" & StrClean(ListOfColdefinition(X).ToString, False) & """]", " '" & StrClean(SrcRow(X), False) & "'")
                        Else
                            ' On SQL Server, values are cut to 4000 characters. Missing cells stay
                            ' DBNull in the DataRow.
                            newLine.Item(ListOfColdefinition(X)) = Left(SrcRow(X), 4000)
                        End If
                    End If
                Next
                If isB1HVersion Then
                    SQLImportBuffer.Append(IIf(ImportRowCount > 0, " UNION ALL " & vbNewLine, "") + SQLInsert2.ToString)
                End If
                ImportRowCount += 1
                ' The counter is checked after it is incremented, so each HANA batch holds 1001
                ' rows joined by UNION ALL. For 2500 rows: two batches of 1001, then the remaining
                ' 498 are flushed after the loop.
                If ImportRowCount > 1000 Then
                    ImportRowCount = 0
                    If isB1HVersion Then
                        AdocnSBO.Execute(SQLValue & SQLImportBuffer.ToString)
                    End If
                    SQLImportBuffer.Clear()
                End If
                If Not isB1HVersion Then ContainerFileLoad.Rows.Add(newLine)
            Next

            If Not UseContainer Then
                If isB1HVersion Then
                    If ImportRowCount > 0 Then AdocnSBO.Execute(SQLValue & SQLImportBuffer.ToString)
                Else
                    ' The SQL Server path sends the whole DataTable in one SqlBulkCopy over
                    ' SQLCnx.
                    Dim sbc = New System.Data.SqlClient.SqlBulkCopy(SQLCnx)
                    sbc.DestinationTableName = TempFileTableName
                    sbc.WriteToServer(ContainerFileLoad)
                End If
                Me.SetStatusBar(AppName & " : Chargement du fichier en mémoire effectué en " & (Now - StartTime).TotalSeconds.ToString & " secondes", False)
                StartTime = Now
                ' The container receives the rows before Finally drops the table, so its content
                ' must already have been read by then.
                ContainerAccessTools.ContainerExecuteQuery(pContainer, "Select * from " & TempFileTableName, AdocnSBO)
                Me.SetStatusBar(AppName & " : Lecture des données effectuée en " & (Now - StartTime).TotalSeconds.ToString & " secondes", False)
            End If

        Catch ex As Exception
            Me.SetStatusBar("Chargement des données du fichier : " & ex.Message, True)
        Finally
            If Not UseContainer Then
                AdocnSBO.Execute("DROP TABLE " & TempFileTableName)
            End If
        End Try
    End Sub

#End Region

#Region "Lecture de la table avec Transcodage "
    Public Enum enImportObjectType
        eArticles = 0
        eBusinessPartner = 1
        ePriceList = 2
        eTradType = 3
        eUserTable = 4
    End Enum

    Public Enum enImportMode
        eCreation = 1
        eModification = 2
        eFull = 3
    End Enum

    Public ImportToSAP_StopCurrentImport As Boolean = False
    Public ImportToSAP_IsTest As Boolean = False
    Public ImportToSAP_WithSimulation As Boolean = False
    Public ImportToSAP_ImportMode As enImportMode
    Public ReadOnly Property ImportObjectType() As enImportObjectType
        Get
            Return _ImportObjectType
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached clsMapps and rebuilds it, passing this instance, when none exists or when
    ''' a different import type is requested. The rebuild also records the requested type in
    ''' _ImportObjectType.
    ''' </summary>
    Public Overridable ReadOnly Property MappageDefinition(ByVal pTypeImportDefinition As enImportObjectType) As clsMapps
        Get
            If _MappageDefinition Is Nothing OrElse Not pTypeImportDefinition = _ImportObjectType Then
                _ImportObjectType = pTypeImportDefinition
                _MappageDefinition = New clsMapps(Me, _ImportObjectType, Nothing)
            End If
            Return _MappageDefinition
        End Get
    End Property

    ''' <summary>
    ''' Needed before a new transcoding run so that Recod and SQL lookups are queried again and no
    ''' transcoded rows are left over. The raw file rows and columns are kept.
    ''' </summary>
    Public Sub ClearMapps()
        Me.RecodCache.Clear()
        Me.SQLConcatCache.Clear()
        Me.ListOfTrancodedColumnTypes.Clear()
        Me.ListOfTrancodedColumns.Clear()
        Me.ListOfTrancodedRows.Clear()
    End Sub

    ''' <summary>
    ''' Stages ListOfTrancodedRows in a typed temporary table TMP_TRANS_ followed by a timestamp. A
    ''' #RowNum column keeps the source order. pContainer is then filled from a query ordered by
    ''' #RowNum. Returns True on success; on failure it sets LastImportErrors and returns False. The
    ''' table is dropped in every case once created.
    ''' </summary>
    Public Overridable Function TranscoddedLoad(ByRef pContainer As Object, Optional ByVal pWithProceedInfo As Boolean = False) As Boolean
        Dim SQLInsert As New Text.StringBuilder("")
        Dim SBOB As SAPbobsCOM.SBObob = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge), SAPbobsCOM.SBObob)
        Dim TempFileTableName As String = "TMP_TRANS_" & Format(Now, "yyyyMMddHHmmss")
        Dim StartTime As Date = Now
        Dim NewCOntainerLoad As New System.Data.DataTable
        Dim LoadContainer As Boolean = True
        Dim TableCreated As Boolean = False

        Try
            ' Placeholders in the SELECT template use the column keys of ListOfTrancodedColumns.
            ' The created column names use the StrClean'd display names stored as the values.
            Dim ColumnList As String = " [""#RowNum""] "
            '*****************
            'Creation de la table temporaire.
            SQLInsert = New Text.StringBuilder("")
            SQLInsert.Append("Create table """ & TempFileTableName & """ (")
            SQLInsert.Append("""#RowNum"" integer  ")
            NewCOntainerLoad.Columns.Add("#RowNum", GetType(Integer))

            Dim SQLValue As New Text.StringBuilder("Insert Into " & TempFileTableName & " (""#RowNum""")
            'Inser input structure .
            For Each ColName As String In ListOfTrancodedColumns.Keys
                ColumnList = ColumnList & ",[""" & ColName & """]"
                SQLValue.Append(",""" & StrClean(ListOfTrancodedColumns(ColName).ToString, False) & """")
                ' Type mapping: Int32 becomes Integer, Double becomes Numeric(19,6), String
                ' becomes ntext, and DateTime stays DateTime. Any other type name is treated as an
                ' SAPbobsCOM enum and stored as nvarchar(100).
                Select Case ListOfTrancodedColumnTypes(ColName)
                    Case "System.Int32"
                        NewCOntainerLoad.Columns.Add(ListOfTrancodedColumns(ColName).ToString, GetType(Integer))
                        SQLInsert.Append(" , """ & StrClean(ListOfTrancodedColumns(ColName).ToString, False) & """ Integer")
                    Case "System.Double"
                        NewCOntainerLoad.Columns.Add(ListOfTrancodedColumns(ColName).ToString, GetType(Double))
                        SQLInsert.Append(" , """ & StrClean(ListOfTrancodedColumns(ColName).ToString, False) & """ Numeric(19,6)")
                    Case "System.String"
                        NewCOntainerLoad.Columns.Add(ListOfTrancodedColumns(ColName).ToString, GetType(String))
                        SQLInsert.Append(" , """ & StrClean(ListOfTrancodedColumns(ColName).ToString, False) & """ ntext") ' pour cause de Caractères accentutés sur SQL 
                    Case "System.DateTime"
                        NewCOntainerLoad.Columns.Add(ListOfTrancodedColumns(ColName).ToString, GetType(DateTime))
                        SQLInsert.Append(" , """ & StrClean(ListOfTrancodedColumns(ColName).ToString, False) & """ DateTime")
                    Case Else
                        'Si on tombe ici c'est qu'il s'agit d'une enumeration du dictionnaire que l'on convertit en nvarchar(100) pour SQL 
                        NewCOntainerLoad.Columns.Add(ListOfTrancodedColumns(ColName).ToString, GetType(String))
                        SQLInsert.Append(" , """ & StrClean(ListOfTrancodedColumns(ColName).ToString, False) & """ nvarchar(100)")
                End Select

            Next
            SQLValue.Append(")")
            AdocnSBO.Execute(SQLInsert.ToString & ")")
            TableCreated = True
            SQLInsert.Clear()

            'Pour les inserts SQL sur HaNa, il faut linéariser tous les Insert en UNION ALL deserait + performant de faire plus de 1000 ligne par insert
            Dim SQLValue1 As New System.Text.StringBuilder("")
            Dim ImportRowCount As Integer = 0
            For CurentRowNum = 0 To ListOfTrancodedRows.Count - 1
                Dim Newline As System.Data.DataRow = Nothing
                Dim SQLInsert1 As New System.Text.StringBuilder("SELECT " & ColumnList & " FROM DUMMY")
                Dim SrcRow As New Hashtable
                If ListOfTrancodedRows.ContainsKey(CurentRowNum) Then SrcRow = ListOfTrancodedRows(CurentRowNum)

                If Not isB1HVersion Then
                    Newline = NewCOntainerLoad.NewRow
                    Newline.Item("#RowNum") = CurentRowNum
                Else
                    SQLInsert.Append(vbNewLine & "Union all " & vbNewLine)
                End If

                For Each ColName As String In ListOfTrancodedColumns.Keys
                    If SrcRow.ContainsKey(ColName) Then
                        Select Case ListOfTrancodedColumnTypes(ColName)
                            Case "System.Int32"
                                If Not isB1HVersion Then
                                    Newline.Item(ListOfTrancodedColumns(ColName)) = SrcRow(ColName)
                                Else
                                    SQLInsert1.Replace("[""" & ColName & """]", SrcRow(ColName).ToString)
                                End If
                            Case "System.Double"
                                If Not isB1HVersion Then
                                    Newline.Item(ListOfTrancodedColumns(ColName)) = SrcRow(ColName)
                                Else
                                    ' On HANA, doubles go through ValClean and dates through
                                    ' Date2SQL, so the SQL text receives formatted literals rather
                                    ' than .NET's default ToString output.
                                    SQLInsert1.Replace("[""" & ColName & """]", ValClean(SrcRow(ColName), False, True))
                                End If
                            Case "System.String"
                                If Not isB1HVersion Then
                                    Newline.Item(ListOfTrancodedColumns(ColName)) = SrcRow(ColName)
                                Else
                                    SQLInsert1.Replace("[""" & ColName & """]", "'" & StrClean(SrcRow(ColName), False) & "'")
                                End If
                            Case "System.DateTime"
                                If Not isB1HVersion Then
                                    Newline.Item(ListOfTrancodedColumns(ColName)) = SrcRow(ColName)
                                Else
                                    SQLInsert1.Replace("[""" & ColName & """]", "'" & Date2SQL(SrcRow(ColName), False, False) & "'")
                                End If
                            Case Else
                                'Si on tombe ici c'est qu'il s'agit d'une enumeration du dictionnaire
                                Try
                                    ' The type name is resolved in the Interop.SAPbobsCOM
                                    ' assembly, ignoring case, and the cell text is parsed
                                    ' case-insensitively. The stored value is the enum member's
                                    ' proper name, not the raw text.
                                    Dim EnumType As Type = Type.GetType(ListOfTrancodedColumnTypes(ColName).ToString & ",Interop.SAPbobsCOM", False, True)
                                    Dim myValue As Object = System.[Enum].Parse(EnumType, SrcRow(ColName), True)
                                    If Not isB1HVersion Then
                                        Newline.Item(ListOfTrancodedColumns(ColName)) = myValue.ToString
                                    Else
                                        SQLInsert1.Replace("[""" & ColName & """]", "'" & StrClean(myValue.ToString, False) & "'")
                                    End If
                                Catch ex As Exception
                                    If isB1HVersion Then
                                        SQLInsert1.Replace("[""" & ColName & """]", "null")
                                    End If
                                End Try
                        End Select
                    Else
                        If isB1HVersion Then
                            SQLInsert1.Replace("[""" & ColName & """]", "Null")
                        End If
                    End If
                Next
                If isB1HVersion Then
                    ' #RowNum receives the transcoded row index, so the final ORDER BY reproduces
                    ' ListOfTrancodedRows order.
                    SQLInsert1.Replace("[""#RowNum""]", CurentRowNum.ToString)
                    SQLValue1.Append(IIf(ImportRowCount > 0, " UNION ALL " & vbNewLine, "") + SQLInsert1.ToString)
                    ImportRowCount += 1
                    ' Same batching as BKFileLoad: 1001 SELECTs per INSERT, with the remainder
                    ' flushed after the loop.
                    If ImportRowCount > 1000 Then
                        ImportRowCount = 0
                        AdocnSBO.Execute(SQLValue.ToString & SQLValue1.ToString)
                        SQLValue1.Clear()
                    End If
                Else
                    NewCOntainerLoad.Rows.Add(Newline)
                End If
                LoadContainer = True
            Next
            If isB1HVersion AndAlso ImportRowCount > 0 Then
                AdocnSBO.Execute(SQLValue.ToString & SQLValue1.ToString)
            End If
            SQLInsert = New Text.StringBuilder("Select ")
            If pWithProceedInfo Then
                ' Adds a leading "Statut Import" column set to 'Non Traité' and an empty "Détail"
                ' column. GenereErrorFile later filters the preview container on the "Statut
                ' Import" column name.
                SQLInsert.Append("cast('Non Traité' as varchar(20)) ""Statut Import"", cast('' as varchar(8000)) ""Détail"",")
            End If

            SQLInsert.Append(" * from " & TempFileTableName & " ORDER BY ""#RowNum""")

            If LoadContainer Then
                If Not isB1HVersion Then
                    Dim sbc = New System.Data.SqlClient.SqlBulkCopy(SQLCnx)
                    sbc.DestinationTableName = TempFileTableName
                    sbc.WriteToServer(NewCOntainerLoad)
                End If
                SetStatusBar(AppName & " : Chargement des données recodifiées en mémoire effectuée " & (Now - StartTime).TotalSeconds.ToString & " secondes", False)
                StartTime = Now
                ContainerAccessTools.ContainerExecuteQuery(pContainer, SQLInsert.ToString, AdocnSBO)
                TranscoddedLoad = True
                SetStatusBar(AppName & " : Lecture des données effectuée mémoire en " & (Now - StartTime).TotalSeconds.ToString & " secondes", False)
            Else
                LastImportErrors = "No Data Found"
                TranscoddedLoad = False
            End If
        Catch ex As Exception
            LastImportErrors = ex.Message
            TranscoddedLoad = False
        Finally
            If TableCreated Then
                AdocnSBO.Execute("DROP TABLE " & TempFileTableName)
            End If
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Reloads the transcoded data into a Recordset without the status columns. It keeps only the
    ''' rows whose key value is marked "ERREUR" in the preview container and writes them to
    ''' pFileName. The output is XML when the name ends in .xml, otherwise ";"-separated text in
    ''' ISO-8859-1. The key field itself is left out of the output columns.
    ''' </summary>
    Protected Sub GenereErrorFile(ByVal pFileName As String, ByVal pPreviewContainer As Object, ByVal pKeyFieldName As String, ByVal pObjectName As String)
        Dim Tablo As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Dim ContainerTool As New ContainerAccessTools(pPreviewContainer)
        If Not TranscoddedLoad(Tablo) Then
            Throw New Exception(LastImportErrors)
        End If
        'Preparation du caption 
        Dim AdoXMLDoc As New System.Xml.XmlDocument()
        Dim CsvQuery As New System.Text.StringBuilder
        ' The header line is written only when the recordset has rows. With no rows, the CSV is
        ' empty and the XML has just the root element.
        If Not Tablo.EoF Then
            Dim FirstColunm As Boolean = True
            For Each col As SAPbobsCOM.Field In Tablo.Fields
                If col.Name.ToUpper <> pKeyFieldName.ToUpper Then
                    If Not FirstColunm Then CsvQuery.Append(";")
                    CsvQuery.Append(col.Name)
                    FirstColunm = False
                End If
            Next
            CsvQuery.Append(vbNewLine)
        End If
        ' The Collection is keyed by the key value as a string, so Contains tests by key and each
        ' erroneous key is recorded once.
        Dim lisErr As New Collection
        For i As Integer = 0 To pPreviewContainer.Rows.Count - 1
            If ContainerTool.ContainerReadValue("Statut Import", i) = "ERREUR" Then
                If Not lisErr.Contains(ContainerTool.ContainerReadValue(pKeyFieldName, i)) Then
                    lisErr.Add(ContainerTool.ContainerReadValue(pKeyFieldName, i).ToString, ContainerTool.ContainerReadValue(pKeyFieldName, i).ToString)
                End If
            End If
        Next

        Tablo.MoveFirst()
        Dim FirstRow As System.Xml.XmlNode = AdoXMLDoc.CreateElement(pObjectName)
        AdoXMLDoc.AppendChild(FirstRow)
        While Not Tablo.EoF
            ' Every recordset row sharing an erroneous key is written, so two transcoded rows with
            ' the same key both appear even if only one was marked in the preview.
            If lisErr.Contains(Tablo.Fields.Item(pKeyFieldName).Value.ToString) Then
                Dim aout As Boolean = True
                Dim newElement As System.Xml.XmlNode = FirstRow.AppendChild(CType(AdoXMLDoc.CreateElement(pObjectName & "Rows"), Xml.XmlNode))
                For Each col As SAPbobsCOM.Field In Tablo.Fields
                    If col.Name.ToUpper <> pKeyFieldName.ToUpper Then
                        ' Element names drop "#" and spaces, so "#RowNum" becomes the RowNum
                        ' element.
                        Dim NewColumn As System.Xml.XmlNode = newElement.AppendChild(CType(AdoXMLDoc.CreateElement(col.Name.Replace("#", "").Replace(" ", "")), Xml.XmlNode))
                        If Not aout Then CsvQuery.Append(";")
                        Select Case col.Type
                            Case SAPbobsCOM.BoFieldTypes.db_Date
                                NewColumn.InnerText = Date2SQL(CDate(col.Value), False, False)
                                CsvQuery.Append(Date2SQL(CDate(col.Value), False, False))
                            Case Else
                                NewColumn.InnerText = col.Value
                                CsvQuery.Append(col.Value)
                        End Select
                        aout = False
                    End If
                Next
                CsvQuery.Append(vbNewLine)
            End If
            Tablo.MoveNext()
        End While
        If pFileName.ToUpper.EndsWith(".XML") Then
            AdoXMLDoc.Save(pFileName)
        Else
            FileWrite(pFileName, CsvQuery.ToString, False, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
        End If
    End Sub

    ''' <summary>
    ''' Resolves one mapped value for a file row. "UDV" returns a constant, "Concat" fills a
    ''' template with cell values and can run it as SQL, and "Recod" translates a Concat result
    ''' through the recoding table. Anything else is parsed as a column number.
    ''' </summary>
    Protected Function GetValue(ByVal SourceField As String, ByVal SourceValue As String, ByVal pRow As Hashtable) As String
        If SourceField = "UDV" Then
            ' UDV = User Defined Value ; 
            ' c'est une constante fixée par l'utilisateur
            Select Case SourceValue.ToUpper
                ' These keywords are matched case-insensitively and give today's date as eight
                ' digits in yyyyMMdd form.
                Case "GETDATE()", "NOW()", "CURRENT_DATE"
                    Return Format(Now, "yyyyMMdd")
                Case Else
                    Return SourceValue
            End Select
        ElseIf SourceField = "Concat" Then
            Dim IsSQLLookup As Boolean = False
            If SourceValue.StartsWith("SQL:") Then
                IsSQLLookup = True
                SourceValue = SourceValue.Substring(4)
            End If
            ' Concat = constante + valeur de colonne fichier
            ' issu d'un UDV mais permet d'avoir une constante 
            ' et pas que des colonnes
            Dim TmpSQLReadForLookUp As String = SourceValue
            ' Every $[column name] placeholder is replaced by the row's cell, or by nothing when
            ' the cell is absent. For example, $[Code]-$[Site] with cells A12 and PAR gives
            ' A12-PAR. In SQL mode, cell values go through StrClean first.
            For CsrCol As Integer = 0 To ColCount - 1

                If pRow.ContainsKey(CsrCol) Then
                    TmpSQLReadForLookUp = TmpSQLReadForLookUp.Replace("$[" & Me.colName(CsrCol) & "]", IIf(IsSQLLookup, StrClean(pRow.Item(CsrCol).ToString, False), pRow.Item(CsrCol).ToString))
                Else
                    TmpSQLReadForLookUp = TmpSQLReadForLookUp.Replace("$[" & Me.colName(CsrCol) & "]", "")
                End If
            Next
            If IsSQLLookup Then
                ' Each distinct resolved query runs once and its result is cached. A failing query
                ' is reported on the status bar and the exception is rethrown.
                If Not SQLConcatCache.ContainsKey(TmpSQLReadForLookUp) Then
                    Try
                        SQLConcatCache.Add(TmpSQLReadForLookUp, MG2S_SBOClass.SBOTools.GetSelect(TmpSQLReadForLookUp))
                    Catch ex As Exception
                        SetStatusBar("Err SQL : " & TmpSQLReadForLookUp & " : " & ex.Message, True)
                        Throw
                    End Try
                End If
                Return SQLConcatCache.Item(TmpSQLReadForLookUp)
            Else
                Return TmpSQLReadForLookUp
            End If
        ElseIf SourceField = "Recod" Then
            ' The value has the form Name{template}: the name is the text before the first "{",
            ' and the template drops that brace and the last character. PAYS{$[Country]} gives
            ' dictionary PAYS and the Concat template $[Country].
            Dim SourceDicoName As String = SourceValue.Substring(0, SourceValue.IndexOf("{"))
            Dim SourceToRecode As String = SourceValue.Substring(SourceValue.IndexOf("{") + 1)
            SourceToRecode = Left(SourceToRecode, SourceToRecode.Length - 1)
            SourceToRecode = GetValue("Concat", SourceToRecode, pRow)
            If Not Me.RecodCache.ContainsKey(SourceDicoName) Then Me.RecodCache.Add(SourceDicoName, New Dictionary(Of String, String))
            If Not Me.RecodCache.Item(SourceDicoName).ContainsKey(SourceToRecode) Then
                Dim TargetRecoded As String = ""
                ' Lookup order in the recoding table: an exact non-default entry first, then a
                ' case-insensitive pattern entry where "*" acts as "%", then the dictionary's
                ' default entry. Any empty result moves on to the next step.
                TargetRecoded = MG2S_SBOClass.SBOTools.GetSelect("Select ""U_Target"" from ""@MG2S_DVT_RECOD_REF"" where ""U_Name""='" & StrClean(SourceDicoName, False) & "' and ""U_Source""='" & StrClean(SourceToRecode, False) & "' and ""U_IsDflt""='N'  and ""U_UseLike""='N'")
                If TargetRecoded = "" Then
                    TargetRecoded = MG2S_SBOClass.SBOTools.GetSelect("Select ""U_Target"" from ""@MG2S_DVT_RECOD_REF"" where ""U_Name""='" & StrClean(SourceDicoName, False) & "' and UPPER('" & StrClean(SourceToRecode, False) & "') LIKE UPPER(REPLACE(""U_Source"",'*','%'))  and ""U_IsDflt""='N'  and ""U_UseLike""='Y'")
                End If
                If TargetRecoded = "" Then
                    TargetRecoded = MG2S_SBOClass.SBOTools.GetSelect("Select ""U_Target"" from ""@MG2S_DVT_RECOD_REF"" where ""U_Name""='" & StrClean(SourceDicoName, False) & "' and ""U_IsDflt""='Y'")
                End If
                ' The result is cached even when empty, so a source with no match is not queried
                ' again.
                Me.RecodCache.Item(SourceDicoName).Add(SourceToRecode, TargetRecoded)
            End If

            Return Me.RecodCache.Item(SourceDicoName).Item(SourceToRecode)

        Else
            ' Any other SourceField must parse as an integer column number, or Integer.Parse
            ' throws. An absent cell returns Nothing.
            Return pRow(Integer.Parse(SourceField))
        End If
    End Function

    ''' <summary>
    ''' Collects the distinct resolved values of a mapping over every file row, sorted by the
    ''' default string comparer. Absent cells count as the empty string.
    ''' </summary>
    Public Function GetFileValues(ByVal SourceField As String, ByVal SourceValue As String) As SortedDictionary(Of String, String)
        Dim RetList As New SortedDictionary(Of String, String)
        For CrspRowNum As Integer = 0 To ListOfFileRow.Count - 1
            Dim Rowvalue As String = Me.GetValue(SourceField, SourceValue, ListOfFileRow.Item(CrspRowNum))
            If Rowvalue Is Nothing Then Rowvalue = ""
            If Not RetList.ContainsKey(Rowvalue) Then
                RetList.Add(Rowvalue, Rowvalue)
            End If
        Next
        Return RetList
    End Function

#Region "ImportToSAP"
    ''' <summary>
    ''' Progress callback for ImportToSAP: the current record, the total count, and a label for the
    ''' current item.
    ''' </summary>
    Delegate Sub dlg_ImportToSAP_NotifyAvancement(ByVal pCurrentrecord As Integer, ByVal pTotalRecord As Integer, ByVal pCurrentItem As String)
    Public MustOverride Function ImportToSAP(ByRef pContainer As Object, Optional ByVal NotifyAvancement As dlg_ImportToSAP_NotifyAvancement = Nothing) As Boolean
#End Region

    Partial Public Class ContainerAccessTools


        Private Enum enContainerType
            Sap_DataTable = 0
            Sap_RecordSet = 1
            NET_DataTable = 2
        End Enum

        Private Container As Object
        Private ContainerType As enContainerType

        ''' <summary>
        ''' The container kind is detected once from the runtime type. Any other type leaves
        ''' ContainerType at its default of 0, which is Sap_DataTable.
        ''' </summary>
        Public Sub New(ByRef pContainer As Object)
            Me.Container = pContainer
            If TypeOf (pContainer) Is SAPbobsCOM.Recordset Then
                Me.ContainerType = enContainerType.Sap_RecordSet
            ElseIf TypeOf (pContainer) Is SAPbouiCOM.DataTable Then
                Me.ContainerType = enContainerType.Sap_DataTable
            ElseIf TypeOf (pContainer) Is System.Data.DataTable Then
                Me.ContainerType = enContainerType.NET_DataTable
            End If
        End Sub
    End Class
End Class
