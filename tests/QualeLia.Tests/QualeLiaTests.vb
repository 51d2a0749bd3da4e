Imports Xunit

''' <summary>Jobs 11-13 of 003_QualeLia through the plug-in as its host and the client's events drive it.</summary>
Public Class QualeLiaTests
    ''' <summary>
    ''' TypeEx of the tool's form. LoadFilter also adds it to the ITEM_PRESSED and FORM_CLOSE
    ''' filters.
    ''' </summary>
    Private Const Tool As String = "SYMETIX_frmupdl"

    <Fact>
    Public Sub CheckInstall_CreatesTableAndFields_AndCopiesOldRulesOnce()
        ' The host is built with pInstall False, so the test calls CheckInstall itself and can set
        ' up the old rule table first.
        Using h As New QualeLiaHost(False)
            Dim udt As SAPbobsCOM.UserTablesMD = h.Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            ' An old rule table with FormType, ZUNAME and SQL_CHECK fields, holding one rule: form
            ' 139, field Remarque.
            udt.TableName = "MG2S_MAJ_ZUFORM" : udt.TableDescription = "Anciennes règles"
            Assert.Equal(0, udt.Add())
            For Each f As String In {"FormType", "ZUNAME", "SQL_CHECK"}
                Dim uf As SAPbobsCOM.UserFieldsMD = h.Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                uf.TableName = "MG2S_MAJ_ZUFORM" : uf.Name = f : uf.Description = f : uf.Size = 50
                Assert.Equal(0, uf.Add())
            Next
            h.Exec("INSERT INTO ""@MG2S_MAJ_ZUFORM"" (""Code"", ""Name"", ""U_FormType"", ""U_ZUNAME"") VALUES ('1', '1', '139', 'Remarque')")

            Dim modif As Boolean = False
            ' modif is set to True because CheckInstall created something.
            Assert.True(h.Ext.CheckInstall(modif), h.Ext.LastErrorDesc)
            Assert.True(modif)
            ' The new rule table gets six fields, listed here in creation order by FieldID.
            Assert.Equal({"FormType", "SQL_FieldName", "DI_PropName", "FieldDescr", "SQL_CHECK", "UPDZU_CLOSEDLINE"}, h.Col("SELECT ""AliasID"" FROM CUFD WHERE ""TableID""='@SYMETIX_DIMAJ_DOCL' ORDER BY ""FieldID""").Select(Function(o) CStr(o)).ToArray)
            ' FormType gets 21 valid values, the same count LoadFilter puts in the right-click
            ' filter.
            Assert.Equal(21, h.Col("SELECT 1 FROM UFD1 T0 INNER JOIN CUFD T1 ON T1.""TableID""=T0.""TableID"" AND T1.""FieldID""=T0.""FieldID"" WHERE T1.""AliasID""='FormType' AND T0.""TableID""='@SYMETIX_DIMAJ_DOCL'").Count)
            ' The old rule is copied, with ZUNAME landing in U_SQL_FieldName.
            Assert.Equal({"139|Remarque"}, h.Col("SELECT ""U_FormType"" || '|' || ""U_SQL_FieldName"" FROM ""@SYMETIX_DIMAJ_DOCL""").ToArray)

            ' A second start creates nothing and copies nothing again.
            h.Exec("INSERT INTO ""@MG2S_MAJ_ZUFORM"" (""Code"", ""Name"", ""U_FormType"", ""U_ZUNAME"") VALUES ('2', '2', '149', 'Remarque')")
            modif = False
            Assert.True(h.Ext.CheckInstall(modif), h.Ext.LastErrorDesc)
            Assert.False(modif)
            ' Still the single rule from the first copy.
            Assert.Single(h.Col("SELECT 1 FROM ""@SYMETIX_DIMAJ_DOCL"""))
        End Using
    End Sub

    <Fact>
    Public Sub LoadFilter_MergesItsFormTypesIntoTheFiltersAlreadySet()
        Using h As New QualeLiaHost(False)
            Dim filters As New SAPbouiCOM.EventFilters
            ' Filters set beforehand for another use: right click on 139 and item pressed on
            ' OTHER.
            filters.Add(SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK).AddEx("139")
            filters.Add(SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED).AddEx("OTHER")
            h.App.SetFilter(filters)
            Assert.True(h.Ext.CheckInstall(False))
            ' LoadFilter must add to these filters, not replace them.
            Assert.True(h.Ext.LoadFilter(), h.Ext.LastErrorDesc)

            ' Lists the form types of the filter for event t. Single fails if the event appears in
            ' two filters, so merging must not duplicate an event.
            Dim types = Function(t As SAPbouiCOM.BoEventTypes)
                            Dim f As SAPbouiCOM.EventFilter = h.App.GetFilter().Cast(Of SAPbouiCOM.EventFilter).Single(Function(x) x.EventType = t)
                            Return Enumerable.Range(0, f.Count).Select(Function(i) f.Item(i).StringValue).ToList
                        End Function
            ' Four events: right click, form data load, item pressed and form close.
            Assert.Equal(4, h.App.GetFilter().Count)
            Assert.Equal(21, types(SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK).Count)
            ' The 139 set beforehand stays first in the merged list.
            Assert.Equal("139", types(SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK)(0))
            ' Form data load gets the same form types as right click.
            Assert.Equal(types(SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK).OrderBy(Function(s) s), types(SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD).OrderBy(Function(s) s))
            ' OTHER is kept and the tool's type is appended after it.
            Assert.Equal({"OTHER", Tool}, types(SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED))
            Assert.Equal({Tool}, types(SAPbouiCOM.BoEventTypes.et_FORM_CLOSE))
        End Using
    End Sub

    <Fact>
    Public Sub Tool_UpdatesAQuotationLineThroughSql()
        Using h As New QualeLiaHost()
            ' R1's description becomes its column caption. R2, added below without one, shows that
            ' a description is optional.
            h.AddRule("R1", "149", "Remarque", descr:="Remarque de ligne")
            ' A rule on a date field of the lines.
            Dim uf As SAPbobsCOM.UserFieldsMD = h.Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' A date-typed line field, to check that a date value is written back.
            uf.TableName = "INV1" : uf.Name = "DateLiv" : uf.Description = "Date de livraison" : uf.Type = SAPbobsCOM.BoFieldTypes.db_Date
            Assert.Equal(0, uf.Add())
            h.AddRule("R2", "149", "DateLiv")
            Dim qut As Integer = h.AddDoc(SAPbobsCOM.BoObjectTypes.oQuotations, {"A1", "A2"})
            Dim f As SAPbouiCOM.Form = h.OpenTool(SAPbouiCOM.BoFormObjectEnum.fo_Quotation, qut)
            Assert.Equal(Tool, f.TypeEx)
            ' The quotation form maps to table QUT. With no rule giving a DI property, UseDIAPI is
            ' N and the lines are written through SQL.
            Assert.Equal("QUT", f.DataSources.UserDataSources.Item("TableName").ValueEx)
            Assert.Equal("N", f.DataSources.UserDataSources.Item("UseDIAPI").ValueEx)
            Dim g As SAPbouiCOM.Grid = QualeLiaHost.Grid(f)
            ' One grid row per document line.
            Assert.Equal(2, g.Rows.Count)
            Assert.Equal("Remarque de ligne", g.Columns.Item("R1").TitleObject.Caption)
            Assert.True(g.Columns.Item("R1").Editable)
            ' Rule columns are editable and LineNum is not.
            Assert.False(g.Columns.Item("LineNum").Editable)

            g.DataTable.SetValue("R1", 1, "Fragile")
            g.DataTable.SetValue("R2", 1, #12/24/2026#)
            f.Items.Item("1").Click()
            Assert.Equal({"", "Fragile"}, h.Col("SELECT ""U_Remarque"" FROM QUT1 WHERE ""DocEntry""=@p0 ORDER BY ""LineNum""", qut).ToArray)
            Assert.Equal(New Object() {#12/24/2026#}, h.Col("SELECT ""U_DateLiv"" FROM QUT1 WHERE ""DocEntry""=@p0 AND ""LineNum""=1", qut).ToArray)
            ' After a successful save the form goes back to OK mode.
            Assert.Equal(SAPbouiCOM.BoFormMode.fm_OK_MODE, f.Mode)

            ' A change left when the form is closed is saved on "Oui".
            g.DataTable.SetValue("R1", 0, "Haut")
            ' Answer 1 ("Oui") is queued for the question raised when the form closes with a
            ' change left.
            h.App.NextAnswers.Enqueue(1)
            f.Close()
            Assert.Equal({"Haut", "Fragile"}, h.Col("SELECT ""U_Remarque"" FROM QUT1 WHERE ""DocEntry""=@p0 ORDER BY ""LineNum""", qut).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub Tool_UpdatesAnOrderThroughTheDIUpdate()
        Using h As New QualeLiaHost()
            h.AddRule("R1", "139", "Remarque")
            ' A rule on Dscription with the DI property ItemDescription makes UseDIAPI Y, so the
            ' lines are saved through the DI document update.
            h.AddRule("D1", "139", "Dscription", diProp:="ItemDescription")
            Dim rdr As Integer = h.AddDoc(SAPbobsCOM.BoObjectTypes.oOrders, {"A1", "A2"})
            Dim f As SAPbouiCOM.Form = h.OpenTool(SAPbouiCOM.BoFormObjectEnum.fo_Order, rdr)
            Assert.Equal("Y", f.DataSources.UserDataSources.Item("UseDIAPI").ValueEx)
            Dim g As SAPbouiCOM.Grid = QualeLiaHost.Grid(f)
            ' The D1 column is loaded from Dscription, which AddDoc set to "Article A2".
            Assert.Equal("Article A2", g.DataTable.GetValue("D1", 1))
            g.DataTable.SetValue("R1", 1, "Urgent")
            g.DataTable.SetValue("D1", 1, "Article A2 rouge")
            f.Items.Item("1").Click()
            Assert.Equal({"|Article A1", "Urgent|Article A2 rouge"}, h.Col("SELECT COALESCE(""U_Remarque"", '') || '|' || ""Dscription"" FROM RDR1 WHERE ""DocEntry""=@p0 ORDER BY ""LineNum""", rdr).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub Tool_KeepsClosedLinesReadOnlyForTheRulesThatDoNotAllowThem()
        Using h As New QualeLiaHost()
            ' R1 refuses closed lines. D1 keeps the default Y.
            h.AddRule("R1", "149", "Remarque", closedLine:="N")
            h.AddRule("D1", "149", "Dscription", diProp:="ItemDescription")
            Dim qut As Integer = h.AddDoc(SAPbobsCOM.BoObjectTypes.oQuotations, {"A1", "A2"})
            h.AddDoc(SAPbobsCOM.BoObjectTypes.oOrders, {"A1"}, 23, qut)
            Dim dt As SAPbouiCOM.DataTable = QualeLiaHost.Grid(h.OpenTool(SAPbouiCOM.BoFormObjectEnum.fo_Quotation, qut)).DataTable
            Assert.Equal("C", dt.GetValue("LineStatus", 0))
            ' Editing R1 on the closed line throws. The open line accepts it, and D1 accepts the
            ' closed line.
            Assert.Throws(Of Runtime.InteropServices.COMException)(Sub() dt.SetValue("R1", 0, "Trop tard"))
            dt.SetValue("R1", 1, "Encore ouverte")
            dt.SetValue("D1", 0, "Article A1 bis")
        End Using
    End Sub

    <Fact>
    Public Sub Tool_CarriesAChangedValueToTheTargetDocument()
        Using h As New QualeLiaHost()
            h.AddRule("R1", "149", "Remarque")
            Dim qut As Integer = h.AddDoc(SAPbobsCOM.BoObjectTypes.oQuotations, {"A1", "A2"})
            Dim rdr As Integer = h.AddDoc(SAPbobsCOM.BoObjectTypes.oOrders, {"A1", "A2"}, 23, qut)
            Dim f As SAPbouiCOM.Form = h.OpenTool(SAPbouiCOM.BoFormObjectEnum.fo_Quotation, qut)
            ' The person ticks "documents cibles" (the check box's data source).
            f.DataSources.UserDataSources.Item("chTarget").ValueEx = "Y"
            QualeLiaHost.Grid(f).DataTable.SetValue("R1", 0, "Cadeau")
            f.Items.Item("1").Click()
            Assert.Equal({"Cadeau", ""}, h.Col("SELECT COALESCE(""U_Remarque"", '') FROM RDR1 WHERE ""DocEntry""=@p0 ORDER BY ""LineNum""", rdr).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub Tool_CarriesAChangedValueToBaseLinesOfTheSameQuantityOnly_AndListsTheOthers()
        Using h As New QualeLiaHost()
            h.AddRule("R1", "139", "Remarque")
            Dim qut As Integer = h.AddDoc(SAPbobsCOM.BoObjectTypes.oQuotations, {"A1", "A2"})
            Dim rdr As Integer = h.AddDoc(SAPbobsCOM.BoObjectTypes.oOrders, {"A1", "A2"}, 23, qut, {2, 1})
            Dim f As SAPbouiCOM.Form = h.OpenTool(SAPbouiCOM.BoFormObjectEnum.fo_Order, rdr)
            ' The person ticks "documents de base" (the check box's data source).
            f.DataSources.UserDataSources.Item("chBases").ValueEx = "Y"
            QualeLiaHost.Grid(f).DataTable.SetValue("R1", 0, "Vérifié")
            QualeLiaHost.Grid(f).DataTable.SetValue("R1", 1, "Vérifié")
            f.Items.Item("1").Click()
            Assert.Equal({"Vérifié", "Vérifié"}, h.Col("SELECT ""U_Remarque"" FROM RDR1 WHERE ""DocEntry""=@p0 ORDER BY ""LineNum""", rdr).ToArray)
            Assert.Equal({"Vérifié", ""}, h.Col("SELECT COALESCE(""U_Remarque"", '') FROM QUT1 WHERE ""DocEntry""=@p0 ORDER BY ""LineNum""", qut).ToArray)
            ' The skipped base line is listed with its document number and 1-based line: LineNum 1
            ' shows as "Ligne 2".
            Assert.Contains(h.App.Messages, Function(m) m.Contains("Devis client n° 1(Ligne 2)"))
        End Using
    End Sub

    <Fact>
    Public Sub Tool_RefusesTheSaveWhenARuleCheckAnswers_AndRollsBackEveryDocument()
        Using h As New QualeLiaHost()
            ' The check returns a message once the written Remarque is X, with $[DocEntry] and
            ' $[LineNum] filled in per line. Since the message appears, the check runs after the
            ' write and before the commit.
            h.AddRule("R1", "149", "Remarque", check:="SELECT 'Mot interdit' FROM QUT1 WHERE ""DocEntry""=$[DocEntry] AND ""LineNum""=$[LineNum] AND ""U_Remarque""='X'")
            Dim qut As Integer = h.AddDoc(SAPbobsCOM.BoObjectTypes.oQuotations, {"A1"})
            Dim rdr As Integer = h.AddDoc(SAPbobsCOM.BoObjectTypes.oOrders, {"A1"}, 23, qut)
            Dim f As SAPbouiCOM.Form = h.OpenTool(SAPbouiCOM.BoFormObjectEnum.fo_Quotation, qut)
            f.DataSources.UserDataSources.Item("chTarget").ValueEx = "Y"
            QualeLiaHost.Grid(f).DataTable.SetValue("R1", 0, "X")
            f.Items.Item("1").Click()
            Assert.Contains(h.App.Messages, Function(m) m.Contains("Mot interdit"))
            ' Both the quotation and the target order are rolled back.
            Assert.Equal({""}, h.Col("SELECT COALESCE(""U_Remarque"", '') FROM QUT1 WHERE ""DocEntry""=@p0", qut).ToArray)
            Assert.Equal({""}, h.Col("SELECT COALESCE(""U_Remarque"", '') FROM RDR1 WHERE ""DocEntry""=@p0", rdr).ToArray)
            ' The form stays in update mode with no transaction left open, so the person can fix
            ' the value and save again.
            Assert.Equal(SAPbouiCOM.BoFormMode.fm_UPDATE_MODE, f.Mode)
            Assert.False(h.Comp.InTransaction)
        End Using
    End Sub

    <Fact>
    Public Sub Entry_IsEnabledOnlyWhenARuleOfTheFormTypeHasAnExistingLineColumn()
        Using h As New QualeLiaHost()
            ' The rules cover four cases: 139 on an existing column, 149 on a column that does not
            ' exist, 133 with a DI property but an unknown column, and 140 on the existing
            ' Dscription with a DI property.
            h.AddRule("R1", "139", "Remarque")
            h.AddRule("R2", "149", "Inconnu")
            h.AddRule("D1", "133", "Inconnu", diProp:="ItemDescription")
            h.AddRule("D2", "140", "Dscription", diProp:="ItemDescription")
            ' The quotation's only rule names a missing column, so the entry is not enabled and
            ' OpenTool returns Nothing.
            Assert.Null(h.OpenTool(SAPbouiCOM.BoFormObjectEnum.fo_Quotation, h.AddDoc(SAPbobsCOM.BoObjectTypes.oQuotations, {"A1"})))
            ' A DI property does not enable the entry when the column itself does not exist.
            Assert.Null(h.OpenTool(SAPbouiCOM.BoFormObjectEnum.fo_Invoice, h.AddDoc(SAPbobsCOM.BoObjectTypes.oInvoices, {"A1"})))
            Assert.DoesNotContain(Enumerable.Range(0, h.App.Forms.Count).Select(Function(i) h.App.Forms.Item(i).TypeEx), Function(t) t = Tool)
            ' The delivery rule's Dscription column exists, so the entry opens the tool.
            Assert.Equal(Tool, h.OpenTool(SAPbouiCOM.BoFormObjectEnum.fo_DeliveryNotes, h.AddDoc(SAPbobsCOM.BoObjectTypes.oDeliveryNotes, {"A1"})).TypeEx)
        End Using
    End Sub
End Class
