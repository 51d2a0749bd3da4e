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

    ''' <summary>Job 16: the start installs dvtc_Achats.o1umd (user tables, the line fields on every document table the
    ''' module reads, header and partner fields), the DEEE/SORECOP fields and the two formatted searches; CheckSQLInstall
    ''' its table functions and procedure. Installing again changes nothing.</summary>
    <Fact>
    Public Sub Install_UserTablesFieldsAndSearches_AgainChangesNothing()
        Using h As New AchatToolsHost
            Assert.Equal(New Object() {"IXVINOR_DT_ZU", "MG2S_DVTC_LACHL", "MG2S_DVTC_OITMASS", "MG2S_DVTC_PARAMS", "MG2S_DVTC_PARAMS_HA", "MG2S_LINEID_HA", "MG2S_LINKS"},
                         h.Rows("SELECT ""TableName"" FROM OUTB WHERE ""TableName"" IN ('IXVINOR_DT_ZU', 'MG2S_DVTC_LACHL', 'MG2S_DVTC_OITMASS', 'MG2S_DVTC_PARAMS', 'MG2S_DVTC_PARAMS_HA', 'MG2S_LINEID_HA', 'MG2S_LINKS') ORDER BY 1").Select(Function(r) r(0)).ToArray)
            Assert.Equal(New Object() {"DRF1", "POR1", "PQT1", "QUT1", "RDR1"}, h.Rows("SELECT ""TableID"" FROM CUFD WHERE ""AliasID""='MG2S_IDLine' AND ""TableID"" NOT LIKE '@%' ORDER BY 1").Select(Function(r) r(0)).ToArray)
            Assert.Equal(New List(Of Object()) From {New Object() {"NC", ""}, New Object() {"AE", "AO Envoyé"}, New Object() {"AR", "AO Reçu"}, New Object() {"OK", "Validée"}},
                         h.Rows("SELECT T1.""FldValue"", T1.""Descr"" FROM CUFD T0 INNER JOIN UFD1 T1 ON T1.""TableID""=T0.""TableID"" AND T1.""FieldID""=T0.""FieldID"" WHERE T0.""TableID""='PQT1' AND T0.""AliasID""='MG2S_StatutHA' ORDER BY T1.""IndexID"""))
            For Each f As String() In {New String() {"OPQT", "IXVINOR_ValDate"}, New String() {"OPOR", "IXVINOR_ShipToCard"}, New String() {"OCRD", "IXVINOR_HAFromDoc"},
                                       New String() {"@MG2S_DVTC_PARAMS", "GratuitesActif"}, New String() {"@MG2S_DVTC_PARAMS_HA", "CONF_PRIX"}, New String() {"OEXD", "SYMETIX_TAX"}, New String() {"OITM", "SYMETIX_SORECOP"}}
                Assert.True(h.Rows("SELECT 1 FROM CUFD WHERE ""TableID""=@p0 AND ""AliasID""=@p1", f(0), f(1)).Count = 1, f(0) & "." & f(1))
            Next
            Assert.Equal(New List(Of Object()) From {New Object() {"Liste articles", "MG2S_SelLines", "ZeGrid", "Nouveau code"}, New Object() {"Vérification MAJ Prix", "", "", ""}},
                         h.Rows("SELECT T0.""QName"", T2.""FormID"", T2.""ItemID"", T2.""ColID"" FROM OUQR T0 INNER JOIN OQCN T1 ON T1.""CategoryId""=T0.""QCategory"" LEFT JOIN CSHS T2 ON T2.""QueryId""=T0.""IntrnalKey"" WHERE T1.""CatName""='MG2S_DVTC' ORDER BY T0.""IntrnalKey"""))
            Assert.DoesNotContain(h.App.Messages, Function(m) m.StartsWith("B1SolriTixAchatTools : Achats : installation"))
            ' CheckSQLInstall: the table functions and the procedure, which answer (no purchase yet).
            Assert.Equal(New Object() {"MG2S_DVTC_vwAchatLiesCommande|FUNCTION", "MG2S_DVTC_vwAchatLiesDevis|FUNCTION", "MG2S_DVTC_vwACHATS|FUNCTION", "MG2S_GetLinePrice|FUNCTION", "MG2S_spUpdateLineIDAO|PROCEDURE"},
                         h.Rows("SELECT Name || '|' || Type FROM SQLSCRIPT_OBJECTS WHERE Name LIKE 'MG2S_DVTC%' OR Name LIKE 'MG2S_GetLinePrice' OR Name LIKE 'MG2S_sp%' ORDER BY Name").Select(Function(r) r(0)).ToArray)
            Assert.Empty(h.Rows("SELECT ""DocEntry"" FROM ""MG2S_DVTC_vwAchatLiesDevis""(0)"))

            Dim counts As Func(Of Object()) = Function() New Object() {h.Rows("SELECT 1 FROM OUTB").Count, h.Rows("SELECT 1 FROM CUFD").Count, h.Rows("SELECT 1 FROM UFD1").Count, h.Rows("SELECT 1 FROM OUQR").Count, h.Rows("SELECT 1 FROM CSHS").Count}
            Dim before As Object() = counts()
            Dim modif As Boolean = False
            Assert.True(h.ModuleOf(Of clsModuleAchat).CheckInstall(modif))
            Assert.False(modif)
            Assert.True(h.ModuleOf(Of clsModuleAchat).CheckSQLInstall())
            Assert.Equal(before, counts())
        End Using
    End Sub

    ''' <summary>A person opens the standard form of a menu entry, searches the document by its number and shows it.</summary>
    Private Shared Function OpenDocument(ByVal h As AchatToolsHost, ByVal menuUID As String, ByVal docNum As Integer) As SAPbouiCOM.Form
        h.App.ActivateMenuItem(menuUID)
        Dim f As SAPbouiCOM.Form = h.App.Forms.ActiveForm
        f.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        CType(f.Items.Item("8").Specific, SAPbouiCOM.EditText).Value = docNum.ToString
        f.Items.Item("1").Click()
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_OK_MODE, f.Mode)
        Return f
    End Function

    ''' <summary>The add-on's entries that a right click on the form shows (read while the context menu is open).</summary>
    Private Shared Function RightClickEntries(ByVal h As AchatToolsHost, ByVal f As SAPbouiCOM.Form) As String()
        Dim shown As New List(Of String)
        Dim look As SAPbouiCOM.Application.RightClickEventEventHandler = Nothing
        look = Sub(ByRef e As SAPbouiCOM.ContextMenuInfo, ByRef bubble As Boolean)
                   If e.BeforeAction Then shown.AddRange(New String() {"MG2S_AsAch", "MG2S_ActPx", "MG2S_MAJpx"}.Where(Function(m) f.Menu.Exists(m)))
               End Sub
        AddHandler h.App.RightClickEvent, look
        h.App.RaiseRightClickEvent(New SAPbouiCOM.ContextMenuInfo With {.FormUID = f.UniqueID, .ItemUID = "38"})
        RemoveHandler h.App.RightClickEvent, look
        Assert.False(f.Menu.Exists("MG2S_AsAch") OrElse f.Menu.Exists("MG2S_ActPx") OrElse f.Menu.Exists("MG2S_MAJpx"))
        Return shown.ToArray
    End Function

    ''' <summary>Jobs 17 and 18: the right click on a sales quotation, a sales order or a purchase quotation shows the
    ''' assistant, price refresh and price confirmation entries only as @MG2S_DVTC_PARAMS_HA allows them, and only while the
    ''' context menu is open.</summary>
    <Fact>
    Public Sub RightClick_EntriesShownAsTheParametersAllow()
        Using h As New AchatToolsHost(AddressOf Data)
            Dim qut As SAPbouiCOM.Form = OpenDocument(h, "2049", AddDoc(SAPbobsCOM.BoObjectTypes.oQuotations, "C200", New Object() {"A1", 2}))
            Dim rdr As SAPbouiCOM.Form = OpenDocument(h, "2050", AddDoc(SAPbobsCOM.BoObjectTypes.oOrders, "C200", New Object() {"A1", 2}))
            Dim pqt As SAPbouiCOM.Form = OpenDocument(h, "2320", AddDoc(SAPbobsCOM.BoObjectTypes.oPurchaseQuotations, "F100", New Object() {"A1", 2}))
            Assert.Empty(RightClickEntries(h, qut))
            Assert.Empty(RightClickEntries(h, pqt))

            h.Exec("INSERT INTO ""@MG2S_DVTC_PARAMS_HA"" (""Code"", ""Name"", ""U_QUT_AO"", ""U_RDR_AO"", ""U_RDR_POR"", ""U_ACT_PRIX"", ""U_CONF_PRIX"") VALUES ('1', '1', 'Y', 'N', 'N', 'N', 'Y')")
            Assert.Equal(New String() {"MG2S_AsAch"}, RightClickEntries(h, qut))
            Assert.Empty(RightClickEntries(h, rdr))
            Assert.Equal(New String() {"MG2S_MAJpx"}, RightClickEntries(h, pqt))

            h.Exec("UPDATE ""@MG2S_DVTC_PARAMS_HA"" SET ""U_QUT_AO""='N', ""U_RDR_POR""='Y', ""U_ACT_PRIX""='Y', ""U_CONF_PRIX""='N'")
            Assert.Equal(New String() {"MG2S_ActPx"}, RightClickEntries(h, qut))
            Assert.Equal(New String() {"MG2S_AsAch", "MG2S_ActPx"}, RightClickEntries(h, rdr))
            Assert.Empty(RightClickEntries(h, pqt))
        End Using
    End Sub

    ''' <summary>Job 18, price refresh (MG2S_ActPx): refused on a quotation with unsaved changes; on a saved one, confirmed, it
    ''' reads the quotation through the DI API and stops at MG2S_GetLinePrice (a table function: SQL Server/HANA), reports
    ''' it, leaves the lines as they were and shows the quotation again.</summary>
    <Fact>
    Public Sub RefreshPrices_RefusedUnsaved_StopsAtGetLinePrice()
        Using h As New AchatToolsHost(AddressOf Data)
            Dim doc As Integer = AddDoc(SAPbobsCOM.BoObjectTypes.oQuotations, "C200", New Object() {"A1", 2})
            Dim f As SAPbouiCOM.Form = OpenDocument(h, "2049", doc)
            f.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            h.App.ActivateMenuItem("MG2S_ActPx")
            Assert.Equal("Impossible de mettre à jour le document. Vous devez sauvegarder les modifications avant de lancer la mise à jour.", h.App.Messages.Last)

            f = OpenDocument(h, "2049", doc)
            Dim before As Integer = h.App.Messages.Count
            h.App.ActivateMenuItem("MG2S_ActPx")
            Dim said As List(Of String) = h.App.Messages.Skip(before).ToList
            Assert.StartsWith("Cette fonction va recalculer les prix", said(0))
            Assert.Contains(said, Function(m) m.Contains("no such table: MG2S_GetLinePrice") AndAlso m.Contains("Module_Achat.UpdateDocuments"))
            Assert.Equal(New Object() {10.0, 20.0}, h.Rows("SELECT ""Price"", ""LineTotal"" FROM QUT1 WHERE ""DocEntry""=@p0", doc).Single)
            Assert.Equal(SAPbouiCOM.BoFormMode.fm_OK_MODE, f.Mode)
            Assert.Equal(doc.ToString, CType(f.Items.Item("8").Specific, SAPbouiCOM.EditText).Value)
        End Using
    End Sub

    ''' <summary>Job 18, price confirmation (MG2S_MAJpx): refused on a purchase quotation with unsaved changes; on a saved
    ''' one it opens the MG2S_SelLines form on that document, whose lines query stops at MG2S_DVTC_vwAchatLiesDevis (a table
    ''' function: SQL Server/HANA) and is reported.</summary>
    <Fact>
    Public Sub ConfirmPrices_RefusedUnsaved_OpensTheLinesForm()
        Using h As New AchatToolsHost(AddressOf Data)
            Dim doc As Integer = AddDoc(SAPbobsCOM.BoObjectTypes.oPurchaseQuotations, "F100", New Object() {"A1", 2}, New Object() {"A2", 4})
            Dim f As SAPbouiCOM.Form = OpenDocument(h, "2320", doc)
            f.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            h.App.ActivateMenuItem("MG2S_MAJpx")
            Assert.Equal("Impossible de mettre à jour les prix. Le document n'est pas sauvegardé.", h.App.Messages.Last)
            Assert.Same(f, h.App.Forms.ActiveForm)

            f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
            h.App.ActivateMenuItem("MG2S_MAJpx")
            Dim sel As SAPbouiCOM.Form = h.App.Forms.ActiveForm
            Assert.Equal("MG2S_SelLines", sel.TypeEx)
            Assert.Equal(doc.ToString, CType(sel.Items.Item("tDocNum").Specific, SAPbouiCOM.EditText).Value)
            Assert.StartsWith("ModuleAchat_frmLineAchat.loadSelect : ", h.App.Messages.Last)
            Assert.Contains("no such table: MG2S_DVTC_vwAchatLiesDevis", h.App.Messages.Last)
        End Using
    End Sub

    ''' <summary>Job 17, purchase assistant (MG2S_AsAch): refused on a quotation with unsaved changes; on a saved one, chosen
    ''' on its context menu, it records the description mapping in @IXVINOR_DT_ZU, closes the quotation form (its entry goes
    ''' with it, no error after) and checks the line IDs of the quotation, which read MG2S_DVTC_vwAchatLiesDevis (a table
    ''' function: SQL Server/HANA): the load stops there and is reported.</summary>
    <Fact>
    Public Sub Assistant_RefusedUnsaved_StopsAtTheLinesView()
        Using h As New AchatToolsHost(AddressOf Data)
            Dim doc As Integer = AddDoc(SAPbobsCOM.BoObjectTypes.oQuotations, "C200", New Object() {"A1", 2}, New Object() {"A2", 1})
            Dim f As SAPbouiCOM.Form = OpenDocument(h, "2049", doc)
            f.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            h.App.ActivateMenuItem("MG2S_AsAch")
            Assert.Equal("Impossible de charger l'assistant. Le document n'est pas enregistré.", h.App.Messages.Last)
            Assert.Same(f, h.App.Forms.ActiveForm)

            ' Saved, the entry chosen on the quotation's context menu.
            f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
            h.Exec("INSERT INTO ""@MG2S_DVTC_PARAMS_HA"" (""Code"", ""Name"", ""U_QUT_AO"") VALUES ('1', '1', 'Y')")
            Assert.True(h.App.RaiseRightClickEvent(New SAPbouiCOM.ContextMenuInfo With {.FormUID = f.UniqueID, .ItemUID = "38"}, "MG2S_AsAch"))
            Assert.Equal(New Object() {"U_IXVINOR_DVT_DESC", "U_IXVINOR_DVT_DESC"}, h.Rows("SELECT ""U_ZU_Vte"", ""U_ZU_Ach"" FROM ""@IXVINOR_DT_ZU""").Single)
            Assert.Equal("169", h.App.Forms.ActiveForm.TypeEx) ' the quotation closed: the client's main menu is left
            Assert.StartsWith("Erreur au chargement de l'assistant d'achat : ", h.App.Messages.Last)
            Assert.Contains("no such table: MG2S_DVTC_vwAchatLiesDevis", h.App.Messages.Last)
            ' The entry went with the closed form: the next quotation shows it again.
            Assert.Equal(New String() {"MG2S_AsAch"}, RightClickEntries(h, OpenDocument(h, "2049", doc)))
            Assert.DoesNotContain(h.App.Messages, Function(m) m.Contains("SBOapp_RightClickEvent"))
        End Using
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
