Imports B1_SolriTix_Achat_Tools
Imports Xunit

''' <summary>Job 14: 006 started as the client starts it, on a fresh company file.</summary>
Public Class StartTests

    <Fact>
    Public Sub Start_LoadsModules_AddsMenus_RoutesEvents_EndsOnShutDown()
        Dim h As New AchatToolsHost
        Try
            Dim names As New List(Of String)
            For Each m As clsModules In clsModules.Modules
                names.Add(m.ModuleName)
            Next
            Assert.Equal(New String() {"Ventes (module)", "Achats", "Base Référence Articles"}, names.ToArray)
            Assert.Equal("B1SolriTixAchatTools", clsModules.AppName)
            Assert.Same(h.App, clsModules.sboapp)

            ' Installed (Achat's user tables, the SQL objects), and reported each module's failures with its
            ' getLastError: Vente reads Achat's parameters before Achat installs them.
            Assert.NotEmpty(h.Rows("SELECT 1 FROM OUTB WHERE ""TableName""='MG2S_DVTC_PARAMS'"))
            Assert.Contains(h.App.Messages, Function(s) s.StartsWith("B1SolriTixAchatTools : Ventes (module) : installation : #Err:-1 : "))
            Assert.DoesNotContain(h.App.Messages, Function(s) s.Contains("installation SQL"))

            ' The base reference's menus (the manager is a superuser: the SQL reinstall entry too); not Vente's
            ' free-goods entry, as free goods are not switched on (U_GratuitesActif); Achat's entries are on the
            ' documents' context menus.
            Assert.False(h.App.Menus.Exists("MG2S_SolriTix_Grt"))
            For Each uid As String In New String() {"IXVINOR_DVT_REF_MainMenu", "IXVINOR_DVT_REF_Imp", "IXVINOR_DVT_REF_Article", "IXVINOR_DVT_REF_Prix",
                                                    "IXVINOR_DVT_REF_Trad", "IXVINOR_DVT_REF_TU", "IXVINOR_DVT_REF_MAINT", "IXVINOR_DVT_REF_RECOD", "IXVINOR_DVT_REF_INSTSQL"}
                Assert.True(h.App.Menus.Exists(uid), uid)
            Next

            ' A menu event reaches the module: it asks, then reinstalls the SQL objects and reports how it went; the
            ' other modules find the client's main menu form active (no window open).
            Dim before As Integer = h.App.Messages.Count
            h.App.ActivateMenuItem("IXVINOR_DVT_REF_INSTSQL")
            Dim said As List(Of String) = h.App.Messages.Skip(before).ToList
            Assert.Contains("Confirmez vous la réinstallation des procédures SQL ?", said)
            Assert.Contains("Procedures SQL ré-installées", said)
            Assert.DoesNotContain(said, Function(s) s.Contains("SBOapp_MenuEvent"))
        Finally
            h.Dispose()
        End Try
        Assert.False(h.AddOn.IsAlive)
        Assert.Null(h.AddOnError)
    End Sub

End Class
