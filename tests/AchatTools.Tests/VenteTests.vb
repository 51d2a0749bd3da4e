Imports System.Threading
Imports Xunit

''' <summary>Job 15: the free-goods rules window of the Vente module, from 006's start and its menu.</summary>
Public Class VenteTests

    ''' <summary>The company as a previous start left it (the add-on's parameter table, as its install file
    ''' dvtc_Achats.o1umd defines it) with free goods switched on, and the items and customer that the rules name.</summary>
    Private Shared Sub FreeGoodsOn(ByVal h As AchatToolsHost)
        Dim o1umd As New Xml.XmlDocument
        o1umd.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dvtc_Achats.o1umd"))
        For Each t As Xml.XmlElement In o1umd.SelectNodes("/o1umd/table[@name!='MG2S_DVTC_PARAMS']")
            t.ParentNode.RemoveChild(t)
        Next
        Dim file As String = h.File & ".o1umd"
        o1umd.Save(file)
        Dim c As New SAPbobsCOM.Company With {.CompanyDB = h.File}
        c.Connect()
        MG2S_SBOClass.SBOTools.SBOcomp = c
        MG2S_SBOClass.SBOTools.CheckInstall(file, True)
        c.Disconnect()
        IO.File.Delete(file)
        h.Exec("INSERT INTO ""@MG2S_DVTC_PARAMS"" (""Code"", ""Name"", ""U_GratuitesActif"") VALUES ('1', '1', @p0)", "Y")
        For Each it As String() In {New String() {"A1", "Vin rouge"}, New String() {"A2", "Verre"}, New String() {"A3", "Vin blanc"}}
            h.Exec("INSERT INTO OITM (""ItemCode"", ""ItemName"") VALUES (@p0, @p1)", it(0), it(1))
        Next
        h.Exec("INSERT INTO OCRD (""CardCode"", ""CardName"", ""CardType"") VALUES (@p0, @p1, 'C')", "C1", "Cave du port")
    End Sub

    ''' <summary>Opens the window from its menu (the free-goods table installed by 006's start); returns it once
    ''' its rules are loaded.</summary>
    Private Shared Function OpenWindow(ByVal h As AchatToolsHost) As SAPbouiCOM.Form
        Assert.True(h.Rows("SELECT 1 FROM CUFD WHERE ""TableID"" = '@IXVINOR_SELRETIA_GRATUITS' AND ""AliasID"" = 'DivCode'").Count = 1, String.Join(" | ", h.App.Messages))
        Assert.True(h.App.Menus.Item("2048").SubMenus.Exists("MG2S_SolriTix_Grt"))
        h.App.ActivateMenuItem("MG2S_SolriTix_Grt")
        Dim f As SAPbouiCOM.Form = h.App.Forms.ActiveForm
        Assert.StartsWith("IXVINOR_GRT", f.UniqueID)
        ' The rules are read on a thread of their own; the choose-from-lists are bound at its end.
        Dim g As SAPbouiCOM.Grid = f.Items.Item("gGratuit").Specific
        Dim deadline As Date = Now.AddSeconds(20)
        While g.DataTable.Rows.Count = 0 OrElse g.Columns.Count = 0 OrElse CType(g.Columns.Item("Division"), SAPbouiCOM.EditTextColumn).ChooseFromListUID <> "CFL_6"
            If Now > deadline Then Throw New Exception("the rules were not loaded: " & String.Join(" | ", h.App.Messages))
            Thread.Sleep(20)
        End While
        Return f
    End Function

    ''' <summary>A new rule on the window's blank last line: items and customer chosen in their lists, dates and
    ''' quantities typed.</summary>
    Private Shared Sub EnterRule(ByVal g As SAPbouiCOM.Grid, ByVal row As Integer, ByVal pArtRef As String)
        CType(g.Columns.Item("Article référent"), SAPbouiCOM.EditTextColumn).ChooseFromList(row, pArtRef)
        CType(g.Columns.Item("Article gratuit"), SAPbouiCOM.EditTextColumn).ChooseFromList(row, "A2")
        CType(g.Columns.Item("Client"), SAPbouiCOM.EditTextColumn).ChooseFromList(row, "C1")
        g.DataTable.SetValue("Date de début", row, #2/1/2026#)
        g.DataTable.SetValue("Date de fin", row, #3/31/2026#)
        g.DataTable.SetValue("Qté du référent", row, 6)
        g.DataTable.SetValue("Quantité du gratuit", row, 2)
    End Sub

    ''' <summary>Stores a rule as the window saves it.</summary>
    Private Shared Sub StoreRule(ByVal h As AchatToolsHost, ByVal pCode As String, ByVal pArtRef As String, ByVal pQteRef As Double, ByVal pArtGratuit As String, ByVal pQteGratuit As Double)
        h.Exec("INSERT INTO ""@IXVINOR_SELRETIA_GRATUITS"" (""Code"", ""Name"", ""U_DateDeb"", ""U_DateFin"", ""U_ArtRef"", ""U_QteRef"", ""U_ArtGratuit"", ""U_QteGratuit"", " &
               """U_CardCode"", ""U_GrpCode"", ""U_SSGrpCode"", ""U_DivCode"") VALUES (@p0, @p0, '2026-01-01', '2026-12-31', @p1, @p2, @p3, @p4, '', '', '', '')", pCode, pArtRef, pQteRef, pArtGratuit, pQteGratuit)
    End Sub

    Private Shared Function Saved(ByVal h As AchatToolsHost) As List(Of Object())
        Return h.Rows("SELECT ""Code"", ""U_ArtRef"", ""U_QteRef"", ""U_ArtGratuit"", ""U_QteGratuit"", ""U_CardCode"", ""U_DateDeb"", ""U_DateFin"" " &
                      "FROM ""@IXVINOR_SELRETIA_GRATUITS"" ORDER BY ""Code""")
    End Function

    <Fact>
    Public Sub MenuOpensStoredRules_RuleEnteredInGridIsSavedWithOK()
        Dim h As New AchatToolsHost(AddressOf FreeGoodsOn)
        Try
            ' No rule yet: the window opens on one blank line, where the first rule is entered.
            Dim f As SAPbouiCOM.Form = OpenWindow(h)
            Dim g As SAPbouiCOM.Grid = f.Items.Item("gGratuit").Specific
            Assert.Equal(1, g.DataTable.Rows.Count)
            EnterRule(g, 0, "A3")
            ' The list opened again on the item and closed without a choice keeps it.
            CType(g.Columns.Item("Article référent"), SAPbouiCOM.EditTextColumn).ChooseFromList(0)
            Assert.Equal("A3", g.DataTable.GetValue("Article référent", 0))
            Assert.Equal("Vin blanc", g.DataTable.GetValue("Désignation du référent", 0))
            Assert.Equal("Cave du port", g.DataTable.GetValue("Nom Client", 0))
            ' A line complete with both items and quantities gets the next blank line.
            Assert.Equal(2, g.DataTable.Rows.Count)
            f.Items.Item("1").Click()
            Assert.Equal(New Object() {"0", "A3", 6.0, "A2", 2.0, "C1", #2/1/2026#, #3/31/2026#}, Assert.Single(Saved(h)))

            ' Opened again: the stored rule (ordered by referent item) with its names, then a blank line.
            StoreRule(h, "1", "A1", 10, "A2", 1)
            f = OpenWindow(h)
            g = f.Items.Item("gGratuit").Specific
            Dim dt As SAPbouiCOM.DataTable = g.DataTable
            Assert.Equal(3, dt.Rows.Count)
            Assert.Equal(New Object() {"A1", "Vin rouge", 10.0, "A2", "Verre", 1.0}, {dt.GetValue("Article référent", 0), dt.GetValue("Désignation du référent", 0),
                         dt.GetValue("Qté du référent", 0), dt.GetValue("Article gratuit", 0), dt.GetValue("Désignation du gratuit", 0), dt.GetValue("Quantité du gratuit", 0)})
            Assert.Equal("Cave du port", dt.GetValue("Nom Client", 1))
            Assert.Equal("", dt.GetValue("Article référent", 2))
            Assert.False(g.Columns.Item("Nom Client").Editable)

            ' A rule entered on the blank line; OK writes the grid back (codes renumbered in grid order).
            EnterRule(g, 2, "A1")
            f.Items.Item("1").Click()
            Dim rows As List(Of Object()) = Saved(h)
            Assert.Equal(3, rows.Count)
            Assert.Equal(New Object() {"0", "A1", 10.0, "A2", 1.0, "", #1/1/2026#, #12/31/2026#}, rows(0))
            Assert.Equal(New Object() {"1", "A3", 6.0, "A2", 2.0, "C1", #2/1/2026#, #3/31/2026#}, rows(1))
            Assert.Equal(New Object() {"2", "A1", 6.0, "A2", 2.0, "C1", #2/1/2026#, #3/31/2026#}, rows(2))
        Finally
            h.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub FailingSave_RollsBack_KeepsWindowInUpdateModeWithItsMessage()
        Dim h As New AchatToolsHost(AddressOf FreeGoodsOn)
        Try
            StoreRule(h, "0", "A1", 10, "A2", 1)
            Dim f As SAPbouiCOM.Form = OpenWindow(h)
            Dim g As SAPbouiCOM.Grid = f.Items.Item("gGratuit").Specific
            ' The database refuses the new rule's row.
            h.Exec("CREATE TRIGGER ""refus"" BEFORE INSERT ON ""@IXVINOR_SELRETIA_GRATUITS"" WHEN NEW.""U_ArtRef"" = 'A3' BEGIN SELECT RAISE(ABORT, 'ligne refusée'); END")
            EnterRule(g, 1, "A3")
            f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
            Dim before As Integer = h.App.Messages.Count

            f.Items.Item("1").Click()
            Assert.Equal(SAPbouiCOM.BoFormMode.fm_UPDATE_MODE, f.Mode)
            Dim said As List(Of String) = h.App.Messages.Skip(before).ToList
            Assert.Contains(said, Function(s) s.StartsWith("frmGratuits.saveGratuite : ") AndAlso s.Contains("ligne refusée"))
            Assert.Contains("B1SolriTixAchatTools : saveGratuite : La sauvegarde a été annulée car il doit y avoir des champs manquants", said)
            ' The emptying of the table is undone with the rest: the stored rule stays.
            Assert.Equal("A1", Assert.Single(Saved(h))(1))
            Assert.Same(f, h.App.Forms.Item(f.UniqueID))
        Finally
            h.Dispose()
        End Try
    End Sub

End Class
