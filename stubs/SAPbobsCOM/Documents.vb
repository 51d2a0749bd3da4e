' Stand-in for SAPbobsCOM.Documents and its line collections (DI API marketing documents): Document_Lines,
' DocumentsAdditionalExpenses, Document_LinesAdditionalExpenses, DocumentSpecialLines, UserFields.
' A document lives in its SAP tables of the company file: header O<X>, lines <X>1, line expenses <X>2, header
' expenses <X>3, text lines <X>10 (OPOR/POR1/POR2/POR3/POR10 for a purchase order). GetByKey reads them; Add
' writes them, fills a line based on another document from that base line (item, description, price,
' warehouse, open quantity), closes what it receives (open quantity, line and document status, expenses), in
' one transaction.
Namespace SAPbobsCOM
    ''' <summary>Stand-in plumbing: one stored row of a document (header, line, expense or text line).</summary>
    Public Class DocRow
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend Expenses As Document_LinesAdditionalExpenses
    End Class

    ''' <summary>Stand-in plumbing: a collection of document rows with a current row, as the DI collections work.</summary>
    Public MustInherit Class DocRowSet
        Friend ReadOnly Rows As New List(Of DocRow)
        Friend Cur As Integer = 0
        Friend ReadOnly Doc As Documents

        Friend Sub New(ByVal pDoc As Documents, ByVal withDefaultRow As Boolean)
            Doc = pDoc
            If withDefaultRow Then Rows.Add(NewRow())
        End Sub

        Friend Overridable Function NewRow() As DocRow
            Return New DocRow
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public Sub SetCurrentLine(ByVal LineNum As Integer)
            If LineNum < 0 OrElse LineNum >= Rows.Count Then Throw New Runtime.InteropServices.COMException("Invalid row " & LineNum, -1)
            Cur = LineNum
        End Sub

        Public Sub Add()
            Rows.Add(NewRow())
            Cur = Rows.Count - 1
        End Sub

        Friend ReadOnly Property Row As DocRow
            Get
                Return Rows(Cur)
            End Get
        End Property

        Friend Function GetV(ByVal col As String, ByVal kind As BoFieldTypes) As Object
            Dim v As Object = Nothing
            Row.Values.TryGetValue(col, v)
            Return Company.FromDb(v, kind)
        End Function

        Friend Sub SetV(ByVal col As String, ByVal v As Object)
            Row.Values(col) = v
        End Sub
    End Class

    Partial Public Class Documents
        Private ReadOnly _Comp As Company
        Private ReadOnly _Type As BoObjectTypes
        Private ReadOnly _Head As String
        Private ReadOnly _Pref As String
        Friend Hdr As DocRow
        Private _Lines As Document_Lines
        Private _Expenses As DocumentsAdditionalExpenses
        Private _Special As DocumentSpecialLines

        ''' <summary>Header table and line-table prefix of a document object type, or Nothing.</summary>
        Friend Shared Function TablesOf(ByVal t As Integer) As String()
            Select Case t
                Case BoObjectTypes.oPurchaseOrders : Return New String() {"OPOR", "POR"}
                Case BoObjectTypes.oPurchaseDeliveryNotes : Return New String() {"OPDN", "PDN"}
                Case BoObjectTypes.oPurchaseQuotations : Return New String() {"OPQT", "PQT"}
                Case BoObjectTypes.oPurchaseInvoices : Return New String() {"OPCH", "PCH"}
                Case BoObjectTypes.oQuotations : Return New String() {"OQUT", "QUT"}
                Case BoObjectTypes.oOrders : Return New String() {"ORDR", "RDR"}
                Case BoObjectTypes.oDeliveryNotes : Return New String() {"ODLN", "DLN"}
                Case BoObjectTypes.oInvoices : Return New String() {"OINV", "INV"}
                Case BoObjectTypes.oDrafts : Return New String() {"ODRF", "DRF"}
            End Select
            Return Nothing
        End Function

        Friend Sub New(ByVal pComp As Company, ByVal pType As BoObjectTypes)
            _Comp = pComp
            _Type = pType
            Dim t As String() = TablesOf(pType)
            _Head = t(0) : _Pref = t(1)
            Hdr = New DocRow
            _Lines = New Document_Lines(Me, True)
            _Expenses = New DocumentsAdditionalExpenses(Me, True)
            _Special = New DocumentSpecialLines(Me, True)
        End Sub

        Friend ReadOnly Property Comp As Company
            Get
                Return _Comp
            End Get
        End Property

        Private Function GetH(ByVal col As String, ByVal kind As BoFieldTypes) As Object
            Dim v As Object = Nothing
            Hdr.Values.TryGetValue(col, v)
            Return Company.FromDb(v, kind)
        End Function

        Public Property DocEntry As Integer
            Get
                Return GetH("DocEntry", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                Hdr.Values("DocEntry") = value
            End Set
        End Property

        Public Property DocNum As Integer
            Get
                Return GetH("DocNum", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                Hdr.Values("DocNum") = value
            End Set
        End Property

        Private _DraftObjectCode As BoObjectTypes = 0

        ''' <summary>The document's type; set on a draft: the type of document it will become.</summary>
        Public Property DocObjectCode As BoObjectTypes
            Get
                Return If(_DraftObjectCode <> 0, _DraftObjectCode, _Type)
            End Get
            Set(ByVal value As BoObjectTypes)
                _DraftObjectCode = value
            End Set
        End Property

        Public Property CardCode As String
            Get
                Return GetH("CardCode", BoFieldTypes.db_Alpha)
            End Get
            Set(ByVal value As String)
                Hdr.Values("CardCode") = value
            End Set
        End Property

        Public Property CardName As String
            Get
                Return GetH("CardName", BoFieldTypes.db_Alpha)
            End Get
            Set(ByVal value As String)
                Hdr.Values("CardName") = value
            End Set
        End Property

        Public Property DocDate As Date
            Get
                Return GetH("DocDate", BoFieldTypes.db_Date)
            End Get
            Set(ByVal value As Date)
                Hdr.Values("DocDate") = value
            End Set
        End Property

        Public Property DocDueDate As Date
            Get
                Return GetH("DocDueDate", BoFieldTypes.db_Date)
            End Get
            Set(ByVal value As Date)
                Hdr.Values("DocDueDate") = value
            End Set
        End Property

        Public Property NumAtCard As String
            Get
                Return GetH("NumAtCard", BoFieldTypes.db_Alpha)
            End Get
            Set(ByVal value As String)
                Hdr.Values("NumAtCard") = value
            End Set
        End Property

        Public Property Comments As String
            Get
                Return GetH("Comments", BoFieldTypes.db_Alpha)
            End Get
            Set(ByVal value As String)
                Hdr.Values("Comments") = value
            End Set
        End Property

        Public Property JournalMemo As String
            Get
                Return GetH("JrnlMemo", BoFieldTypes.db_Alpha)
            End Get
            Set(ByVal value As String)
                Hdr.Values("JrnlMemo") = value
            End Set
        End Property

        Public Property BPL_IDAssignedToInvoice As Integer
            Get
                Return GetH("BPLId", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                Hdr.Values("BPLId") = value
            End Set
        End Property

        Public ReadOnly Property DocTotal As Double
            Get
                Return GetH("DocTotal", BoFieldTypes.db_Float)
            End Get
        End Property

        Public ReadOnly Property DocumentStatus As BoStatus
            Get
                Return If(CStr(GetH("DocStatus", BoFieldTypes.db_Alpha)) = "C", BoStatus.bost_Close, BoStatus.bost_Open)
            End Get
        End Property

        Public ReadOnly Property Lines As Document_Lines
            Get
                Return _Lines
            End Get
        End Property

        Public ReadOnly Property Expenses As DocumentsAdditionalExpenses
            Get
                Return _Expenses
            End Get
        End Property

        Public ReadOnly Property SpecialLines As DocumentSpecialLines
            Get
                Return _Special
            End Get
        End Property

        Public ReadOnly Property UserFields As UserFields
            Get
                Return New UserFields(_Comp, _Head, Hdr)
            End Get
        End Property

        ''' <summary>Loads the document with this DocEntry (header, lines by VisOrder, expenses, text lines).</summary>
        Public Function GetByKey(ByVal DocEntry As Integer) As Boolean
            Dim h As List(Of DocRow) = ReadRows(_Head, " WHERE ""DocEntry""=@p0", DocEntry)
            If h.Count = 0 Then
                _Comp.SetError(-2028, "No matching records found")
                Return False
            End If
            Hdr = h(0)
            ' A draft keeps in ObjType the type of document it will become.
            If _Type = BoObjectTypes.oDrafts Then _DraftObjectCode = CInt(GetH("ObjType", BoFieldTypes.db_Numeric))
            _Lines = New Document_Lines(Me, False)
            _Lines.Rows.AddRange(ReadRows(_Pref & "1", " WHERE ""DocEntry""=@p0 ORDER BY ""VisOrder""", DocEntry))
            For Each l As DocRow In _Lines.Rows
                l.Expenses = New Document_LinesAdditionalExpenses(Me, False)
                l.Expenses.Rows.AddRange(ReadRows(_Pref & "2", " WHERE ""DocEntry""=@p0 AND ""LineNum""=@p1 ORDER BY ""GroupNum""", DocEntry, l.Values("LineNum")))
            Next
            _Expenses = New DocumentsAdditionalExpenses(Me, False)
            _Expenses.Rows.AddRange(ReadRows(_Pref & "3", " WHERE ""DocEntry""=@p0 ORDER BY ""LineNum""", DocEntry))
            _Special = New DocumentSpecialLines(Me, False)
            _Special.Rows.AddRange(ReadRows(_Pref & "10", " WHERE ""DocEntry""=@p0 ORDER BY ""AftLineNum"", ""OrderNum""", DocEntry))
            Return True
        End Function

        Private Function ReadRows(ByVal table As String, ByVal where As String, ParamArray values As Object()) As List(Of DocRow)
            Return DIRowObject.ReadRows(_Comp, table, where, values)
        End Function

        Private Sub Insert(ByVal table As String, ByVal row As DocRow)
            Dim cols As List(Of KeyValuePair(Of String, String)) = _Comp.TableColumns(table)
            If cols.Count = 0 Then Throw New DIException(-1, "Table not in the company database: " & table)
            Dim names As New List(Of String), vals As New List(Of Object)
            For Each kv As KeyValuePair(Of String, Object) In row.Values
                Dim c As String = kv.Key
                If Not cols.Exists(Function(x) String.Equals(x.Key, c, StringComparison.OrdinalIgnoreCase)) Then Throw New DIException(-1, "Field " & c & " not in table " & table)
                names.Add(c)
                vals.Add(kv.Value)
            Next
            Dim ph As New List(Of String)
            For i As Integer = 0 To names.Count - 1
                ph.Add("@p" & i)
            Next
            _Comp.Execute("INSERT INTO """ & table & """ (""" & String.Join(""", """, names) & """) VALUES (" & String.Join(", ", ph) & ")", vals.ToArray)
        End Sub

        Private Shared Function Has(ByVal r As DocRow, ByVal col As String) As Boolean
            Return r.Values.ContainsKey(col) AndAlso r.Values(col) IsNot Nothing
        End Function

        Private Shared Function Num(ByVal r As DocRow, ByVal col As String) As Double
            Return If(Has(r, col), CDbl(Company.FromDb(r.Values(col), BoFieldTypes.db_Float)), 0)
        End Function

        ''' <summary>Adds the document. 0 on success (GetNewObjectKey gives its DocEntry), else an error code with
        ''' GetLastErrorDescription.</summary>
        Public Function Add() As Integer
            ' This Add writes only the document tables and the base rows it closes. It makes no
            ' stock movements, inventory postings or journal entries, unlike SAP Business One,
            ' where adding a goods receipt, delivery or invoice moves stock and posts to the
            ' journal.
            Dim own As Boolean = Not _Comp.InTransaction
            If own Then _Comp.StartTransaction()
            Try
                ' DocEntry and DocNum are each the header table's current maximum plus one, read
                ' inside the transaction. SAP Business One instead takes DocEntry from its object
                ' numbering and DocNum from the document's numbering series.
                Dim entry As Integer = CInt(_Comp.Scalar("SELECT COALESCE(MAX(""DocEntry""),0)+1 FROM """ & _Head & """"))
                Dim docNum As Integer = CInt(_Comp.Scalar("SELECT COALESCE(MAX(""DocNum""),0)+1 FROM """ & _Head & """"))
                Dim lines As List(Of DocRow) = _Lines.Rows.Where(Function(r) r.Values.Count > 0).ToList
                If lines.Count = 0 Then Throw New DIException(-5002, "The document has no lines")
                Dim total As Double = 0
                Dim bases As New List(Of KeyValuePair(Of Integer, Integer)) ' (base type, base entry) received from
                For idx As Integer = 0 To lines.Count - 1
                    Dim l As DocRow = lines(idx)
                    Dim baseRow As DocRow = Nothing
                    Dim baseT As String() = Nothing
                    If Has(l, "BaseEntry") AndAlso Has(l, "BaseType") AndAlso CInt(l.Values("BaseType")) >= 0 Then
                        baseT = TablesOf(CInt(l.Values("BaseType")))
                        If baseT Is Nothing Then Throw New DIException(-5006, "Base document type not handled: " & l.Values("BaseType").ToString)
                        Dim b As List(Of DocRow) = ReadRows(baseT(1) & "1", " WHERE ""DocEntry""=@p0 AND ""LineNum""=@p1", l.Values("BaseEntry"), If(Has(l, "BaseLine"), l.Values("BaseLine"), 0))
                        If b.Count = 0 Then Throw New DIException(-2028, "Base document line not found (" & baseT(0) & " " & l.Values("BaseEntry").ToString & ")")
                        baseRow = b(0)
                        If CStr(baseRow.Values("LineStatus")) = "C" Then Throw New DIException(-5005, "Base document line is closed (" & baseT(0) & " " & l.Values("BaseEntry").ToString & ")")
                        For Each c As String In New String() {"ItemCode", "Dscription", "Price", "WhsCode"}
                            If Not Has(l, c) AndAlso baseRow.Values.ContainsKey(c) Then l.Values(c) = baseRow.Values(c)
                        Next
                        If Not Has(l, "Quantity") Then l.Values("Quantity") = baseRow.Values("OpenQty")
                        If Not Has(Hdr, "CardCode") Then Hdr.Values("CardCode") = _Comp.Scalar("SELECT ""CardCode"" FROM """ & baseT(0) & """ WHERE ""DocEntry""=@p0", l.Values("BaseEntry"))
                        Dim left As Double = Num(baseRow, "OpenQty") - Num(l, "Quantity")
                        _Comp.Execute("UPDATE """ & baseT(1) & "1"" SET ""OpenQty""=@p0, ""LineStatus""=@p1, ""TargetType""=@p2, ""TrgetEntry""=@p3 WHERE ""DocEntry""=@p4 AND ""LineNum""=@p5",
                                      Math.Max(left, 0), If(left <= 0, "C", "O"), CInt(_Type), entry, baseRow.Values("DocEntry"), baseRow.Values("LineNum"))
                        Dim k As New KeyValuePair(Of Integer, Integer)(CInt(l.Values("BaseType")), CInt(l.Values("BaseEntry")))
                        If Not bases.Contains(k) Then bases.Add(k)
                    End If
                    l.Values("DocEntry") = entry
                    l.Values("LineNum") = idx
                    l.Values("VisOrder") = idx
                    l.Values("ObjType") = CStr(CInt(DocObjectCode))
                    l.Values("LineStatus") = "O"
                    ' A line given its item only takes the item's name as description.
                    If Not Has(l, "Dscription") AndAlso Has(l, "ItemCode") Then l.Values("Dscription") = _Comp.Scalar("SELECT ""ItemName"" FROM OITM WHERE ""ItemCode""=@p0", l.Values("ItemCode"))
                    ' A purchase quotation line given its required quantity only is quoted for that quantity.
                    If Not Has(l, "Quantity") Then l.Values("Quantity") = If(Has(l, "PQTReqQty"), l.Values("PQTReqQty"), 1)
                    l.Values("OpenQty") = l.Values("Quantity")
                    ' LineTotal defaults to Price times Quantity with no discount, tax or rounding
                    ' applied. For example, price 2.5 and quantity 4 give 10.
                    If Not Has(l, "LineTotal") Then l.Values("LineTotal") = Num(l, "Price") * Num(l, "Quantity")
                    total += Num(l, "LineTotal")
                    Dim exps As New List(Of DocRow)
                    If l.Expenses IsNot Nothing Then exps = l.Expenses.Rows.Where(Function(r) r.Values.Count > 0).ToList
                    For g As Integer = 0 To exps.Count - 1
                        Dim e As DocRow = exps(g)
                        If Has(e, "BaseGroup") AndAlso baseRow IsNot Nothing Then
                            Dim be As List(Of DocRow) = ReadRows(baseT(1) & "2", " WHERE ""DocEntry""=@p0 AND ""LineNum""=@p1 AND ""GroupNum""=@p2", baseRow.Values("DocEntry"), baseRow.Values("LineNum"), e.Values("BaseGroup"))
                            If be.Count = 0 Then Throw New DIException(-2028, "Base line expense not found")
                            If Not Has(e, "ExpnsCode") Then e.Values("ExpnsCode") = be(0).Values("ExpnsCode")
                            If Not Has(e, "LineTotal") Then e.Values("LineTotal") = be(0).Values("LineTotal")
                        End If
                        e.Values("DocEntry") = entry
                        e.Values("LineNum") = idx
                        If Not Has(e, "GroupNum") Then e.Values("GroupNum") = g
                        e.Values("ObjType") = CStr(CInt(DocObjectCode))
                        total += Num(e, "LineTotal")
                        Insert(_Pref & "2", e)
                    Next
                    Insert(_Pref & "1", l)
                Next

                Dim hexps As List(Of DocRow) = _Expenses.Rows.Where(Function(r) r.Values.Count > 0).ToList
                For i As Integer = 0 To hexps.Count - 1
                    Dim e As DocRow = hexps(i)
                    If Has(e, "BaseAbsEnt") Then
                        Dim bt As String() = TablesOf(CInt(e.Values("BaseType")))
                        If bt Is Nothing Then Throw New DIException(-5006, "Base document type not handled")
                        Dim be As List(Of DocRow) = ReadRows(bt(1) & "3", " WHERE ""DocEntry""=@p0 AND ""LineNum""=@p1", e.Values("BaseAbsEnt"), If(Has(e, "BaseLnNum"), e.Values("BaseLnNum"), 0))
                        If be.Count = 0 Then Throw New DIException(-2028, "Base expense not found")
                        If CStr(be(0).Values("Status")) = "C" Then Throw New DIException(-5005, "Base expense is closed")
                        If Not Has(e, "ExpnsCode") Then e.Values("ExpnsCode") = be(0).Values("ExpnsCode")
                        If Not Has(e, "LineTotal") Then e.Values("LineTotal") = be(0).Values("LineTotal")
                        _Comp.Execute("UPDATE """ & bt(1) & "3"" SET ""Status""='C' WHERE ""DocEntry""=@p0 AND ""LineNum""=@p1", be(0).Values("DocEntry"), be(0).Values("LineNum"))
                    End If
                    e.Values("DocEntry") = entry
                    e.Values("LineNum") = i
                    e.Values("Status") = "O"
                    e.Values("ObjType") = CStr(CInt(DocObjectCode))
                    total += Num(e, "LineTotal")
                    Insert(_Pref & "3", e)
                Next

                Dim texts As List(Of DocRow) = _Special.Rows.Where(Function(r) r.Values.Count > 0).ToList
                For i As Integer = 0 To texts.Count - 1
                    Dim t As DocRow = texts(i)
                    t.Values("DocEntry") = entry
                    t.Values("LineSeq") = i
                    t.Values("OrderNum") = i + 1
                    t.Values("ObjType") = CStr(CInt(DocObjectCode))
                    If Not Has(t, "LineType") Then t.Values("LineType") = "T"
                    If Not Has(t, "AftLineNum") Then t.Values("AftLineNum") = -1
                    Insert(_Pref & "10", t)
                Next

                For Each b As KeyValuePair(Of Integer, Integer) In bases
                    Dim bt As String() = TablesOf(b.Key)
                    _Comp.Execute("UPDATE """ & bt(0) & """ SET ""DocStatus""='C' WHERE ""DocEntry""=@p0 AND NOT EXISTS (SELECT 1 FROM """ & bt(1) & "1"" WHERE ""DocEntry""=@p0 AND ""LineStatus""<>'C')", b.Value)
                Next

                Dim card As Object = _Comp.Scalar("SELECT ""CardName"" FROM OCRD WHERE ""CardCode""=@p0", If(Has(Hdr, "CardCode"), Hdr.Values("CardCode"), ""))
                If TypeOf card Is DBNull Then Throw New DIException(-10, "Invalid BP code '" & CardCode & "'")
                If Not Has(Hdr, "CardName") Then Hdr.Values("CardName") = card
                If Not Has(Hdr, "DocDate") Then Hdr.Values("DocDate") = Today
                If Not Has(Hdr, "DocDueDate") Then Hdr.Values("DocDueDate") = Hdr.Values("DocDate")
                Hdr.Values("DocEntry") = entry
                Hdr.Values("DocNum") = docNum
                Hdr.Values("ObjType") = CStr(CInt(DocObjectCode))
                Hdr.Values("DocStatus") = "O"
                Hdr.Values("CANCELED") = "N"
                ' DocTotal here is the plain sum of line totals, line expenses and header
                ' expenses, with no tax, unlike SAP Business One, where the document total
                ' includes tax.
                Hdr.Values("DocTotal") = total
                Insert(_Head, Hdr)

                If own Then _Comp.EndTransaction(BoWfTransOpt.wf_Commit)
                _Comp.SetNewObject(entry.ToString, CStr(CInt(_Type)))
                Return _Comp.SetError(0, "")
            Catch ex As Exception
                If own AndAlso _Comp.InTransaction Then _Comp.EndTransaction(BoWfTransOpt.wf_RollBack)
                Return _Comp.SetError(If(TypeOf ex Is DIException, CType(ex, DIException).Code, -1), ex.Message)
            End Try
        End Function
    End Class

    ''' <summary>Stand-in plumbing: a DI error with its code.</summary>
    Public Class DIException
        Inherits Exception
        Public ReadOnly Code As Integer
        Public Sub New(ByVal pCode As Integer, ByVal msg As String)
            MyBase.New(msg)
            Code = pCode
        End Sub
    End Class

    Partial Public Class Document_Lines
        Inherits DocRowSet

        Friend Sub New(ByVal pDoc As Documents, ByVal withDefaultRow As Boolean)
            MyBase.New(pDoc, withDefaultRow)
        End Sub

        Friend Overrides Function NewRow() As DocRow
            Return New DocRow With {.Expenses = New Document_LinesAdditionalExpenses(Doc, True)}
        End Function

        Public ReadOnly Property LineNum As Integer
            Get
                Return If(Row.Values.ContainsKey("LineNum"), GetV("LineNum", BoFieldTypes.db_Numeric), Cur)
            End Get
        End Property

        Public Property ItemCode As String
            Get
                Return GetV("ItemCode", BoFieldTypes.db_Alpha)
            End Get
            Set(ByVal value As String)
                SetV("ItemCode", value)
            End Set
        End Property

        Public Property ItemDescription As String
            Get
                Return GetV("Dscription", BoFieldTypes.db_Alpha)
            End Get
            Set(ByVal value As String)
                SetV("Dscription", value)
            End Set
        End Property

        Public Property Quantity As Double
            Get
                Return GetV("Quantity", BoFieldTypes.db_Float)
            End Get
            Set(ByVal value As Double)
                SetV("Quantity", value)
            End Set
        End Property

        Public ReadOnly Property RemainingOpenQuantity As Double
            Get
                Return GetV("OpenQty", BoFieldTypes.db_Float)
            End Get
        End Property

        Public Property Price As Double
            Get
                Return GetV("Price", BoFieldTypes.db_Float)
            End Get
            Set(ByVal value As Double)
                SetV("Price", value)
            End Set
        End Property

        Public Property LineTotal As Double
            Get
                Return GetV("LineTotal", BoFieldTypes.db_Float)
            End Get
            Set(ByVal value As Double)
                SetV("LineTotal", value)
            End Set
        End Property

        Public Property WarehouseCode As String
            Get
                Return GetV("WhsCode", BoFieldTypes.db_Alpha)
            End Get
            Set(ByVal value As String)
                SetV("WhsCode", value)
            End Set
        End Property

        Public Property SalesPersonCode As Integer
            Get
                Return GetV("SlpCode", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                SetV("SlpCode", value)
            End Set
        End Property

        Public Property BaseEntry As Integer
            Get
                Return GetV("BaseEntry", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                SetV("BaseEntry", value)
            End Set
        End Property

        Public Property BaseLine As Integer
            Get
                Return GetV("BaseLine", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                SetV("BaseLine", value)
            End Set
        End Property

        Public Property BaseType As Integer
            Get
                Return If(Row.Values.ContainsKey("BaseType"), GetV("BaseType", BoFieldTypes.db_Numeric), -1)
            End Get
            Set(ByVal value As Integer)
                SetV("BaseType", value)
            End Set
        End Property

        Public ReadOnly Property LineStatus As BoStatus
            Get
                Return If(CStr(GetV("LineStatus", BoFieldTypes.db_Alpha)) = "C", BoStatus.bost_Close, BoStatus.bost_Open)
            End Get
        End Property

        Public ReadOnly Property Expenses As Document_LinesAdditionalExpenses
            Get
                If Row.Expenses Is Nothing Then Row.Expenses = New Document_LinesAdditionalExpenses(Doc, True)
                Return Row.Expenses
            End Get
        End Property

        Public ReadOnly Property UserFields As UserFields
            Get
                Return New UserFields(Doc.Comp, Documents.TablesOf(Doc.DocObjectCode)(1) & "1", Row)
            End Get
        End Property
    End Class

    Partial Public Class DocumentsAdditionalExpenses
        Inherits DocRowSet

        Friend Sub New(ByVal pDoc As Documents, ByVal withDefaultRow As Boolean)
            MyBase.New(pDoc, withDefaultRow)
        End Sub

        Public ReadOnly Property LineNum As Integer
            Get
                Return If(Row.Values.ContainsKey("LineNum"), GetV("LineNum", BoFieldTypes.db_Numeric), Cur)
            End Get
        End Property

        Public Property ExpenseCode As Integer
            Get
                Return GetV("ExpnsCode", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                SetV("ExpnsCode", value)
            End Set
        End Property

        Public Property LineTotal As Double
            Get
                Return GetV("LineTotal", BoFieldTypes.db_Float)
            End Get
            Set(ByVal value As Double)
                SetV("LineTotal", value)
            End Set
        End Property

        Public ReadOnly Property Status As BoStatus
            Get
                Return If(CStr(GetV("Status", BoFieldTypes.db_Alpha)) = "C", BoStatus.bost_Close, BoStatus.bost_Open)
            End Get
        End Property

        Public Property BaseDocEntry As Integer
            Get
                Return GetV("BaseAbsEnt", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                SetV("BaseAbsEnt", value)
            End Set
        End Property

        Public Property BaseDocLine As Integer
            Get
                Return GetV("BaseLnNum", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                SetV("BaseLnNum", value)
            End Set
        End Property

        Public Property BaseDocType As Integer
            Get
                Return GetV("BaseType", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                SetV("BaseType", value)
            End Set
        End Property
    End Class

    Partial Public Class Document_LinesAdditionalExpenses
        Inherits DocRowSet

        Friend Sub New(ByVal pDoc As Documents, ByVal withDefaultRow As Boolean)
            MyBase.New(pDoc, withDefaultRow)
        End Sub

        Public Property LineNumber As Integer
            Get
                Return GetV("LineNum", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                SetV("LineNum", value)
            End Set
        End Property

        Public Property GroupCode As Integer
            Get
                Return GetV("GroupNum", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                SetV("GroupNum", value)
            End Set
        End Property

        Public Property BaseGroup As Integer
            Get
                Return GetV("BaseGroup", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                SetV("BaseGroup", value)
            End Set
        End Property

        Public Property ExpenseCode As Integer
            Get
                Return GetV("ExpnsCode", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                SetV("ExpnsCode", value)
            End Set
        End Property

        Public Property LineTotal As Double
            Get
                Return GetV("LineTotal", BoFieldTypes.db_Float)
            End Get
            Set(ByVal value As Double)
                SetV("LineTotal", value)
            End Set
        End Property
    End Class

    Partial Public Class DocumentSpecialLines
        Inherits DocRowSet

        Friend Sub New(ByVal pDoc As Documents, ByVal withDefaultRow As Boolean)
            MyBase.New(pDoc, withDefaultRow)
        End Sub

        Public Property AfterLineNumber As Integer
            Get
                Return GetV("AftLineNum", BoFieldTypes.db_Numeric)
            End Get
            Set(ByVal value As Integer)
                SetV("AftLineNum", value)
            End Set
        End Property

        Public Property LineType As BoDocSpecialLineType
            Get
                Return If(CStr(GetV("LineType", BoFieldTypes.db_Alpha)) = "S", BoDocSpecialLineType.dslt_Subtotal, BoDocSpecialLineType.dslt_Text)
            End Get
            Set(ByVal value As BoDocSpecialLineType)
                SetV("LineType", If(value = BoDocSpecialLineType.dslt_Subtotal, "S", "T"))
            End Set
        End Property

        Public Property LineText As String
            Get
                Return GetV("LineText", BoFieldTypes.db_Memo)
            End Get
            Set(ByVal value As String)
                SetV("LineText", value)
            End Set
        End Property
    End Class

    ''' <summary>Stand-in for SAPbobsCOM.UserFields: the U_ fields of one document row (Fields).</summary>
    Partial Public Class UserFields
        Public ReadOnly Property Fields As Fields

        Friend Sub New(ByVal comp As Company, ByVal table As String, ByVal row As DocRow)
            Dim names As New List(Of String), kinds As New List(Of BoFieldTypes)
            For Each c As KeyValuePair(Of String, String) In comp.TableColumns(table)
                If c.Key.StartsWith("U_") Then names.Add(c.Key) : kinds.Add(Company.KindOf(c.Value, Nothing))
            Next
            Fields = New Fields(names, kinds, Function(i) Company.FromDb(If(row.Values.ContainsKey(names(i)), row.Values(names(i)), Nothing), kinds(i)), Sub(i, v) row.Values(names(i)) = v)
        End Sub
    End Class
End Namespace
