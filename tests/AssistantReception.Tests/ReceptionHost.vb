Imports System.IO
Imports System.Threading

''' <summary>
''' Does the host's part for the tests of 005: a company file with two suppliers and their open purchase orders,
''' the stand-in client started on it, and the add-on started from its own Sub Main as the client starts it.
''' Supplier F0001: order 1 (A100 40 x 1.2, A200 5 x 38, a transport expense of 25, a text line after its first
''' line), order 2 (A300 2000 x 0.05). Supplier F0002: order 3 (A100 12), older.
''' </summary>
Friend Class ReceptionHost
    Implements IDisposable

    Public ReadOnly File As String = Path.Combine(Path.GetTempPath(), "AssReception_" & Guid.NewGuid.ToString("N") & ".sqlite")
    Public ReadOnly App As SAPbouiCOM.Application
    Private ReadOnly _AddOn As Thread
    Private ReadOnly _Comp As New SAPbobsCOM.Company

    Public Sub New(Optional ByVal pReport As String = Nothing)
        _Comp.CompanyDB = File
        If _Comp.Connect() <> 0 Then Throw New Exception(_Comp.GetLastErrorDescription)
        Exec("INSERT INTO OCRG (""GroupCode"", ""GroupName"", ""GroupType"") VALUES (@p0, @p1, @p2)", 101, "Négoce", "S")
        Exec("INSERT INTO OCRD (""CardCode"", ""CardName"", ""CardType"", ""GroupCode"") VALUES (@p0, @p1, @p2, @p3)", "F0001", "Vins du Sud", "S", 101)
        Exec("INSERT INTO OCRD (""CardCode"", ""CardName"", ""CardType"") VALUES (@p0, @p1, @p2)", "F0002", "Verrerie Nord", "S")
        Exec("INSERT INTO OEXD (""ExpnsCode"", ""ExpnsName"") VALUES (@p0, @p1)", 1, "Transport")
        ' A user field on the order and receipt headers and lines, which the receipt takes from the order.
        For Each t As String In {"OPOR", "OPDN", "POR1", "PDN1"}
            Dim uf As SAPbobsCOM.UserFieldsMD = _Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uf.TableName = t : uf.Name = If(t.StartsWith("O"), "Transp", "Lot") : uf.Description = uf.Name : uf.EditSize = 20
            If uf.Add() <> 0 Then Throw New Exception(_Comp.GetLastErrorDescription)
        Next
        AddOrder("F0001", Today.AddDays(-10), {"A100", "A200"}, {40, 5}, {1.2, 38}, True)
        AddOrder("F0001", Today.AddDays(-3), {"A300"}, {2000}, {0.05}, False)
        AddOrder("F0002", Today.AddDays(-30), {"A100"}, {12}, {1.1}, False)

        App = SAPbouiCOM.Application.Start(File)
        _AddOn = New Thread(Sub() B1_SolriTix_AssistantReception.modMain.Main(New String() {File}))
        _AddOn.Start()
        Dim deadline As Date = Now.AddSeconds(30)
        While Not App.Menus.Exists(B1_SolriTix_AssistantReception.modMain.MenuUID)
            If Not _AddOn.IsAlive OrElse Now > deadline Then Throw New Exception("The add-on did not add its menu")
            Thread.Sleep(20)
        End While
        If pReport IsNot Nothing Then Exec("INSERT INTO ""@MG2S_DVTC_ASR_PRM"" (""Code"", ""Name"", ""U_RptFile"") VALUES (@p0, @p0, @p1)", "1", pReport)
    End Sub

    Private Sub AddOrder(ByVal card As String, ByVal d As Date, ByVal items As String(), ByVal qty As Double(), ByVal price As Double(), ByVal withExtras As Boolean)
        Dim po As SAPbobsCOM.Documents = _Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseOrders)
        po.CardCode = card : po.DocDate = d
        For i As Integer = 0 To items.Length - 1
            If i > 0 Then po.Lines.Add()
            po.Lines.ItemCode = items(i) : po.Lines.Quantity = qty(i) : po.Lines.Price = price(i)
        Next
        If withExtras Then
            po.UserFields.Fields.Item("U_Transp").Value = "Geodis"
            po.Lines.UserFields.Fields.Item("U_Lot").Value = "L-77"
            po.Expenses.ExpenseCode = 1 : po.Expenses.LineTotal = 25
            po.SpecialLines.AfterLineNumber = 0 : po.SpecialLines.LineText = "Sur palette filmée"
        End If
        If po.Add() <> 0 Then Throw New Exception(_Comp.GetLastErrorDescription)
    End Sub

    Public Sub Exec(ByVal sql As String, ParamArray values As Object())
        Dim rs As SAPbobsCOM.Recordset = _Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(sql, values)
    End Sub

    ''' <summary>The rows of a query on the company file, as the DI API gives the values.</summary>
    Public Function Rows(ByVal sql As String, ParamArray values As Object()) As List(Of Object())
        Dim rs As SAPbobsCOM.Recordset = _Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(sql, values)
        Dim l As New List(Of Object())
        While Not rs.EoF
            Dim r(rs.Fields.Count - 1) As Object
            For i As Integer = 0 To r.Length - 1
                r(i) = rs.Fields.Item(i).Value
            Next
            l.Add(r)
            rs.MoveNext()
        End While
        Return l
    End Function

    ''' <summary>A person opens the assistant from its menu entry.</summary>
    Public Function OpenAssistant() As SAPbouiCOM.Form
        App.ActivateMenuItem(B1_SolriTix_AssistantReception.modMain.MenuUID)
        Return App.Forms.ActiveForm
    End Function

    Public Shared Function Grid(ByVal f As SAPbouiCOM.Form, ByVal uid As String) As SAPbouiCOM.Grid
        Return f.Items.Item(uid).Specific
    End Function

    ''' <summary>A person picks supplier F0001, then every order shown, up to the lines of pane 3.</summary>
    Public Shared Sub ToLines(ByVal f As SAPbouiCOM.Form)
        Dim gBP As SAPbouiCOM.Grid = Grid(f, "gBP")
        For r As Integer = 0 To gBP.Rows.Count - 1
            If gBP.DataTable.GetValue("Code fournisseur", r) = "F0001" Then gBP.ClickCell(r, "Nom fournisseur")
        Next
        f.Items.Item("bSuivant").Click()
        Dim gCmdes As SAPbouiCOM.Grid = Grid(f, "gCmdes")
        For r As Integer = 0 To gCmdes.Rows.Count - 1
            gCmdes.ClickCell(r, "Num. cmde")
        Next
        f.Items.Item("bSuivant").Click()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.ShutDown()
        _AddOn.Join()
        _Comp.Disconnect()
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        IO.File.Delete(File)
    End Sub
End Class
