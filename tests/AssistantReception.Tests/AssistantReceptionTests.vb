Imports System.Windows.Forms
Imports Xunit

' The add-on keeps its client and connections in shared fields: the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets its own ReceptionHost: a fresh company file, the client and the add-on's thread.
''' The Using blocks dispose the host, which shuts the client down and joins the add-on before the
''' next test starts.
''' </summary>
Public Class AssistantReceptionTests

    ''' <summary>Jobs 9 and 10: the add-on's start installs its tables and menu; the assistant, from the menu to
    ''' Terminer, writes the log rows and adds one goods receipt from the chosen order lines and quantities
    ''' (user fields, expense and text line carried, orders received), then previews the reports of @MG2S_DVTC_ASR_PRM.</summary>
    <Fact>
    Public Sub Reception_FromMenuToTerminer_AddsTheGoodsReceiptAndPreviewsTheReports()
        Dim rpt As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(rpt, "[Parameters]" & vbLf & "DocKey@=" & vbLf & "ObjectId@=" & vbLf & "[Body]" & vbLf & "Réception {DocKey@} objet {ObjectId@}" & vbLf)
        Using host As New ReceptionHost(rpt)
            ' One row for each of the add-on's tables under this prefix; the assertions read _ENT,
            ' _LIG and _PRM.
            Assert.Equal(3, host.Rows("SELECT * FROM OUTB WHERE ""TableName"" LIKE 'MG2S_DVTC_ASR_%'").Count)
            Assert.Equal(New Object() {"@MG2S_DVTC_ASR_LIG", "Quantity", "N"}, host.Rows("SELECT ""TableID"", ""AliasID"", 'N' FROM CUFD WHERE ""AliasID""='Quantity'")(0))
            Assert.Equal("Assistant de réception", host.App.Menus.Item("2304").SubMenus.Item(0).String)

            Dim f As SAPbouiCOM.Form = host.OpenAssistant()
            ReceptionHost.ToLines(f)
            Dim dt As SAPbouiCOM.DataTable = ReceptionHost.Grid(f, "gLignes").DataTable
            Assert.Equal(3, dt.Rows.Count)
            dt.SetValue("Livré", 0, 30)
            f.Items.Item("bSuivant").Click()
            Dim day As New Date(2026, 11, 30)
            CType(f.Items.Item("tDocDate").Specific, SAPbouiCOM.EditText).Value = day.ToString("d")

            Dim preview As String = Nothing
            ' The watcher starts before the click so it can close the preview window while
            ' Terminer runs. Join makes the preview text available before the asserts read it.
            Dim watcher As New Threading.Thread(Sub() preview = CloseWindow())
            watcher.Start()
            f.Items.Item("bTerminer").Click()
            watcher.Join()

            Dim head As Object() = host.Rows("SELECT ""DocEntry"", ""CardCode"", ""DocDate"", ""DocTotal"" FROM OPDN").Single
            ' DocTotal = 30 × 1.2 + 5 × 38 + 2000 × 0.05 + 25 = 36 + 190 + 100 + 25 = 351, the
            ' three received lines plus order 1's transport expense.
            Assert.Equal(New Object() {1, "F0001", day, 30 * 1.2 + 5 * 38 + 2000 * 0.05 + 25}, head)
            Assert.Equal(New List(Of Object()) From {
                            New Object() {"A100", 30.0, 22, 1, 0},
                            New Object() {"A200", 5.0, 22, 1, 1},
                            New Object() {"A300", 2000.0, 22, 2, 0}},
                         host.Rows("SELECT ""ItemCode"", ""Quantity"", ""BaseType"", ""BaseEntry"", ""BaseLine"" FROM PDN1 ORDER BY ""VisOrder"""))
            Assert.Equal("Geodis", host.Rows("SELECT ""U_Transp"" FROM OPDN").Single()(0))
            ' AddOrder sets U_Lot after its line loop, so only order 1's last line (A200) carries
            ' L-77; here that is the receipt's second line.
            Assert.Equal(New Object() {"", "L-77", ""}, host.Rows("SELECT ""U_Lot"" FROM PDN1 ORDER BY ""VisOrder""").Select(Function(r) r(0)).ToArray)
            ' The expense keeps a link to order 1 (BaseAbsEnt 1, BaseLnNum 0).
            Assert.Equal(New Object() {1, 25.0, 1, 0}, host.Rows("SELECT ""ExpnsCode"", ""LineTotal"", ""BaseAbsEnt"", ""BaseLnNum"" FROM PDN3").Single)
            Assert.Equal(New Object() {0, "Sur palette filmée"}, host.Rows("SELECT ""AftLineNum"", ""LineText"" FROM PDN10").Single)
            ' The orders: 10 cartons still to receive on order 1, order 2 received in full.
            Assert.Equal(New List(Of Object()) From {New Object() {1, 0, 10.0, "O"}, New Object() {1, 1, 0.0, "C"}, New Object() {2, 0, 0.0, "C"}, New Object() {3, 0, 12.0, "O"}},
                         host.Rows("SELECT ""DocEntry"", ""LineNum"", ""OpenQty"", ""LineStatus"" FROM POR1 ORDER BY ""DocEntry"", ""LineNum"""))
            ' Order 1 stays open because 10 cartons of A100 remain. Order 2 closes, and order 3
            ' (supplier F0002) is untouched.
            Assert.Equal(New List(Of Object()) From {New Object() {1, "O"}, New Object() {2, "C"}, New Object() {3, "O"}}, host.Rows("SELECT ""DocEntry"", ""DocStatus"" FROM OPOR ORDER BY 1"))
            ' The log rows.
            Assert.Equal(New Object() {"1", day}, host.Rows("SELECT ""Code"", ""U_DocDate"" FROM ""@MG2S_DVTC_ASR_ENT""").Single)
            ' The Code is cast to an integer so that the rows sort numerically ("10" after "9"),
            ' not as text.
            Assert.Equal(New List(Of Object()) From {New Object() {"1", 1, 0, 30.0}, New Object() {"1", 1, 1, 5.0}, New Object() {"1", 2, 0, 2000.0}},
                         host.Rows("SELECT ""U_Entry"", ""U_BaseEntry"", ""U_BaseLine"", ""U_Quantity"" FROM ""@MG2S_DVTC_ASR_LIG"" ORDER BY CAST(""Code"" AS INTEGER)"))

            Assert.Contains("Génération du bon de réception effectuée : Document n° 1", host.App.Messages)
            Assert.Equal("169", host.App.Forms.ActiveForm.TypeEx) ' the assistant closed: the client's main menu is left
            ' The receipt's entry is 1 and its object 20 reaches the report through the ObjectId@
            ' parameter.
            Assert.Contains("Réception 1 objet 20", preview)
        End Using
    End Sub

    ''' <summary>Waits for the report preview window, returns its text and closes it.</summary>
    Private Shared Function CloseWindow() As String
        ' Polls every 50 ms for up to 30 seconds and returns Nothing on timeout, which makes the
        ' Contains assertion on the preview fail.
        Dim deadline As Date = Now.AddSeconds(30)
        While Now < deadline
            ' ToList takes a snapshot, because closing a form removes it from
            ' Application.OpenForms.
            For Each w As Form In Application.OpenForms.Cast(Of Form).ToList
                Dim text As String = Nothing
                ' Invoke runs the read and the Close on the thread that owns the form, as WinForms
                ' requires for touching its controls.
                w.Invoke(Sub()
                             text = w.Controls(0).Text
                             w.Close()
                         End Sub)
                ' The first open form found is treated as the preview; its first control holds the
                ' report text.
                Return text
            Next
            Threading.Thread.Sleep(50)
        End While
        Return Nothing
    End Function

    ''' <summary>Suivant with no supplier, or with no order (an order clicked twice is unselected), is refused with its message.</summary>
    <Fact>
    Public Sub Suivant_WithNothingSelected_IsRefusedWithItsMessage()
        Using host As New ReceptionHost()
            Dim f As SAPbouiCOM.Form = host.OpenAssistant()
            ' No supplier is selected yet, so the refusal keeps the wizard on pane 1.
            f.Items.Item("bSuivant").Click()
            Assert.Equal("Vous devez sélectionner un fournisseur.", host.App.Messages.Last)
            Assert.Equal(1, f.PaneLevel)

            ReceptionHost.Grid(f, "gBP").ClickCell(0, "Code fournisseur")
            f.Items.Item("bSuivant").Click()
            Assert.Equal(2, f.PaneLevel)
            Dim gCmdes As SAPbouiCOM.Grid = ReceptionHost.Grid(f, "gCmdes")
            gCmdes.ClickCell(0, "Num. cmde")
            ' A second click on the same order unselects it, so no order is selected.
            gCmdes.ClickCell(0, "Num. cmde")
            f.Items.Item("bSuivant").Click()
            Assert.Equal("Vous devez sélectionner au moins une commande.", host.App.Messages.Last)
            Assert.Equal(2, f.PaneLevel)
        End Using
    End Sub

    ''' <summary>Terminer with every quantity at 0 rolls the log rows back and adds no goods receipt.</summary>
    <Fact>
    Public Sub Terminer_WithEveryQuantityZero_AddsNothing()
        Using host As New ReceptionHost()
            Dim f As SAPbouiCOM.Form = host.OpenAssistant()
            ReceptionHost.ToLines(f)
            Dim dt As SAPbouiCOM.DataTable = ReceptionHost.Grid(f, "gLignes").DataTable
            ' Every line is set to 0, including any quantity the grid proposed.
            For r As Integer = 0 To dt.Rows.Count - 1
                dt.SetValue("Livré", r, 0)
            Next
            f.Items.Item("bSuivant").Click()
            f.Items.Item("bTerminer").Click()

            ' The message ends with a space, so the exact text is compared.
            Assert.Equal("Génération du bon de réception annulée : Aucune ligne à livrer. ", host.App.Messages.Last)
            Assert.Empty(host.Rows("SELECT * FROM OPDN"))
            ' The log header and lines written before the check are rolled back together with the
            ' receipt.
            Assert.Empty(host.Rows("SELECT * FROM ""@MG2S_DVTC_ASR_ENT"""))
            Assert.Empty(host.Rows("SELECT * FROM ""@MG2S_DVTC_ASR_LIG"""))
            Assert.Empty(host.Rows("SELECT * FROM POR1 WHERE ""LineStatus""='C'"))
            ' On refusal the assistant stays open as the active form.
            Assert.Same(f, host.App.Forms.ActiveForm)
        End Using
    End Sub

    ''' <summary>A header click sorts the suppliers on that column, a second click reverses the order.</summary>
    <Fact>
    Public Sub HeaderClick_SortsThenReverses()
        Using host As New ReceptionHost()
            Dim f As SAPbouiCOM.Form = host.OpenAssistant()
            Dim gBP As SAPbouiCOM.Grid = ReceptionHost.Grid(f, "gBP")
            ' The lambda rereads column 0 on each call, so it always reflects the grid's current
            ' order.
            Dim codes = Function() Enumerable.Range(0, gBP.DataTable.Rows.Count).Select(Function(r) CStr(gBP.DataTable.GetValue(0, r))).ToArray
            Assert.Equal({"F0001", "F0002"}, codes())
            ' Row -1 is the header. "Verrerie Nord" sorts before "Vins du Sud", which puts F0002
            ' first.
            gBP.ClickCell(-1, "Nom fournisseur")
            Assert.Equal({"F0002", "F0001"}, codes())
            gBP.ClickCell(-1, "Nom fournisseur")
            Assert.Equal({"F0001", "F0002"}, codes())
            ' Clicking a different column sorts ascending on it, and the codes are already in that
            ' order.
            gBP.ClickCell(-1, "Code fournisseur")
            Assert.Equal({"F0001", "F0002"}, codes())
        End Using
    End Sub
End Class
