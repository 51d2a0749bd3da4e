Imports Xunit
Imports B1_SolriTix_BaseRefLib
Imports B1_SolriTix_BaseRefLib.clsObjectForBaseRef

''' <summary>clsUserTableForBaseRef.ImportToSAP: the rows of a user table, keyed by their Code.</summary>
Public Class UserTableTests

    <Fact>
    Public Sub Code_and_Name_alone_update_a_row_and_add_one()
        Using h As New LibHost
            h.Exec("INSERT INTO ""@MG2S_DVT_RECOD_REF"" (""Code"", ""Name"") VALUES ('1', 'Ancien')")
            Dim o As New clsUserTableForBaseRef("MG2S_DVT_RECOD_REF", "BaseRefTests", h.Comp, h.Ado, AddressOf h.StatusBar)
            o.LoadFile(h.File("n.csv", "Code;Name", "1;Nouveau", "2;Autre"), LibHost.Fmt(";"))
            o.MappageDefinition(enImportObjectType.eUserTable).Apply()
            Dim preview As New System.Data.DataTable
            Assert.True(o.TranscoddedLoad(preview, True), o.LastImportErrors)
            Assert.True(o.ImportToSAP(preview), CStr(preview.Rows(0)("Détail")))
            Assert.Equal("Nouveau", MG2S_SBOClass.SBOTools.GetSelect("SELECT ""Name"" FROM ""@MG2S_DVT_RECOD_REF"" WHERE ""Code""='1'"))
            Assert.Equal("Autre", MG2S_SBOClass.SBOTools.GetSelect("SELECT ""Name"" FROM ""@MG2S_DVT_RECOD_REF"" WHERE ""Code""='2'"))
        End Using
    End Sub
End Class
