Imports B1_SolriTix_Achat_Tools
Imports Xunit

''' <summary>Jobs 16 to 19: the purchase module of 006 (clsModuleAchat and its forms) from the add-on's start, on the
''' stand-in client, the table functions of CheckSQLInstall run by the stand-in's SQLScript.</summary>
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

    ''' <summary>The assistant opened on a document form from its context menu (pane 3).</summary>
    Private Shared Function OpenAssistant(ByVal h As AchatToolsHost, ByVal f As SAPbouiCOM.Form) As SAPbouiCOM.Form
        Assert.True(h.App.RaiseRightClickEvent(New SAPbouiCOM.ContextMenuInfo With {.FormUID = f.UniqueID, .ItemUID = "38"}, "MG2S_AsAch"))
        Dim a As SAPbouiCOM.Form = h.App.Forms.ActiveForm
        Assert.Equal("MG2S_AssAch", a.TypeEx)
        Return a
    End Function

    ''' <summary>The rows of a grid of a form: the values of the named columns.</summary>
    Private Shared Function GridRows(ByVal f As SAPbouiCOM.Form, ByVal grid As String, ParamArray cols As String()) As List(Of Object())
        Dim dt As SAPbouiCOM.DataTable = CType(f.Items.Item(grid).Specific, SAPbouiCOM.Grid).DataTable
        Return Enumerable.Range(0, dt.Rows.Count).Select(Function(r) cols.Select(Function(c) dt.GetValue(c, r)).ToArray).ToList
    End Function

    ''' <summary>A button whose work runs on the add-on's own thread: pressed, then waited for until the add-on says
    ''' what it ended with and gives the buttons back.</summary>
    Private Shared Function PressAndWait(ByVal h As AchatToolsHost, ByVal f As SAPbouiCOM.Form, ByVal button As String, ByVal done As Func(Of String, Boolean)) As String
        Dim before As Integer = h.App.Messages.Count
        f.Items.Item(button).Click()
        Dim deadline As Date = Now.AddSeconds(60)
        Dim said As String = Nothing
        While said Is Nothing OrElse Not f.Items.Item(button).Enabled
            Assert.True(Now < deadline, "no end after " & button)
            Threading.Thread.Sleep(50)
            SyncLock h.App.Messages
                said = h.App.Messages.Skip(before).LastOrDefault(done)
            End SyncLock
        End While
        Return said
    End Function

    ''' <summary>The assistant's panes as a person goes through them: every line of pane 3 chosen, the proposed lines of
    ''' pane 1, the proposed documents of pane 2 (final documents when asked), Terminer. Returns the end message.</summary>
    Private Shared Function Buy(ByVal h As AchatToolsHost, ByVal a As SAPbouiCOM.Form, ByVal final As Boolean) As String
        Dim pane3 As SAPbouiCOM.DataTable = CType(a.Items.Item("ZeGridAch").Specific, SAPbouiCOM.Grid).DataTable
        For r As Integer = 0 To pane3.Rows.Count - 1
            pane3.SetValue("Créer Achat", r, "Y")
        Next
        a.Items.Item("bGenereSel").Click()
        Assert.Equal(1, a.PaneLevel)
        a.Items.Item("bSuivant").Click()
        Assert.Equal(2, a.PaneLevel)
        FinalDocuments(a, final)
        Return PressAndWait(h, a, "bSuivant", Function(m) m.StartsWith("Création des documents effectuée") OrElse m.StartsWith("Documents pré-enregistrés") OrElse m.StartsWith("Des erreurs"))
    End Function

    ''' <summary>Pane 2's box "final documents" as wanted (it shows the user's last choice).</summary>
    Private Shared Sub FinalDocuments(ByVal a As SAPbouiCOM.Form, ByVal final As Boolean)
        If CType(a.Items.Item("chGenDef").Specific, SAPbouiCOM.CheckBox).Checked <> final Then a.Items.Item("chGenDef").Click()
    End Sub

    ''' <summary>Items bought from supplier F100, the assistant and the price entries allowed.</summary>
    Private Shared Sub Buyable(ByVal h As AchatToolsHost)
        Data(h)
        h.Exec("UPDATE OITM SET ""CardCode""='F100'")
        h.Exec("UPDATE OCRD SET ""Currency""='EUR'")
    End Sub

    ''' <summary>Job 17, purchase assistant (MG2S_AsAch): refused on a quotation with unsaved changes. On a saved quotation
    ''' of two lines (purchase prices 6 and 7, no supplier on the lines: the items' supplier is taken; A1, 12 sold, bought by
    ''' cartons of 6) it opens on pane 3 (nothing bought yet); Generate with no line chosen says so and adds nothing; pane 1
    ''' proposes each line from F100 in its purchase unit (2 cartons at 36, 3 of A2 at 7), pane 2 one new document; Terminer adds the final purchase quotation, its links and line IDs,
    ''' and the assistant opened again on the quotation shows that purchase. On an order (purchase orders allowed) the
    ''' default adds a draft purchase order.</summary>
    <Fact>
    Public Sub Assistant_QuotationAndOrder_AddsPurchasesWithLinks()
        Using h As New AchatToolsHost(AddressOf Buyable)
            h.Exec("INSERT INTO ""@MG2S_DVTC_PARAMS_HA"" (""Code"", ""Name"", ""U_QUT_AO"", ""U_RDR_AO"", ""U_RDR_POR"") VALUES ('1', '1', 'Y', 'Y', 'Y')")
            h.Exec("UPDATE OITM SET ""NumInBuy""=6, ""BuyUnitMsr""='Carton' WHERE ""ItemCode""='A1'")
            Dim qut As Integer = AddDoc(SAPbobsCOM.BoObjectTypes.oQuotations, "C200", New Object() {"A1", 12}, New Object() {"A2", 3})
            h.Exec("UPDATE QUT1 SET ""U_MG2S_PrixHA""=6+""LineNum"" WHERE ""DocEntry""=@p0", qut)
            Dim f As SAPbouiCOM.Form = OpenDocument(h, "2049", qut)
            f.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            h.App.ActivateMenuItem("MG2S_AsAch")
            Assert.Equal("Impossible de charger l'assistant. Le document n'est pas enregistré.", h.App.Messages.Last)
            f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE

            Dim a As SAPbouiCOM.Form = OpenAssistant(h, f)
            Assert.Equal(3, a.PaneLevel)
            Assert.Equal(New List(Of Object()) From {New Object() {"Aucun", "A1", 12.0, 0.0, ""}, New Object() {"Aucun", "A2", 3.0, 0.0, ""}},
                         GridRows(a, "ZeGridAch", "Statut", "Article", "Qte en vente (U. stock)", "Qte en achat (U. stock)", "Fournisseurs"))
            a.Items.Item("bGenereSel").Click()
            Assert.Equal("Aucune ligne à générer", h.App.Messages.Last)
            Assert.Equal(3, a.PaneLevel)

            Dim pane3 As SAPbouiCOM.DataTable = CType(a.Items.Item("ZeGridAch").Specific, SAPbouiCOM.Grid).DataTable
            pane3.SetValue("Créer Achat", 0, "Y") : pane3.SetValue("Créer Achat", 1, "Y")
            a.Items.Item("bGenereSel").Click()
            Assert.Equal(New List(Of Object()) From {New Object() {"F100", "A1", 2.0, 36.0, "EUR"}, New Object() {"F100", "A2", 3.0, 7.0, "EUR"}},
                         GridRows(a, "ZeLinesVte", "Fournisseur", "Article", "Quantite à créer", "Prix", "Devise"))
            a.Items.Item("bSuivant").Click()
            Assert.Equal(New List(Of Object()) From {New Object() {"F100", "Nouveau", "Y"}}, GridRows(a, "ZeGridAch", "Fournisseur", "Document", "Créer"))
            FinalDocuments(a, True)
            Assert.Equal("Création des documents effectuée.", PressAndWait(h, a, "bSuivant", Function(m) m.StartsWith("Création des documents") OrElse m.StartsWith("Des erreurs")))

            Dim pqt As Integer = CInt(h.Rows("SELECT ""DocEntry"" FROM OPQT WHERE ""CardCode""='F100'").Single()(0))
            Dim lines As List(Of Object()) = h.Rows("SELECT ""ItemCode"", ""PQTReqQty"", ""Price"", ""LineTotal"", ""U_MG2S_IDLine"" FROM PQT1 WHERE ""DocEntry""=@p0 ORDER BY ""LineNum""", pqt)
            Assert.Equal(New Object() {"A1", 2.0, 36.0, 72.0}, lines(0).Take(4).ToArray)
            Assert.Equal(New Object() {"A2", 3.0, 7.0, 21.0}, lines(1).Take(4).ToArray)
            Dim sales As List(Of Object()) = h.Rows("SELECT ""U_MG2S_IDLine"" FROM QUT1 WHERE ""DocEntry""=@p0 ORDER BY ""LineNum""", qut)
            Assert.Equal(New List(Of Object()) From {New Object() {sales(0)(0), lines(0)(4)}, New Object() {sales(1)(0), lines(1)(4)}},
                         h.Rows("SELECT ""U_LineID_Vte"", ""U_LineID_Ach"" FROM ""@MG2S_LINKS"" ORDER BY ""U_LineID_Vte"""))
            Assert.Equal(New List(Of Object()) From {New Object() {"A1", lines(0)(4)}, New Object() {"A2", lines(1)(4)}},
                         h.Rows("SELECT ""U_ItemCode"", ""U_MG2S_LineID"" FROM ""@MG2S_LINEID_HA"" WHERE ""U_DocType""='540000006' AND ""U_DocEntry""=@p0 ORDER BY 1", CStr(pqt)))

            a = OpenAssistant(h, OpenDocument(h, "2049", qut))
            Assert.Equal(New List(Of Object()) From {New Object() {"Appel d'offre", "A1", 12.0, "Fournisseur 100"}, New Object() {"Appel d'offre", "A2", 3.0, "Fournisseur 100"}},
                         GridRows(a, "ZeGridAch", "Statut", "Article", "Qte en achat (U. stock)", "Fournisseurs"))

            Dim rdr As Integer = AddDoc(SAPbobsCOM.BoObjectTypes.oOrders, "C200", New Object() {"A2", 5})
            h.Exec("UPDATE RDR1 SET ""U_MG2S_PrixHA""=7 WHERE ""DocEntry""=@p0", rdr)
            a = OpenAssistant(h, OpenDocument(h, "2050", rdr))
            Assert.Equal("22", a.DataSources.UserDataSources.Item("AchDocTyp").ValueEx)
            Assert.Equal("Documents pré-enregistrés, veuillez les valider.", Buy(h, a, False))
            Dim drf As Object() = h.Rows("SELECT ""DocEntry"", ""ObjType"", ""CardCode"" FROM ODRF").Single
            Assert.Equal(New Object() {"22", "F100"}, drf.Skip(1).ToArray)
            Assert.Equal(New Object() {"A2", 5.0, 7.0}, h.Rows("SELECT ""ItemCode"", ""Quantity"", ""Price"" FROM DRF1 WHERE ""DocEntry""=@p0", drf(0)).Single)
            Assert.Single(h.Rows("SELECT 1 FROM ""@MG2S_LINEID_HA"" WHERE ""U_DocType""='22' AND ""U_DocEntry""=@p0", "draft-" & CStr(drf(0))))
            Assert.Equal(0, h.Rows("SELECT 1 FROM OPOR").Count)
        End Using
    End Sub

    ''' <summary>Job 18, price refresh (MG2S_ActPx): refused on a quotation with unsaved changes; on a saved one, confirmed,
    ''' each line gets from MG2S_GetLinePrice its cost (purchase price and costs in the system currency, through the line's
    ''' rate when in another currency, plus the line's own costs per unit) and its price (cost without the second cost, times
    ''' the coefficient). Line 1: 30 USD at 1.5 = 20, 3 USD = 2, costs 4 and 2 on 2 units: cost 25, price (20+2+2) x 1.5 = 36.
    ''' Line 2: 8 EUR, costs 6 on 4 units (1.5 each, a decimal quotient of whole amounts), coefficient 2: cost 9.5, price 19.</summary>
    <Fact>
    Public Sub RefreshPrices_RefusedUnsaved_PricesFromGetLinePrice()
        Using h As New AchatToolsHost(AddressOf Data)
            h.Exec("INSERT INTO ""@MG2S_DVTC_PARAMS_HA"" (""Code"", ""Name"", ""U_ACT_PRIX"") VALUES ('1', '1', 'Y')")
            Dim doc As Integer = AddDoc(SAPbobsCOM.BoObjectTypes.oQuotations, "C200", New Object() {"A1", 2}, New Object() {"A2", 4})
            h.Exec("UPDATE QUT1 SET ""U_MG2S_PrixHA""=30, ""U_MG2S_FraisHA""=3, ""U_MG2S_DeviseHA""='USD', ""U_MG2S_Rate""=1.5, ""U_MG2S_Frais1""=4, ""U_MG2S_Frais2""=2, ""U_MG2S_Coef""=1.5 WHERE ""DocEntry""=@p0 AND ""LineNum""=0", doc)
            h.Exec("UPDATE QUT1 SET ""U_MG2S_PrixHA""=8, ""U_MG2S_DeviseHA""='EUR', ""U_MG2S_Frais1""=6, ""U_MG2S_Coef""=2 WHERE ""DocEntry""=@p0 AND ""LineNum""=1", doc)
            Dim f As SAPbouiCOM.Form = OpenDocument(h, "2049", doc)
            f.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            h.App.ActivateMenuItem("MG2S_ActPx")
            Assert.Equal("Impossible de mettre à jour le document. Vous devez sauvegarder les modifications avant de lancer la mise à jour.", h.App.Messages.Last)

            f = OpenDocument(h, "2049", doc)
            Dim before As Integer = h.App.Messages.Count
            Assert.True(h.App.RaiseRightClickEvent(New SAPbouiCOM.ContextMenuInfo With {.FormUID = f.UniqueID, .ItemUID = "38"}, "MG2S_ActPx"))
            Assert.StartsWith("Cette fonction va recalculer les prix", h.App.Messages.Skip(before).Single)
            Assert.Equal(New List(Of Object()) From {New Object() {36.0, 25.0, 72.0}, New Object() {19.0, 9.5, 76.0}},
                         h.Rows("SELECT ""Price"", ""GrossBuyPr"", ""LineTotal"" FROM QUT1 WHERE ""DocEntry""=@p0 ORDER BY ""LineNum""", doc))
            Assert.Equal(SAPbouiCOM.BoFormMode.fm_OK_MODE, f.Mode)
            Assert.Equal(doc.ToString, CType(f.Items.Item("8").Specific, SAPbouiCOM.EditText).Value)
        End Using
    End Sub

    ''' <summary>Job 18, price confirmation (MG2S_MAJpx) and item creation: on a quotation bought through the assistant
    ''' (purchase quotation from F100), the supplier's prices (5 and 6) entered on the purchase quotation. Refused while the
    ''' purchase quotation has unsaved changes; saved, MG2S_SelLines lists its lines with the quotation they serve. Créer
    ''' article on line 1's new-code cell opens the item form in add mode filled from that line (name, supplier); the item
    ''' added there, then saved once more, comes back onto the line. Mettre à jour puts the new item in place of the generic
    ''' one on both documents, marks the lines confirmed, copies the prices to the quotation's lines and prices them
    ''' through MG2S_GetLinePrice (coefficient 2).</summary>
    <Fact>
    Public Sub ConfirmPrices_CreateItem_CopiesPricesToTheQuotation()
        Using h As New AchatToolsHost(AddressOf Buyable)
            h.Exec("INSERT INTO ""@MG2S_DVTC_PARAMS_HA"" (""Code"", ""Name"", ""U_QUT_AO"", ""U_CONF_PRIX"") VALUES ('1', '1', 'Y', 'Y')")
            Dim qut As Integer = AddDoc(SAPbobsCOM.BoObjectTypes.oQuotations, "C200", New Object() {"A1", 2}, New Object() {"A2", 3})
            h.Exec("UPDATE QUT1 SET ""U_MG2S_PrixHA""=6+""LineNum"", ""U_MG2S_Coef""=2 WHERE ""DocEntry""=@p0", qut)
            Assert.Equal("Création des documents effectuée.", Buy(h, OpenAssistant(h, OpenDocument(h, "2049", qut)), True))
            Dim pqt As Object() = h.Rows("SELECT ""DocEntry"", ""DocNum"" FROM OPQT").Single
            h.Exec("UPDATE PQT1 SET ""Price""=5+""LineNum"", ""PriceBefDi""=5+""LineNum"", ""LineTotal""=(5+""LineNum"")*""Quantity"" WHERE ""DocEntry""=@p0", pqt(0))

            Dim f As SAPbouiCOM.Form = OpenDocument(h, "2320", CInt(pqt(1)))
            f.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            h.App.ActivateMenuItem("MG2S_MAJpx")
            Assert.Equal("Impossible de mettre à jour les prix. Le document n'est pas sauvegardé.", h.App.Messages.Last)
            f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
            Assert.True(h.App.RaiseRightClickEvent(New SAPbouiCOM.ContextMenuInfo With {.FormUID = f.UniqueID, .ItemUID = "38"}, "MG2S_MAJpx"))
            Dim s As SAPbouiCOM.Form = h.App.Forms.ActiveForm
            Assert.Equal("MG2S_SelLines", s.TypeEx)
            Assert.Equal(New List(Of Object()) From {New Object() {"A1", 2.0, 1, "En cours", "Y"}, New Object() {"A2", 3.0, 1, "En cours", "Y"}},
                         GridRows(s, "ZeGrid", "Code", "Qte", "Devis", "Statut", "Mettre à jour"))

            Assert.True(h.App.RaiseRightClickEvent(New SAPbouiCOM.ContextMenuInfo With {.FormUID = s.UniqueID, .ItemUID = "ZeGrid", .ColUID = "Nouveau code", .Row = 0}, "MG2S_NewItem"))
            Dim it As SAPbouiCOM.Form = h.App.Forms.ActiveForm
            Assert.Equal(New Object() {"150", SAPbouiCOM.BoFormMode.fm_ADD_MODE, "Article 1", "F100"},
                         New Object() {it.TypeEx, it.Mode, it.DataSources.DBDataSources.Item("OITM").GetValue("ItemName", 0), it.DataSources.DBDataSources.Item("OITM").GetValue("CardCode", 0)})
            CType(it.Items.Item("5").Specific, SAPbouiCOM.EditText).Value = "A9"
            it.Items.Item("1").Click()
            Assert.Equal(New Object() {"Article 1", "F100"}, h.Rows("SELECT ""ItemName"", ""CardCode"" FROM OITM WHERE ""ItemCode""='A9'").Single)
            it.Items.Item("1").Click()
            Dim deadline As Date = Now.AddSeconds(30)
            ' The add-on brings the item back on its own thread.
            While Not GridRows(s, "ZeGrid", "Nouveau code", "Nouvelle désignation")(0).SequenceEqual(New Object() {"A9", "Article 1"})
                Assert.True(Now < deadline, "the new item did not come back onto the line")
                Threading.Thread.Sleep(50)
            End While

            Dim before As Integer = h.App.Messages.Count
            s.Items.Item("bUpdate").Click()
            deadline = Now.AddSeconds(60)
            While Not h.App.Messages.Skip(before).Any(Function(m) m.StartsWith("Les devis suivants ont été mis à jour"))
                Assert.True(Now < deadline, "no end after Mettre à jour")
                Threading.Thread.Sleep(50)
            End While
            ' The new item in place of the generic one on the purchase and the sales quotation.
            For Each d As Object() In {New Object() {"PQT1", pqt(0)}, New Object() {"QUT1", qut}}
                Assert.Equal(New Object() {"A9", "A2"}, h.Rows("SELECT ""ItemCode"" FROM " & CStr(d(0)) & " WHERE ""DocEntry""=@p0 ORDER BY ""VisOrder""", d(1)).Select(Function(r) r(0)).ToArray)
            Next
            Assert.Equal(New List(Of Object()) From {New Object() {"OK", 5.0}, New Object() {"OK", 6.0}},
                         h.Rows("SELECT ""U_MG2S_StatutHA"", ""U_MG2S_PrixHA"" FROM PQT1 WHERE ""DocEntry""=@p0 ORDER BY ""LineNum""", pqt(0)))
            Assert.Equal(New List(Of Object()) From {New Object() {5.0, 5.0, 10.0}, New Object() {6.0, 6.0, 12.0}},
                         h.Rows("SELECT ""U_MG2S_PrixHA"", ""GrossBuyPr"", ""Price"" FROM QUT1 WHERE ""DocEntry""=@p0 ORDER BY ""LineNum""", qut))
            Assert.DoesNotContain(h.App.Messages, Function(m) m.Contains("Invalid Form"))

            ' Line 2's new code A1 typed, not loaded: the update stops on its error and frees both documents. Loaded (double
            ' click), with the quotation's first line closed (turned into an order) since the window opened: the change
            ' stops with its message and is rolled back.
            Assert.True(h.App.RaiseRightClickEvent(New SAPbouiCOM.ContextMenuInfo With {.FormUID = OpenDocument(h, "2320", CInt(pqt(1))).UniqueID, .ItemUID = "38"}, "MG2S_MAJpx"))
            s = h.App.Forms.ActiveForm
            Dim grid As SAPbouiCOM.Grid = s.Items.Item("ZeGrid").Specific
            Dim code As SAPbouiCOM.GridColumn = grid.Columns.Item("Nouveau code")
            code.Click(1)
            grid.DataTable.SetValue("Nouveau code", 1, "A1")
            Assert.StartsWith("ModuleAchat_frmLineAchat.dovalidation", PressAndWait(h, s, "bUpdate", Function(m) m.StartsWith("ModuleAchat_frmLineAchat.dovalidation")))
            code.Click(1, True)
            h.Exec("UPDATE QUT1 SET ""LineStatus""='C' WHERE ""DocEntry""=@p0 AND ""VisOrder""=0", qut)
            Assert.Equal("Le devis n°1 est partiellement cloturé. Il n'est pas possible de modifier les articles.",
                         PressAndWait(h, s, "bUpdate", Function(m) m.Contains("cloturé. Il n'est pas") OrElse m.StartsWith("Mise à jour des prix impossible")))
            For Each d As Object() In {New Object() {"PQT1", pqt(0)}, New Object() {"QUT1", qut}}
                Assert.Equal(New Object() {"A9", "A2"}, h.Rows("SELECT ""ItemCode"" FROM " & CStr(d(0)) & " WHERE ""DocEntry""=@p0 ORDER BY ""VisOrder""", d(1)).Select(Function(r) r(0)).ToArray)
            Next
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
