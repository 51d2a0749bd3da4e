Imports Xunit
Imports B1_SolriTix_BaseRefLib
Imports B1_SolriTix_BaseRefLib.clsObjectForBaseRef

''' <summary>clsUserTableForBaseRef: ImportToSAP writes the rows of a user table, keyed by their Code; a mapping is saved for its table.</summary>
Public Class UserTableTests

    <Fact>
    Public Sub Code_and_Name_alone_update_a_row_and_add_one()
        Using h As New LibHost
            ' Code 1 already exists with the name "Ancien".
            h.Exec("INSERT INTO ""@MG2S_DVT_RECOD_REF"" (""Code"", ""Name"") VALUES ('1', 'Ancien')")
            Dim o As New clsUserTableForBaseRef("MG2S_DVT_RECOD_REF", "BaseRefTests", h.Comp, h.Ado, AddressOf h.StatusBar)
            ' The file maps only Code and Name. Code 1 must be updated to Nouveau and Code 2
            ' added.
            o.LoadFile(h.File("n.csv", "Code;Name", "1;Nouveau", "2;Autre"), LibHost.Fmt(";"))
            ' The calls run in this order: LoadFile, then the user-table mapping applied, then
            ' TranscoddedLoad filling the preview, then ImportToSAP.
            o.MappageDefinition(enImportObjectType.eUserTable).Apply()
            Dim preview As New System.Data.DataTable
            Assert.True(o.TranscoddedLoad(preview, True), o.LastImportErrors)
            ' On failure, the message shown is the first preview row's "Détail".
            Assert.True(o.ImportToSAP(preview), CStr(preview.Rows(0)("Détail")))
            Assert.Equal("Nouveau", MG2S_SBOClass.SBOTools.GetSelect("SELECT ""Name"" FROM ""@MG2S_DVT_RECOD_REF"" WHERE ""Code""='1'"))
            Assert.Equal("Autre", MG2S_SBOClass.SBOTools.GetSelect("SELECT ""Name"" FROM ""@MG2S_DVT_RECOD_REF"" WHERE ""Code""='2'"))
        End Using
    End Sub

    <Fact>
    Public Sub Saving_a_mapping_keeps_the_one_of_the_same_name_saved_for_another_table()
        Using h As New LibHost
            ' A mapping named M already exists, saved for the other table @MG2S_DVT_PARAM_REF.
            h.Exec("INSERT INTO ""@IXVINOR_DVT_MAPS"" (""Code"", ""Name"", ""U_MAP_NAME"", ""U_MAP_TYPE"", ""U_TABLENAME"", ""U_TARGET"", ""U_SOURCE"") VALUES ('1', '1', 'M', 'TU', '@MG2S_DVT_PARAM_REF', 'Code', 'Code')")
            Dim o As New clsUserTableForBaseRef("MG2S_DVT_RECOD_REF", "BaseRefTests", h.Comp, h.Ado, AddressOf h.StatusBar)
            o.LoadFile(h.File("n.csv", "Code;Name", "1;Nouveau"), LibHost.Fmt(";"))
            ' Saves a mapping also named M, this time for @MG2S_DVT_RECOD_REF.
            o.MappageDefinition(enImportObjectType.eUserTable).Save("M")
            ' The other table's mapping row is still there. Saving replaces only the mapping of
            ' that name for its own table.
            Assert.Equal("1", MG2S_SBOClass.SBOTools.GetSelect("SELECT COUNT(*) FROM ""@IXVINOR_DVT_MAPS"" WHERE ""U_TABLENAME""='@MG2S_DVT_PARAM_REF'"))
            Assert.NotEqual("0", MG2S_SBOClass.SBOTools.GetSelect("SELECT COUNT(*) FROM ""@IXVINOR_DVT_MAPS"" WHERE ""U_TABLENAME""='@MG2S_DVT_RECOD_REF' AND ""U_MAP_NAME""='M'"))
        End Using
    End Sub
End Class
