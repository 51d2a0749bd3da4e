Imports B1_SolriTix_Achat_Tools
Imports Xunit

''' <summary>Jobs 16 to 19: the purchase module of 006 (clsModuleAchat and its forms) from the add-on's start, on the
''' stand-in client. The table functions and the procedure of CheckSQLInstall can't exist on SQLite: the steps that
''' read them stop with the error their code reports.</summary>
Public Class AchatTests

    ''' <summary>A supplier, two purchasable items and a warehouse.</summary>
    Private Shared Sub Data(ByVal h As AchatToolsHost)
        h.Exec("INSERT INTO OCRD (""CardCode"", ""CardName"", ""CardType"") VALUES ('F100', 'Fournisseur 100', 'S'), ('C200', 'Client 200', 'C')")
        h.Exec("INSERT INTO OITM (""ItemCode"", ""ItemName"") VALUES ('A1', 'Article 1'), ('A2', 'Article 2')")
        h.Exec("INSERT INTO OWHS (""WhsCode"", ""WhsName"") VALUES ('01', 'Général')")
    End Sub

    ''' <summary>Adds a document through the DI API: its type, partner and (item, quantity[, base type, base entry, base line,
    ''' line ID carried from the base line as the client's copy carries it]) lines.</summary>
    Private Shared Function AddDoc(ByVal t As SAPbobsCOM.BoObjectTypes, ByVal card As String, ParamArray lines As Object()()) As Integer
        Dim d As SAPbobsCOM.Documents = clsModules.sbocomp.GetBusinessObject(t)
        d.CardCode = card
        d.DocDueDate = Today
        For i As Integer = 0 To lines.Length - 1
            If i > 0 Then d.Lines.Add()
            d.Lines.ItemCode = CStr(lines(i)(0))
            d.Lines.Quantity = CDbl(lines(i)(1))
            d.Lines.Price = 10
            d.Lines.WarehouseCode = "01"
            If lines(i).Length > 2 Then
                d.Lines.BaseType = CInt(lines(i)(2))
                d.Lines.BaseEntry = CInt(lines(i)(3))
                d.Lines.BaseLine = CInt(lines(i)(4))
                d.Lines.UserFields.Fields.Item("U_MG2S_IDLine").Value = CStr(lines(i)(5))
            End If
        Next
        If d.Add() <> 0 Then Throw New Exception(clsModules.sbocomp.GetLastErrorDescription)
        Return CInt(clsModules.sbocomp.GetNewObjectKey)
    End Function

    ''' <summary>The client's form data event of a purchase order (object 22).</summary>
    Private Shared Sub PurchaseOrderEvent(ByVal h As AchatToolsHost, ByVal type As SAPbouiCOM.BoEventTypes, ByVal docEntry As Integer)
        h.App.RaiseFormDataEvent(New SAPbouiCOM.BusinessObjectInfo With {.FormUID = "F_142_1", .FormTypeEx = "142", .Type = "22", .EventType = type,
                                 .ObjectKey = "<?xml version=""1.0"" encoding=""UTF-16"" ?><DocumentParams><DocEntry>" & docEntry & "</DocEntry></DocumentParams>"})
    End Sub

    ''' <summary>Job 19: a purchase order added gets a line ID on each line, a new one or the one of the purchase quotation
    ''' line it was copied from, recorded in @MG2S_LINEID_HA; the update event after it changes nothing more.</summary>
    <Fact>
    Public Sub LineIds_PurchaseOrderAdded_NewOrBaseLineId()
        Using h As New AchatToolsHost(AddressOf Data)
            Dim pqt As Integer = AddDoc(SAPbobsCOM.BoObjectTypes.oPurchaseQuotations, "F100", New Object() {"A1", 5})
            h.Exec("UPDATE PQT1 SET ""U_MG2S_IDLine""='0000000007' WHERE ""DocEntry""=@p0", pqt)
            h.Exec("INSERT INTO ""@MG2S_LINEID_HA"" (""Code"", ""Name"", ""U_DocType"", ""U_DocEntry"", ""U_ItemCode"", ""U_MG2S_LineID"") VALUES ('00000003', '00000003', '540000006', @p0, 'A1', '0000000007')", CStr(pqt))
            Dim por As Integer = AddDoc(SAPbobsCOM.BoObjectTypes.oPurchaseOrders, "F100", New Object() {"A1", 5, 540000006, pqt, 0, "0000000007"}, New Object() {"A2", 3})

            PurchaseOrderEvent(h, SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD, por)
            Assert.Equal(New List(Of Object()) From {New Object() {0, "0000000007"}, New Object() {1, "0000000008"}},
                         h.Rows("SELECT ""LineNum"", ""U_MG2S_IDLine"" FROM POR1 WHERE ""DocEntry""=@p0 ORDER BY 1", por))
            Dim ids As List(Of Object()) = h.Rows("SELECT ""Code"", ""U_DocType"", ""U_DocEntry"", ""U_ItemCode"", ""U_MG2S_LineID"" FROM ""@MG2S_LINEID_HA"" ORDER BY CAST(""Code"" AS INTEGER)")
            Assert.Equal(New List(Of Object()) From {
                            New Object() {"00000003", "540000006", CStr(pqt), "A1", "0000000007"},
                            New Object() {"4", "22", CStr(por), "A1", "0000000007"},
                            New Object() {"00000005", "22", CStr(por), "A2", "0000000008"}}, ids)

            PurchaseOrderEvent(h, SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE, por)
            Assert.Equal(3, h.Rows("SELECT 1 FROM ""@MG2S_LINEID_HA""").Count)
            Assert.DoesNotContain(h.App.Messages, Function(m) m.Contains("Module_Achat"))
        End Using
    End Sub

End Class
