' Example of 003_QualeLia: does the extension host's part for the plug-in clsUpdateLinesDocs on the SAP Business One
' stand-in, then what a person does: opens a sales order, right-clicks it, chooses "Outil de mise à jour des
' lignes", changes a line's value in grid 5 and presses 1. The order's lines are printed before and after.
'   mono QualeLiaExample.exe [company file]    (default: QualeLia-example.db in the current folder, created if missing)
<Assembly: Reflection.AssemblyProduct("QualeLiaExample")>

Module Program
    Sub Main(ByVal args As String())
        Dim file As String = IO.Path.GetFullPath(If(args.Length > 0, args(0), "QualeLia-example.db"))
        Console.WriteLine("Company file: " & file)

        ' The host: the client, its company, its forms and an ADO connection on the same company.
        Dim api As New SAPbouiCOM.SboGuiApi
        api.Connect(file)
        Dim app As SAPbouiCOM.Application = api.GetApplication()
        Dim comp As SAPbobsCOM.Company = app.Company.GetDICompany()
        Dim cn As New ADODB.Connection
        cn.Open("Data Source=" & file)
        MG2S_SBOClass.SBOTools.SBOapp = app
        MG2S_SBOClass.SBOTools.SBOcomp = comp

        Dim ext As New QualeLia.clsUpdateLinesDocs With {.sboapp = app, .sbocomp = comp, .sboforms = app.Forms, .adocnSBO = cn}
        Dim modif As Boolean = False
        If Not ext.CheckInstall(modif) OrElse Not ext.LoadFilter() Then
            Console.WriteLine("Install failed: " & ext.LastErrorDesc & " (" & ext.LasrErrorSource & ")")
            Environment.Exit(1)
        End If
        Console.WriteLine("CheckInstall done" & If(modif, " (table SYMETIX_DIMAJ_DOCL created)", ""))

        ' The company's data: a line user field of the marketing documents, one rule for the sales order form (139)
        ' and one sales order, the first time only.
        Dim rs As SAPbobsCOM.Recordset = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If Not MG2S_SBOClass.SBOTools.UDFExists("INV1", "Remarque") Then
            Dim fld As SAPbobsCOM.UserFieldsMD = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            fld.TableName = "INV1" : fld.Name = "Remarque" : fld.Description = "Remarque" : fld.Size = 100
            If fld.Add() <> 0 Then Throw New Exception(comp.GetLastErrorDescription)
        End If
        rs.DoQuery("SELECT 1 FROM ""@SYMETIX_DIMAJ_DOCL"" WHERE ""Code""=@p0", "REM")
        If rs.EoF Then rs.DoQuery("INSERT INTO ""@SYMETIX_DIMAJ_DOCL"" (""Code"", ""Name"", ""U_FormType"", ""U_SQL_FieldName"", ""U_FieldDescr"") VALUES (@p0, @p0, @p1, @p2, @p3)", "REM", "139", "Remarque", "Remarque de ligne")
        rs.DoQuery("SELECT COALESCE(MAX(""DocEntry""), 0) FROM ORDR")
        Dim docEntry As Integer = CInt(rs.Fields.Item(0).Value)
        If docEntry = 0 Then
            rs.DoQuery("INSERT INTO OCRD (""CardCode"", ""CardName"", ""CardType"") VALUES (@p0, @p1, 'C')", "C0001", "Client exemple")
            Dim order As SAPbobsCOM.Documents = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
            order.CardCode = "C0001"
            order.Lines.ItemCode = "A0001" : order.Lines.ItemDescription = "Article un" : order.Lines.Quantity = 2 : order.Lines.Price = 10
            order.Lines.Add()
            order.Lines.ItemCode = "A0002" : order.Lines.ItemDescription = "Article deux" : order.Lines.Quantity = 5 : order.Lines.Price = 4
            If order.Add() <> 0 Then Throw New Exception(comp.GetLastErrorDescription)
            docEntry = CInt(comp.GetNewObjectKey())
        End If
        PrintLines(comp, docEntry)

        ' A person opens the order: the client loads its data; right-clicks it and chooses the entry.
        app.OpenForm(SAPbouiCOM.BoFormObjectEnum.fo_Order, "", docEntry.ToString)
        Dim fOrder As SAPbouiCOM.Form = app.Forms.ActiveForm
        app.RaiseFormDataEvent(New SAPbouiCOM.BusinessObjectInfo With {.FormUID = fOrder.UniqueID, .FormTypeEx = fOrder.TypeEx, .Type = "17", .EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD})
        If Not app.RaiseRightClickEvent(New SAPbouiCOM.ContextMenuInfo With {.FormUID = fOrder.UniqueID}, "SYMETIX_UPD_LINES-" & fOrder.UniqueID) Then
            Console.WriteLine("The entry ""Outil de mise à jour des lignes"" is not enabled on this form.")
            Environment.Exit(1)
        End If

        ' The update form: the person types a new remark on the first line and presses 1 (confirmation: Oui).
        Dim fUpd As SAPbouiCOM.Form = app.Forms.ActiveForm
        Dim grid As SAPbouiCOM.Grid = fUpd.Items.Item("5").Specific
        Console.WriteLine("Form " & fUpd.UniqueID & " (" & fUpd.Title & "), document " & fUpd.Items.Item("tDocNum").Specific.String & ", " & grid.Rows.Count & " lines")
        grid.DataTable.SetValue("REM", 0, "Livrer le matin, " & Now.ToString("HH:mm:ss"))
        app.NextAnswers.Enqueue(1)
        fUpd.Items.Item("1").Click()

        PrintLines(comp, docEntry)
        cn.Close()
        app.ShutDown()
    End Sub

    Private Sub PrintLines(ByVal comp As SAPbobsCOM.Company, ByVal docEntry As Integer)
        Dim rs As SAPbobsCOM.Recordset = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("SELECT T0.""DocNum"", T1.""LineNum"", T1.""ItemCode"", T1.""Dscription"", T1.""U_Remarque"" FROM ORDR T0 INNER JOIN RDR1 T1 ON T1.""DocEntry""=T0.""DocEntry"" WHERE T0.""DocEntry""=@p0 ORDER BY T1.""VisOrder""", docEntry)
        Do Until rs.EoF
            Console.WriteLine(String.Format("  order {0} line {1}: {2} {3} | Remarque: {4}", rs.Fields.Item(0).Value, rs.Fields.Item(1).Value, rs.Fields.Item(2).Value, rs.Fields.Item(3).Value, rs.Fields.Item(4).Value))
            rs.MoveNext()
        Loop
    End Sub
End Module
