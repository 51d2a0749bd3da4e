' Example of 005 B1SolriTixAssistantReception: does the host's part. It makes a company database (a SQLite file of
' the SAP Business One stand-in) with a supplier and two open purchase orders (the first with an expense and a text
' line), starts the client on it and the add-on from its own Sub Main, then does what a person does in the client:
' the menu, a supplier, both orders, a changed quantity, a date, Terminer. It prints the goods receipt added.
'   AssReceptionExample.exe [company file]
Module Program
    Sub Main(ByVal args As String())
        Dim file As String = If(args.Length > 0, args(0), IO.Path.Combine(Environment.CurrentDirectory, "AssReceptionExample.sqlite"))
        If IO.File.Exists(file) Then IO.File.Delete(file)

        ' The company: master data, then the purchase orders through the DI API.
        Dim comp As New SAPbobsCOM.Company With {.CompanyDB = file}
        If comp.Connect() <> 0 Then Throw New Exception(comp.GetLastErrorDescription)
        Dim rs As SAPbobsCOM.Recordset = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("INSERT INTO OCRG (""GroupCode"", ""GroupName"", ""GroupType"") VALUES (@p0, @p1, 'S')", 101, "Négoce")
        rs.DoQuery("INSERT INTO OCRD (""CardCode"", ""CardName"", ""CardType"", ""GroupCode"") VALUES (@p0, @p1, 'S', @p2)", "F0001", "Vins du Sud", 101)
        rs.DoQuery("INSERT INTO OEXD (""ExpnsCode"", ""ExpnsName"") VALUES (@p0, @p1)", 1, "Transport")
        For Each it As String() In {New String() {"A100", "Carton 6 bouteilles"}, New String() {"A200", "Bouchons (sac de 1000)"}, New String() {"A300", "Etiquettes"}}
            rs.DoQuery("INSERT INTO OITM (""ItemCode"", ""ItemName"") VALUES (@p0, @p1)", it(0), it(1))
        Next

        Dim po As SAPbobsCOM.Documents = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseOrders)
        po.CardCode = "F0001" : po.DocDate = Today.AddDays(-10) : po.NumAtCard = "CF-2026-117"
        AddLine(po, "A100", "Carton 6 bouteilles", 40, 1.2, False)
        AddLine(po, "A200", "Bouchons (sac de 1000)", 5, 38, True)
        po.Expenses.ExpenseCode = 1 : po.Expenses.LineTotal = 25
        po.SpecialLines.AfterLineNumber = 0 : po.SpecialLines.LineType = SAPbobsCOM.BoDocSpecialLineType.dslt_Text
        po.SpecialLines.LineText = "Cartons à livrer sur palette filmée"
        If po.Add() <> 0 Then Throw New Exception(comp.GetLastErrorDescription)
        po = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseOrders)
        po.CardCode = "F0001" : po.DocDate = Today.AddDays(-3) : po.NumAtCard = "CF-2026-131"
        AddLine(po, "A300", "Etiquettes", 2000, 0.05, False)
        If po.Add() <> 0 Then Throw New Exception(comp.GetLastErrorDescription)
        comp.Disconnect()

        ' The client on that company, and the add-on as the client starts it.
        Dim app As SAPbouiCOM.Application = SAPbouiCOM.Application.Start(file)
        Dim addOn As New Threading.Thread(Sub() B1_SolriTix_AssistantReception.modMain.Main(New String() {file}))
        addOn.Start()
        While Not app.Menus.Exists(B1_SolriTix_AssistantReception.modMain.MenuUID)
            If Not addOn.IsAlive Then Throw New Exception("The add-on stopped before adding its menu")
            Threading.Thread.Sleep(50)
        End While

        ' What a person does: the menu entry, a supplier, both orders, a changed quantity, a date, Terminer.
        app.ActivateMenuItem(B1_SolriTix_AssistantReception.modMain.MenuUID)
        Dim form As SAPbouiCOM.Form = app.Forms.GetForm("SYMETIX_ASSRECEPT", 1)
        Dim gBP As SAPbouiCOM.Grid = form.Items.Item("gBP").Specific
        gBP.ClickCell(0, "Code fournisseur")
        form.Items.Item("bSuivant").Click()
        Dim gCmdes As SAPbouiCOM.Grid = form.Items.Item("gCmdes").Specific
        For r As Integer = 0 To gCmdes.Rows.Count - 1
            gCmdes.ClickCell(r, "Num. cmde")
        Next
        form.Items.Item("bSuivant").Click()
        Dim gLignes As SAPbouiCOM.Grid = form.Items.Item("gLignes").Specific
        For r As Integer = 0 To gLignes.DataTable.Rows.Count - 1
            If gLignes.DataTable.GetValue("Code article", r) = "A100" Then gLignes.DataTable.SetValue("Livré", r, 30)
        Next
        form.Items.Item("bSuivant").Click()
        CType(form.Items.Item("tDocDate").Specific, SAPbouiCOM.EditText).Value = Today.ToString("d")
        form.Items.Item("bTerminer").Click()

        app.ShutDown()
        addOn.Join()

        ' The goods receipt that the add-on added.
        comp.Connect()
        rs = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("SELECT ""DocEntry"", ""DocNum"", ""CardCode"", ""DocDate"", ""DocTotal"" FROM OPDN")
        While Not rs.EoF
            Console.WriteLine("Goods receipt {0} (DocEntry {1}) for {2}, dated {3:d}, total {4}", rs.Fields.Item(1).Value, rs.Fields.Item(0).Value, rs.Fields.Item(2).Value, rs.Fields.Item(3).Value, rs.Fields.Item(4).Value)
            Dim entry As Integer = rs.Fields.Item(0).Value
            Dim rl As SAPbobsCOM.Recordset = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rl.DoQuery("SELECT ""LineNum"", ""ItemCode"", ""Dscription"", ""Quantity"", ""Price"", ""BaseEntry"", ""BaseLine"" FROM PDN1 WHERE ""DocEntry""=@p0 ORDER BY ""VisOrder""", entry)
            While Not rl.EoF
                Console.WriteLine("  line {0}: {1} {2} x {3} at {4} (from purchase order DocEntry {5}, line {6})", rl.Fields.Item(0).Value, rl.Fields.Item(1).Value, rl.Fields.Item(2).Value, rl.Fields.Item(3).Value, rl.Fields.Item(4).Value, rl.Fields.Item(5).Value, rl.Fields.Item(6).Value)
                rl.MoveNext()
            End While
            rl.DoQuery("SELECT T0.""ExpnsName"", T1.""LineTotal"" FROM PDN3 T1 INNER JOIN OEXD T0 ON T0.""ExpnsCode""=T1.""ExpnsCode"" WHERE T1.""DocEntry""=@p0", entry)
            While Not rl.EoF
                Console.WriteLine("  expense: {0} {1}", rl.Fields.Item(0).Value, rl.Fields.Item(1).Value)
                rl.MoveNext()
            End While
            rl.DoQuery("SELECT ""AftLineNum"", ""LineText"" FROM PDN10 WHERE ""DocEntry""=@p0 ORDER BY ""OrderNum""", entry)
            While Not rl.EoF
                Console.WriteLine("  text after line {0}: {1}", rl.Fields.Item(0).Value, rl.Fields.Item(1).Value)
                rl.MoveNext()
            End While
            rs.MoveNext()
        End While
        comp.Disconnect()
    End Sub

    Private Sub AddLine(ByVal po As SAPbobsCOM.Documents, ByVal item As String, ByVal descr As String, ByVal qty As Double, ByVal price As Double, ByVal addFirst As Boolean)
        If addFirst Then po.Lines.Add()
        po.Lines.ItemCode = item
        po.Lines.ItemDescription = descr
        po.Lines.Quantity = qty
        po.Lines.Price = price
    End Sub
End Module
