' Stand-in for the DI API (SAPbobsCOM) objects that 001_B1SolriTixBaseRefLib and 006_B1SolriTixAchatTools call
' beyond the stand-in's core: item master data (Items on OITM / ITM1), special prices (OSPP / SPP1 / SPP2),
' translations (OMLT / MLT1) and user tables (UserTables / UserTable). Written from those callers; each object
' keeps its values in a DocRow and reads and writes the SAP tables of the company file.
Namespace SAPbobsCOM

    Public Enum SourceCurrencyEnum
        scPriceList = 0
        scDocumentCurrency = 1
    End Enum

    ''' <summary>Stand-in plumbing: a DI object kept as one row of a table (plus child rows), read and written
    ''' through the company file.</summary>
    Public MustInherit Class DIRowObject
        Friend ReadOnly Comp As Company
        Friend Row As New DocRow
        Friend ReadOnly Table As String

        Friend Sub New(ByVal pComp As Company, ByVal pTable As String)
            Comp = pComp
            Table = pTable
        End Sub

        Friend Function GetV(ByVal col As String, ByVal kind As BoFieldTypes) As Object
            Return Company.FromDb(If(Row.Values.ContainsKey(col), Row.Values(col), Nothing), kind)
        End Function

        Friend Function GetYN(ByVal col As String, ByVal dflt As String) As BoYesNoEnum
            Dim v As String = CStr(GetV(col, BoFieldTypes.db_Alpha))
            Return If(If(v = "", dflt, v) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)
        End Function

        Friend Sub SetYN(ByVal col As String, ByVal v As BoYesNoEnum)
            Row.Values(col) = If(v = BoYesNoEnum.tYES, "Y", "N")
        End Sub

        Friend Shared Function ReadRows(ByVal comp As Company, ByVal table As String, ByVal where As String, ParamArray values As Object()) As List(Of DocRow)
            Dim res As New QueryResult
            res.Load(comp, "SELECT * FROM """ & table & """" & where, values)
            Dim l As New List(Of DocRow)
            For Each r As Object() In res.Rows
                Dim d As New DocRow
                For i As Integer = 0 To res.Names.Count - 1
                    d.Values(res.Names(i)) = r(i)
                Next
                l.Add(d)
            Next
            Return l
        End Function

        ''' <summary>Inserts the row, or updates it where its key columns match (keyCols given).</summary>
        Friend Shared Sub WriteRow(ByVal comp As Company, ByVal table As String, ByVal row As DocRow, ByVal keyCols As String())
            Dim cols As List(Of KeyValuePair(Of String, String)) = comp.TableColumns(table)
            If cols.Count = 0 Then Throw New DIException(-1, "Table not in the company database: " & table)
            Dim names As New List(Of String), vals As New List(Of Object)
            For Each kv As KeyValuePair(Of String, Object) In row.Values
                Dim c As String = kv.Key
                If Not cols.Exists(Function(x) String.Equals(x.Key, c, StringComparison.OrdinalIgnoreCase)) Then Throw New DIException(-1, "Field " & c & " not in table " & table)
                names.Add(c)
                vals.Add(kv.Value)
            Next
            If keyCols Is Nothing Then
                Dim ph As New List(Of String)
                For i As Integer = 0 To names.Count - 1
                    ph.Add("@p" & i)
                Next
                comp.Execute("INSERT INTO """ & table & """ (""" & String.Join(""", """, names) & """) VALUES (" & String.Join(", ", ph) & ")", vals.ToArray)
            Else
                Dim sets As New List(Of String), wh As New List(Of String)
                For i As Integer = 0 To names.Count - 1
                    sets.Add("""" & names(i) & """=@p" & i)
                Next
                For Each k As String In keyCols
                    wh.Add("""" & k & """=@p" & vals.Count)
                    vals.Add(row.Values(k))
                Next
                comp.Execute("UPDATE """ & table & """ SET " & String.Join(", ", sets) & " WHERE " & String.Join(" AND ", wh), vals.ToArray)
            End If
        End Sub

        Public ReadOnly Property UserFields As UserFields
            Get
                Return New UserFields(Comp, Table, Row)
            End Get
        End Property
    End Class

    ''' <summary>Stand-in plumbing: child rows of a DI object with a current line.</summary>
    Public Class DIRowSet
        Friend ReadOnly Rows As New List(Of DocRow)
        Friend Cur As Integer = 0

        Public ReadOnly Property Count As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public Sub SetCurrentLine(ByVal LineNum As Integer)
            If LineNum < 0 OrElse LineNum >= Rows.Count Then Throw New Runtime.InteropServices.COMException("Line " & LineNum & " out of range", -1)
            Cur = LineNum
        End Sub

        Public Sub Add()
            Rows.Add(New DocRow)
            Cur = Rows.Count - 1
        End Sub

        ''' <summary>Deletes the current line; the last one deleted, a blank line stands in its place when read.</summary>
        Public Sub Delete()
            Rows.RemoveAt(Cur)
            If Cur >= Rows.Count Then Cur = Math.Max(Rows.Count - 1, 0)
        End Sub

        Friend ReadOnly Property Row As DocRow
            Get
                If Rows.Count = 0 Then Rows.Add(New DocRow)
                Return Rows(Cur)
            End Get
        End Property

        Friend Function GetV(ByVal col As String, ByVal kind As BoFieldTypes) As Object
            Return Company.FromDb(If(Row.Values.ContainsKey(col), Row.Values(col), Nothing), kind)
        End Function
    End Class

#Region "Items"

    ''' <summary>The item properties that the reference base maps (read by reflection in 001 and 006).</summary>
    Public Interface IItems
        Property ItemCode As String
        Property ItemName As String
        Property ForeignName As String
        Property ItemsGroupCode As Integer
        Property BarCode As String
        Property Mainsupplier As String
        Property SupplierCatalogNo As String
        Property PurchaseUnit As String
        Property SalesUnit As String
        Property InventoryUOM As String
        Property SalesItem As BoYesNoEnum
        Property PurchaseItem As BoYesNoEnum
        Property InventoryItem As BoYesNoEnum
        Property Valid As BoYesNoEnum
        Property Frozen As BoYesNoEnum
    End Interface

    Public Interface IItemIntrastatExtension
        Property CommodityCode As Integer
        Property Weightofunit As Double
    End Interface

    ''' <summary>Stand-in for SAPbobsCOM.Items: one item of OITM, its prices (ITM1) and properties (QryGroupN).</summary>
    Partial Public Class Items
        Inherits DIRowObject
        Implements IItems

        Private _Prices As New Items_Prices
        Private _Intrastat As ItemIntrastatExtension
        Private _Exists As Boolean = False

        Friend Sub New(ByVal pComp As Company)
            MyBase.New(pComp, "OITM")
            _Intrastat = New ItemIntrastatExtension(Me)
            LoadPrices()
        End Sub

        Private Sub LoadPrices()
            _Prices = New Items_Prices
            For Each pl As DocRow In ReadRows(Comp, "OPLN", " ORDER BY ""ListNum""")
                Dim r As New DocRow
                r.Values("PriceList") = pl.Values("ListNum")
                For Each p As DocRow In If(_Exists, ReadRows(Comp, "ITM1", " WHERE ""ItemCode""=@p0 AND ""PriceList""=@p1", Row.Values("ItemCode"), pl.Values("ListNum")), New List(Of DocRow))
                    r.Values("Price") = p.Values("Price")
                    r.Values("Currency") = p.Values("Currency")
                Next
                _Prices.Rows.Add(r)
            Next
        End Sub

        Public Property ItemCode As String Implements IItems.ItemCode
            Get
                Return CStr(GetV("ItemCode", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("ItemCode") = value
            End Set
        End Property

        Public Property ItemName As String Implements IItems.ItemName
            Get
                Return CStr(GetV("ItemName", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("ItemName") = value
            End Set
        End Property

        Public Property ForeignName As String Implements IItems.ForeignName
            Get
                Return CStr(GetV("FrgnName", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("FrgnName") = value
            End Set
        End Property

        Public Property ItemsGroupCode As Integer Implements IItems.ItemsGroupCode
            Get
                Return CInt(GetV("ItmsGrpCod", BoFieldTypes.db_Numeric))
            End Get
            Set(ByVal value As Integer)
                Row.Values("ItmsGrpCod") = value
            End Set
        End Property

        Public Property BarCode As String Implements IItems.BarCode
            Get
                Return CStr(GetV("CodeBars", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("CodeBars") = value
            End Set
        End Property

        Public Property Mainsupplier As String Implements IItems.Mainsupplier
            Get
                Return CStr(GetV("CardCode", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("CardCode") = value
            End Set
        End Property

        Public Property SupplierCatalogNo As String Implements IItems.SupplierCatalogNo
            Get
                Return CStr(GetV("SuppCatNum", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("SuppCatNum") = value
            End Set
        End Property

        Public Property PurchaseUnit As String Implements IItems.PurchaseUnit
            Get
                Return CStr(GetV("BuyUnitMsr", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("BuyUnitMsr") = value
            End Set
        End Property

        Public Property SalesUnit As String Implements IItems.SalesUnit
            Get
                Return CStr(GetV("SalUnitMsr", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("SalUnitMsr") = value
            End Set
        End Property

        Public Property InventoryUOM As String Implements IItems.InventoryUOM
            Get
                Return CStr(GetV("InvntryUom", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("InvntryUom") = value
            End Set
        End Property

        Public Property SalesItem As BoYesNoEnum Implements IItems.SalesItem
            Get
                Return GetYN("SellItem", "Y")
            End Get
            Set(ByVal value As BoYesNoEnum)
                SetYN("SellItem", value)
            End Set
        End Property

        Public Property PurchaseItem As BoYesNoEnum Implements IItems.PurchaseItem
            Get
                Return GetYN("PrchseItem", "Y")
            End Get
            Set(ByVal value As BoYesNoEnum)
                SetYN("PrchseItem", value)
            End Set
        End Property

        Public Property InventoryItem As BoYesNoEnum Implements IItems.InventoryItem
            Get
                Return GetYN("InvntItem", "Y")
            End Get
            Set(ByVal value As BoYesNoEnum)
                SetYN("InvntItem", value)
            End Set
        End Property

        Public Property Valid As BoYesNoEnum Implements IItems.Valid
            Get
                Return GetYN("validFor", "Y")
            End Get
            Set(ByVal value As BoYesNoEnum)
                SetYN("validFor", value)
            End Set
        End Property

        Public Property Frozen As BoYesNoEnum Implements IItems.Frozen
            Get
                Return GetYN("frozenFor", "N")
            End Get
            Set(ByVal value As BoYesNoEnum)
                SetYN("frozenFor", value)
            End Set
        End Property

        ''' <summary>Item property N (1 to 64), column QryGroupN.</summary>
        Public Property Properties(ByVal Index As Integer) As BoYesNoEnum
            Get
                Return GetYN("QryGroup" & Index, "N")
            End Get
            Set(ByVal value As BoYesNoEnum)
                SetYN("QryGroup" & Index, value)
            End Set
        End Property

        Public ReadOnly Property PriceList As Items_Prices
            Get
                Return _Prices
            End Get
        End Property

        Public ReadOnly Property IntrastatExtension As ItemIntrastatExtension
            Get
                Return _Intrastat
            End Get
        End Property

        Public Function GetByKey(ByVal ItemCode As String) As Boolean
            Dim l As List(Of DocRow) = ReadRows(Comp, "OITM", " WHERE ""ItemCode""=@p0", ItemCode)
            If l.Count = 0 Then
                Comp.SetError(-2028, "No matching records found")
                Return False
            End If
            Row = l(0)
            _Exists = True
            LoadPrices()
            Return True
        End Function

        ''' <summary>Adds the item and its prices. 0 on success, else the error code (GetLastErrorDescription).</summary>
        Public Function Add() As Integer
            Return Save(False)
        End Function

        Public Function Update() As Integer
            Return Save(True)
        End Function

        Private Function Save(ByVal pUpdate As Boolean) As Integer
            Try
                If ItemCode = "" Then Throw New DIException(-10, "Item code missing")
                Dim exists As Boolean = ReadRows(Comp, "OITM", " WHERE ""ItemCode""=@p0", ItemCode).Count > 0
                If pUpdate AndAlso Not exists Then Throw New DIException(-2028, "No matching records found")
                If Not pUpdate AndAlso exists Then Throw New DIException(-10, "Item '" & ItemCode & "' already exists")
                WriteRow(Comp, "OITM", Row, If(pUpdate, New String() {"ItemCode"}, Nothing))
                For Each p As DocRow In _Prices.Rows
                    If p.Values.ContainsKey("Price") Then
                        Comp.Execute("DELETE FROM ITM1 WHERE ""ItemCode""=@p0 AND ""PriceList""=@p1", ItemCode, p.Values("PriceList"))
                        Comp.Execute("INSERT INTO ITM1 (""ItemCode"", ""PriceList"", ""Price"", ""Currency"") VALUES (@p0, @p1, @p2, @p3)", ItemCode, p.Values("PriceList"), p.Values("Price"), If(p.Values.ContainsKey("Currency"), p.Values("Currency"), Nothing))
                    End If
                Next
                _Exists = True
                Comp.SetNewObject(ItemCode, "4")
                Return Comp.SetError(0, "")
            Catch ex As Exception
                Return Comp.SetError(If(TypeOf ex Is DIException, CType(ex, DIException).Code, -1), ex.Message)
            End Try
        End Function
    End Class

    ''' <summary>Stand-in for SAPbobsCOM.Items_Prices: one line per price list (ITM1).</summary>
    Partial Public Class Items_Prices
        Inherits DIRowSet

        Public ReadOnly Property PriceList As Integer
            Get
                Return CInt(GetV("PriceList", BoFieldTypes.db_Numeric))
            End Get
        End Property

        Public Property Price As Double
            Get
                Return CDbl(GetV("Price", BoFieldTypes.db_Float))
            End Get
            Set(ByVal value As Double)
                Row.Values("Price") = value
            End Set
        End Property

        Public Property Currency As String
            Get
                Return CStr(GetV("Currency", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("Currency") = value
            End Set
        End Property
    End Class

    ''' <summary>Stand-in for SAPbobsCOM.ItemIntrastatExtension: its values are kept on the item's row.</summary>
    Partial Public Class ItemIntrastatExtension
        Implements IItemIntrastatExtension
        Private ReadOnly _Item As Items

        Friend Sub New(ByVal pItem As Items)
            _Item = pItem
        End Sub

        Public Property CommodityCode As Integer Implements IItemIntrastatExtension.CommodityCode
            Get
                Return CInt(_Item.GetV("ISCommCode", BoFieldTypes.db_Numeric))
            End Get
            Set(ByVal value As Integer)
                _Item.Row.Values("ISCommCode") = value
            End Set
        End Property

        Public Property Weightofunit As Double Implements IItemIntrastatExtension.Weightofunit
            Get
                Return CDbl(_Item.GetV("ISWeight", BoFieldTypes.db_Float))
            End Get
            Set(ByVal value As Double)
                _Item.Row.Values("ISWeight") = value
            End Set
        End Property
    End Class

#End Region

#Region "Special prices"

    ''' <summary>Stand-in for SAPbobsCOM.SpecialPrices: the special price of an item for a partner (CardCode), or for
    ''' a price list (CardCode "*" and the list number), in OSPP, with its date areas (SPP1) and their quantity
    ''' areas (SPP2).</summary>
    Partial Public Class SpecialPrices
        Inherits DIRowObject
        Private _Areas As New SpecialPricesDataAreas(True)

        Friend Sub New(ByVal pComp As Company)
            MyBase.New(pComp, "OSPP")
        End Sub

        Public Property ItemCode As String
            Get
                Return CStr(GetV("ItemCode", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("ItemCode") = value
            End Set
        End Property

        Public Property CardCode As String
            Get
                Return CStr(GetV("CardCode", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("CardCode") = value
            End Set
        End Property

        Public Property PriceListNum As Integer
            Get
                Return CInt(GetV("ListNum", BoFieldTypes.db_Numeric))
            End Get
            Set(ByVal value As Integer)
                Row.Values("ListNum") = value
            End Set
        End Property

        Public Property Price As Double
            Get
                Return CDbl(GetV("Price", BoFieldTypes.db_Float))
            End Get
            Set(ByVal value As Double)
                Row.Values("Price") = value
            End Set
        End Property

        Public Property Currency As String
            Get
                Return CStr(GetV("Currency", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("Currency") = value
            End Set
        End Property

        Public Property DiscountPercent As Double
            Get
                Return CDbl(GetV("Discount", BoFieldTypes.db_Float))
            End Get
            Set(ByVal value As Double)
                Row.Values("Discount") = value
            End Set
        End Property

        Public Property AutoUpdate As BoYesNoEnum
            Get
                Return GetYN("AutoUpdt", "N")
            End Get
            Set(ByVal value As BoYesNoEnum)
                SetYN("AutoUpdt", value)
            End Set
        End Property

        Public Property SourcePrice As SourceCurrencyEnum
            Get
                Return CType(CInt(GetV("SrcPrice", BoFieldTypes.db_Numeric)), SourceCurrencyEnum)
            End Get
            Set(ByVal value As SourceCurrencyEnum)
                Row.Values("SrcPrice") = CInt(value)
            End Set
        End Property

        Public ReadOnly Property SpecialPricesDataAreas As SpecialPricesDataAreas
            Get
                Return _Areas
            End Get
        End Property

        Public Function GetByKey(ByVal ItemCode As String, ByVal CardCode As String) As Boolean
            Dim l As List(Of DocRow) = ReadRows(Comp, "OSPP", " WHERE ""ItemCode""=@p0 AND ""CardCode""=@p1", ItemCode, CardCode)
            If l.Count = 0 Then
                Comp.SetError(-2028, "No matching records found")
                Return False
            End If
            Row = l(0)
            _Areas = New SpecialPricesDataAreas(False)
            For Each a As DocRow In ReadRows(Comp, "SPP1", " WHERE ""ItemCode""=@p0 AND ""CardCode""=@p1 ORDER BY ""LINENUM""", ItemCode, CardCode)
                _Areas.Rows.Add(a)
                Dim q As New SpecialPricesQuantityAreas(False)
                q.Rows.AddRange(ReadRows(Comp, "SPP2", " WHERE ""ItemCode""=@p0 AND ""CardCode""=@p1 AND ""SPP1LNum""=@p2 ORDER BY ""SPP2LNum""", ItemCode, CardCode, a.Values("LINENUM")))
                _Areas.Quantities(a) = q
            Next
            Return True
        End Function

        ''' <summary>The special price of the item for price list ListNum (partner code "*ListNum").</summary>
        Public Function GetByKeyDiscounts(ByVal ItemCode As String, ByVal ListNum As Integer) As Boolean
            Return GetByKey(ItemCode, "*" & ListNum.ToString)
        End Function

        Public Function Add() As Integer
            Try
                If ItemCode = "" OrElse CardCode = "" Then Throw New DIException(-10, "Item or partner missing")
                If ReadRows(Comp, "OSPP", " WHERE ""ItemCode""=@p0 AND ""CardCode""=@p1", ItemCode, CardCode).Count > 0 Then Throw New DIException(-10, "Special price already exists")
                WriteRow(Comp, "OSPP", Row, Nothing)
                Dim n As Integer = 0
                For Each a As DocRow In _Areas.Rows.Where(Function(r) r.Values.Count > 0).ToList
                    a.Values("ItemCode") = ItemCode
                    a.Values("CardCode") = CardCode
                    a.Values("LINENUM") = n
                    WriteRow(Comp, "SPP1", a, Nothing)
                    If _Areas.Quantities.ContainsKey(a) Then
                        Dim m As Integer = 0
                        For Each q As DocRow In _Areas.Quantities(a).Rows.Where(Function(r) r.Values.Count > 0).ToList
                            q.Values("ItemCode") = ItemCode
                            q.Values("CardCode") = CardCode
                            q.Values("SPP1LNum") = n
                            q.Values("SPP2LNum") = m
                            WriteRow(Comp, "SPP2", q, Nothing)
                            m += 1
                        Next
                    End If
                    n += 1
                Next
                Comp.SetNewObject(ItemCode & vbTab & CardCode, "7")
                Return Comp.SetError(0, "")
            Catch ex As Exception
                Return Comp.SetError(If(TypeOf ex Is DIException, CType(ex, DIException).Code, -1), ex.Message)
            End Try
        End Function

        Public Function Remove() As Integer
            Try
                For Each t As String In New String() {"SPP2", "SPP1", "OSPP"}
                    Comp.Execute("DELETE FROM " & t & " WHERE ""ItemCode""=@p0 AND ""CardCode""=@p1", ItemCode, CardCode)
                Next
                Return Comp.SetError(0, "")
            Catch ex As Exception
                Return Comp.SetError(-1, ex.Message)
            End Try
        End Function
    End Class

    ''' <summary>Stand-in for SAPbobsCOM.SpecialPricesDataAreas: the date areas (SPP1) of a special price.</summary>
    Partial Public Class SpecialPricesDataAreas
        Inherits DIRowSet
        Friend ReadOnly Quantities As New Dictionary(Of DocRow, SpecialPricesQuantityAreas)

        Friend Sub New(ByVal withDefaultRow As Boolean)
            If withDefaultRow Then Rows.Add(New DocRow)
        End Sub

        Public Property DateFrom As Date
            Get
                Return CDate(GetV("FromDate", BoFieldTypes.db_Date))
            End Get
            Set(ByVal value As Date)
                Row.Values("FromDate") = value
            End Set
        End Property

        Public Property Dateto As Date
            Get
                Return CDate(GetV("ToDate", BoFieldTypes.db_Date))
            End Get
            Set(ByVal value As Date)
                Row.Values("ToDate") = value
            End Set
        End Property

        Public Property PriceListNo As Integer
            Get
                Return CInt(GetV("ListNum", BoFieldTypes.db_Numeric))
            End Get
            Set(ByVal value As Integer)
                Row.Values("ListNum") = value
            End Set
        End Property

        Public Property SpecialPrice As Double
            Get
                Return CDbl(GetV("Price", BoFieldTypes.db_Float))
            End Get
            Set(ByVal value As Double)
                Row.Values("Price") = value
            End Set
        End Property

        Public Property PriceCurrency As String
            Get
                Return CStr(GetV("Currency", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("Currency") = value
            End Set
        End Property

        Public Property Discount As Double
            Get
                Return CDbl(GetV("Discount", BoFieldTypes.db_Float))
            End Get
            Set(ByVal value As Double)
                Row.Values("Discount") = value
            End Set
        End Property

        Public Property AutoUpdate As BoYesNoEnum
            Get
                Return If(CStr(GetV("AutoUpdt", BoFieldTypes.db_Alpha)) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            End Get
            Set(ByVal value As BoYesNoEnum)
                Row.Values("AutoUpdt") = If(value = BoYesNoEnum.tYES, "Y", "N")
            End Set
        End Property

        Public ReadOnly Property SpecialPricesQuantityAreas As SpecialPricesQuantityAreas
            Get
                If Not Quantities.ContainsKey(Row) Then Quantities(Row) = New SpecialPricesQuantityAreas(True)
                Return Quantities(Row)
            End Get
        End Property
    End Class

    ''' <summary>Stand-in for SAPbobsCOM.SpecialPricesQuantityAreas: the quantity areas (SPP2) of a date area.</summary>
    Partial Public Class SpecialPricesQuantityAreas
        Inherits DIRowSet

        Friend Sub New(ByVal withDefaultRow As Boolean)
            If withDefaultRow Then Rows.Add(New DocRow)
        End Sub

        Public Property Quantity As Double
            Get
                Return CDbl(GetV("Amount", BoFieldTypes.db_Float))
            End Get
            Set(ByVal value As Double)
                Row.Values("Amount") = value
            End Set
        End Property

        Public Property SpecialPrice As Double
            Get
                Return CDbl(GetV("Price", BoFieldTypes.db_Float))
            End Get
            Set(ByVal value As Double)
                Row.Values("Price") = value
            End Set
        End Property

        Public Property PriceCurrency As String
            Get
                Return CStr(GetV("Currency", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("Currency") = value
            End Set
        End Property

        Public Property Discountin As Double
            Get
                Return CDbl(GetV("Discount", BoFieldTypes.db_Float))
            End Get
            Set(ByVal value As Double)
                Row.Values("Discount") = value
            End Set
        End Property
    End Class

#End Region

#Region "Translations"

    ''' <summary>Stand-in for SAPbobsCOM.MultiLanguageTranslations: the translations (MLT1) of one field of one
    ''' record (OMLT: TableName, FieldAlias, PK).</summary>
    Partial Public Class MultiLanguageTranslations
        Inherits DIRowObject
        Private _Lines As New TranslationsInUserLanguages(True)

        Friend Sub New(ByVal pComp As Company)
            MyBase.New(pComp, "OMLT")
        End Sub

        Public Property TableName As String
            Get
                Return CStr(GetV("TableName", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("TableName") = value
            End Set
        End Property

        Public Property FieldAlias As String
            Get
                Return CStr(GetV("FieldAlias", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("FieldAlias") = value
            End Set
        End Property

        Public Property PrimaryKeyofobject As String
            Get
                Return CStr(GetV("PK", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("PK") = value
            End Set
        End Property

        Public ReadOnly Property TranslationsInUserLanguages As TranslationsInUserLanguages
            Get
                Return _Lines
            End Get
        End Property

        Public Function GetByKey(ByVal TranEntry As Integer) As Boolean
            Dim l As List(Of DocRow) = ReadRows(Comp, "OMLT", " WHERE ""TranEntry""=@p0", TranEntry)
            If l.Count = 0 Then
                Comp.SetError(-2028, "No matching records found")
                Return False
            End If
            Row = l(0)
            _Lines = New TranslationsInUserLanguages(False)
            _Lines.Rows.AddRange(ReadRows(Comp, "MLT1", " WHERE ""TranEntry""=@p0", TranEntry))
            Return True
        End Function

        Public Function Add() As Integer
            Try
                Row.Values("TranEntry") = CInt(Comp.Scalar("SELECT COALESCE(MAX(""TranEntry""),0)+1 FROM OMLT"))
                WriteRow(Comp, "OMLT", Row, Nothing)
                WriteLines()
                Comp.SetNewObject(Row.Values("TranEntry").ToString, "231")
                Return Comp.SetError(0, "")
            Catch ex As Exception
                Return Comp.SetError(If(TypeOf ex Is DIException, CType(ex, DIException).Code, -1), ex.Message)
            End Try
        End Function

        Public Function Update() As Integer
            Try
                WriteRow(Comp, "OMLT", Row, New String() {"TranEntry"})
                Comp.Execute("DELETE FROM MLT1 WHERE ""TranEntry""=@p0", Row.Values("TranEntry"))
                WriteLines()
                Return Comp.SetError(0, "")
            Catch ex As Exception
                Return Comp.SetError(If(TypeOf ex Is DIException, CType(ex, DIException).Code, -1), ex.Message)
            End Try
        End Function

        Public Function Remove() As Integer
            Try
                Comp.Execute("DELETE FROM MLT1 WHERE ""TranEntry""=@p0", Row.Values("TranEntry"))
                Comp.Execute("DELETE FROM OMLT WHERE ""TranEntry""=@p0", Row.Values("TranEntry"))
                Return Comp.SetError(0, "")
            Catch ex As Exception
                Return Comp.SetError(-1, ex.Message)
            End Try
        End Function

        Private Sub WriteLines()
            For Each t As DocRow In _Lines.Rows.Where(Function(r) r.Values.Count > 0).ToList
                t.Values("TranEntry") = Row.Values("TranEntry")
                WriteRow(Comp, "MLT1", t, Nothing)
            Next
        End Sub
    End Class

    ''' <summary>Stand-in for SAPbobsCOM.TranslationsInUserLanguages: one line per language (MLT1).</summary>
    Partial Public Class TranslationsInUserLanguages
        Inherits DIRowSet

        Friend Sub New(ByVal withDefaultRow As Boolean)
            If withDefaultRow Then Rows.Add(New DocRow)
        End Sub

        Public Property LanguageCodeOfUserLanguage As Integer
            Get
                Return CInt(GetV("LangCode", BoFieldTypes.db_Numeric))
            End Get
            Set(ByVal value As Integer)
                Row.Values("LangCode") = value
            End Set
        End Property

        Public Property Translationscontent As String
            Get
                Return CStr(GetV("Trans", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Row.Values("Trans") = value
            End Set
        End Property
    End Class

#End Region

#Region "Bridge, fields, user tables"

    Partial Public Class SBObob
        ''' <summary>A date text in the user's format (or yyyyMMdd) as a one-row recordset holding the date.</summary>
        Public Function Format_StringToDate(ByVal DateString As String) As Recordset
            Dim d As Date
            If Not Date.TryParse(DateString, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, d) AndAlso
               Not Date.TryParseExact(DateString, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
                Throw New Runtime.InteropServices.COMException("Invalid date: " & DateString, -1)
            End If
            Dim rs As New Recordset(Comp)
            rs.DoQuery("SELECT @p0 AS ""Date""", d)
            Return rs
        End Function

        ''' <summary>The value stored in the database for an enumeration value (BoYesNoEnum: Y / N; others: the number).</summary>
        Public Function ConvertEnumValueToValidValue(ByVal EnumTypeName As String, ByVal EnumValue As Integer) As String
            If EnumTypeName = "BoYesNoEnum" Then Return If(EnumValue = BoYesNoEnum.tYES, "Y", "N")
            Return EnumValue.ToString
        End Function

        ''' <summary>The enumeration value of a value stored in the database (the reverse of ConvertEnumValueToValidValue).</summary>
        Public Function ConvertValidValueToEnumValue(ByVal EnumTypeName As String, ByVal ValidValue As String) As Integer
            If EnumTypeName = "BoYesNoEnum" Then Return If(ValidValue = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            Return CInt(ValidValue)
        End Function
    End Class

    Partial Public Class Fields
        Implements IEnumerable

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim l As New List(Of Field)
            For i As Integer = 0 To Count - 1
                l.Add(Item(i))
            Next
            Return l.GetEnumerator
        End Function
    End Class

    Partial Public Class Field
        ''' <summary>True when the field holds no value (the DI API hands NULL as 0, 0.0, 1899-12-30 or "").</summary>
        Public Function IsNull() As Boolean
            Return Object.Equals(Value, Company.FromDb(Nothing, Type))
        End Function
    End Class

    Partial Public Class Company
        Public ReadOnly Property UserTables As UserTables
            Get
                Return New UserTables(Me)
            End Get
        End Property
    End Class

    ''' <summary>Stand-in for SAPbobsCOM.UserTables: the user tables of the company by name (without "@").</summary>
    Partial Public Class UserTables
        Private ReadOnly _Comp As Company

        Friend Sub New(ByVal pComp As Company)
            _Comp = pComp
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As UserTable
            Get
                Return New UserTable(_Comp, CStr(Index))
            End Get
        End Property
    End Class

    ''' <summary>Stand-in for SAPbobsCOM.UserTable: one row of a user table "@NAME" and its U_ fields.</summary>
    Partial Public Class UserTable
        Inherits DIRowObject

        Friend Sub New(ByVal pComp As Company, ByVal pName As String)
            MyBase.New(pComp, "@" & pName)
            If pComp.TableColumns(Table).Count = 0 Then Throw New Runtime.InteropServices.COMException("User table not found: " & pName, -1)
        End Sub
    End Class

#End Region

#Region "Documents"

    Partial Public Class Documents
        Private ReadOnly _Browser As New DocumentsBrowser(Me)

        Private Function HdrV(ByVal col As String, ByVal kind As BoFieldTypes) As Object
            Return Company.FromDb(If(Hdr.Values.ContainsKey(col), Hdr.Values(col), Nothing), kind)
        End Function

        ''' <summary>The object type as text ("22", "540000006"...).</summary>
        Public ReadOnly Property DocObjectCodeEx As String
            Get
                Return CInt(DocObjectCode).ToString
            End Get
        End Property

        Public Property GroupSeries As Integer
            Get
                Return CInt(HdrV("GroupNum", BoFieldTypes.db_Numeric))
            End Get
            Set(ByVal value As Integer)
                Hdr.Values("GroupNum") = value
            End Set
        End Property

        Public Property GroupNumber As Integer
            Get
                Return CInt(HdrV("GroupNum", BoFieldTypes.db_Numeric))
            End Get
            Set(ByVal value As Integer)
                Hdr.Values("GroupNum") = value
            End Set
        End Property

        Public Property DocCurrency As String
            Get
                Return CStr(HdrV("DocCur", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Hdr.Values("DocCur") = value
            End Set
        End Property

        Public Property DocRate As Double
            Get
                Dim r As Double = CDbl(HdrV("DocRate", BoFieldTypes.db_Float))
                Return If(r = 0, 1, r)
            End Get
            Set(ByVal value As Double)
                Hdr.Values("DocRate") = value
            End Set
        End Property

        Public Property Address2 As String
            Get
                Return CStr(HdrV("Address2", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                Hdr.Values("Address2") = value
            End Set
        End Property

        Public Property SalesPersonCode As Integer
            Get
                Return CInt(HdrV("SlpCode", BoFieldTypes.db_Numeric))
            End Get
            Set(ByVal value As Integer)
                Hdr.Values("SlpCode") = value
            End Set
        End Property

        Public Property DocumentsOwner As Integer
            Get
                Return CInt(HdrV("OwnerCode", BoFieldTypes.db_Numeric))
            End Get
            Set(ByVal value As Integer)
                Hdr.Values("OwnerCode") = value
            End Set
        End Property

        Public Property RequriedDate As Date
            Get
                Return CDate(HdrV("ReqDate", BoFieldTypes.db_Date))
            End Get
            Set(ByVal value As Date)
                Hdr.Values("ReqDate") = value
            End Set
        End Property

        Public ReadOnly Property Browser As DocumentsBrowser
            Get
                Return _Browser
            End Get
        End Property

        ''' <summary>The document as DI XML: BOM/BO with AdmInfo/Object, then one element per table (header, lines)
        ''' holding a row per record, a field per column.</summary>
        Public Function GetAsXML() As String
            Dim x As New Xml.XmlDocument
            Dim bo As Xml.XmlElement = x.AppendChild(x.CreateElement("BOM")).AppendChild(x.CreateElement("BO"))
            bo.AppendChild(x.CreateElement("AdmInfo")).AppendChild(x.CreateElement("Object")).InnerText = CStr(CInt(_Type))
            AppendRows(bo.AppendChild(x.CreateElement("Documents")), New List(Of DocRow) From {Hdr})
            AppendRows(bo.AppendChild(x.CreateElement("Document_Lines")), _Lines.Rows)
            ' Each line's tax total, read-only: given here, not taken back by ReadXml.
            For Each row As Xml.XmlNode In bo.SelectNodes("Document_Lines/row")
                row.AppendChild(x.CreateElement("TaxTotal")).InnerText = If(row.SelectSingleNode("VatSum")?.InnerText, "0")
            Next
            Return x.OuterXml
        End Function

        Private Shared Sub AppendRows(ByVal pTable As Xml.XmlNode, ByVal pRows As List(Of DocRow))
            For Each r As DocRow In pRows
                Dim row As Xml.XmlNode = pTable.AppendChild(pTable.OwnerDocument.CreateElement("row"))
                For Each kv As KeyValuePair(Of String, Object) In r.Values
                    If kv.Value Is Nothing OrElse TypeOf kv.Value Is DBNull Then Continue For
                    row.AppendChild(pTable.OwnerDocument.CreateElement(kv.Key)).InnerText = If(TypeOf kv.Value Is Date, CDate(kv.Value).ToString("yyyyMMdd"), Convert.ToString(kv.Value, Globalization.CultureInfo.InvariantCulture))
                Next
            Next
        End Sub

        ''' <summary>Loads the document from DI XML written by GetAsXML.</summary>
        Friend Sub ReadXml(ByVal pXml As String)
            Dim x As New Xml.XmlDocument
            x.LoadXml(pXml)
            Hdr = New DocRow
            For Each f As Xml.XmlNode In x.SelectNodes("/BOM/BO/Documents/row/*")
                Hdr.Values(f.Name) = f.InnerText
            Next
            _Lines = New Document_Lines(Me, False)
            For Each row As Xml.XmlNode In x.SelectNodes("/BOM/BO/Document_Lines/row")
                Dim l As DocRow = _Lines.NewRow
                For Each f As Xml.XmlNode In row.ChildNodes
                    If f.Name <> "TaxTotal" Then l.Values(f.Name) = f.InnerText
                Next
                _Lines.Rows.Add(l)
            Next
            If _Lines.Rows.Count = 0 Then _Lines.Rows.Add(_Lines.NewRow)
        End Sub
    End Class

    Partial Public Class DocumentsBrowser
        Private ReadOnly _Doc As Documents

        Friend Sub New(ByVal pDoc As Documents)
            _Doc = pDoc
        End Sub

        ''' <summary>
        ''' Index is ignored in this stub, which always loads the first Documents and Document_Lines
        ''' found in the XML, unlike the DI API, where Index picks which business object of the XML
        ''' string is read.
        ''' </summary>
        Public Sub ReadXml(ByVal XmlString As String, ByVal Index As Integer)
            _Doc.ReadXml(XmlString)
        End Sub
    End Class

    Partial Public Class Document_Lines
        Private Function LineV(ByVal col As String, ByVal kind As BoFieldTypes) As Object
            Return GetV(col, kind)
        End Function

        Public Sub Delete()
            Rows.RemoveAt(Cur)
            If Cur >= Rows.Count Then Cur = Math.Max(Rows.Count - 1, 0)
        End Sub

        Public Property UnitPrice As Double
            Get
                Return CDbl(LineV("PriceBefDi", BoFieldTypes.db_Float))
            End Get
            Set(ByVal value As Double)
                SetV("PriceBefDi", value)
                SetV("Price", value)
            End Set
        End Property

        Public Property GrossBuyPrice As Double
            Get
                Return CDbl(LineV("GrossBuyPr", BoFieldTypes.db_Float))
            End Get
            Set(ByVal value As Double)
                SetV("GrossBuyPr", value)
            End Set
        End Property

        Public Property Currency As String
            Get
                Return CStr(LineV("Currency", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                SetV("Currency", value)
            End Set
        End Property

        Public Property UnitsOfMeasurment As Double
            Get
                Dim v As Double = CDbl(LineV("NumPerMsr", BoFieldTypes.db_Float))
                Return If(v = 0, 1, v)
            End Get
            Set(ByVal value As Double)
                SetV("NumPerMsr", value)
            End Set
        End Property

        Public Property UoMEntry As Integer
            Get
                Return CInt(LineV("UomEntry", BoFieldTypes.db_Numeric))
            End Get
            Set(ByVal value As Integer)
                SetV("UomEntry", value)
            End Set
        End Property

        Public Property MeasureUnit As String
            Get
                Return CStr(LineV("unitMsr", BoFieldTypes.db_Alpha))
            End Get
            Set(ByVal value As String)
                SetV("unitMsr", value)
            End Set
        End Property

        Public Property UseBaseUnits As BoYesNoEnum
            Get
                Return If(CStr(LineV("UseBaseUn", BoFieldTypes.db_Alpha)) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            End Get
            Set(ByVal value As BoYesNoEnum)
                SetV("UseBaseUn", If(value = BoYesNoEnum.tYES, "Y", "N"))
            End Set
        End Property

        Public Property RequiredQuantity As Double
            Get
                Return CDbl(LineV("PQTReqQty", BoFieldTypes.db_Float))
            End Get
            Set(ByVal value As Double)
                SetV("PQTReqQty", value)
            End Set
        End Property

        Public Property InventoryQuantity As Double
            Get
                Return CDbl(LineV("InvQty", BoFieldTypes.db_Float))
            End Get
            Set(ByVal value As Double)
                SetV("InvQty", value)
            End Set
        End Property

        Public Property ShipDate As Date
            Get
                Return CDate(LineV("ShipDate", BoFieldTypes.db_Date))
            End Get
            Set(ByVal value As Date)
                SetV("ShipDate", value)
            End Set
        End Property

        Public ReadOnly Property LineType As BoDocLineType
            Get
                Return If(CStr(LineV("LineType", BoFieldTypes.db_Alpha)) = "A", BoDocLineType.dlt_Alternative, BoDocLineType.dlt_Regular)
            End Get
        End Property
    End Class

    Partial Public Class Company
        ''' <summary>
        ''' In this stub the value is only stored: GetAsXML writes the same layout whatever it
        ''' holds, unlike the DI API, where this setting shapes the XML that GetAsXML exports.
        ''' </summary>
        Public Property XmlExportType As BoXmlExportTypes
        Public Property XMLAsString As Boolean = True

    End Class

    Partial Public Class SBObob
        ''' <summary>A date as the user's date text, in a one-row recordset.</summary>
        Public Function Format_DateToString(ByVal [Date] As Date) As Recordset
            Dim rs As New Recordset(Comp)
            rs.DoQuery("SELECT @p0 AS ""Date""", [Date].ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
            Return rs
        End Function

        ''' <summary>The system currency, in a one-row recordset.</summary>
        Public Function GetSystemCurrency() As Recordset
            Dim rs As New Recordset(Comp)
            rs.DoQuery("SELECT ""SysCurrncy"" FROM OADM")
            Return rs
        End Function

        ''' <summary>The columns of a table: one row per column (FieldName, FieldDesc, FieldType as BoFieldTypes).</summary>
        Public Function GetTableFieldList(ByVal TableName As String) As Recordset
            Dim rs As New Recordset(Comp)
            rs.DoQuery("SELECT name AS ""FieldName"", name AS ""FieldDesc"", CASE WHEN UPPER(type) LIKE '%INT%' THEN 2 WHEN UPPER(type) LIKE 'NUM%' OR UPPER(type) LIKE '%REAL%' OR UPPER(type) LIKE '%FLOA%' OR UPPER(type) LIKE '%DOUB%' THEN 4 WHEN UPPER(type) LIKE '%DATE%' THEN 3 WHEN UPPER(type) LIKE '%CLOB%' THEN 1 ELSE 0 END AS ""FieldType"" FROM pragma_table_info(@p0) ORDER BY cid", TableName)
            Return rs
        End Function
    End Class

#End Region

End Namespace
