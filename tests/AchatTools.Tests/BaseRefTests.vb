Imports System.IO
Imports System.Threading
Imports B1_SolriTix_Achat_Tools
Imports Xunit

''' <summary>Jobs 20-23: 006's reference-base module from the add-on's start, as a person uses it in the client.</summary>
Public Class BaseRefTests

    Private Shared ReadOnly Data As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BaseRefData")

    ''' <summary>An item group and a language, as a company has them.</summary>
    Private Shared Sub Company(ByVal h As AchatToolsHost)
        h.Exec("INSERT INTO OITB (""ItmsGrpCod"", ""ItmsGrpNam"") VALUES (100, 'Articles')")
        h.Exec("INSERT INTO OLNG (""Code"", ""Name"", ""ShortName"") VALUES (3, 'English', 'EN')")
    End Sub

    Private Shared Function Wait(ByVal h As AchatToolsHost, ByVal what As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Now.AddSeconds(60)
        While Not what()
            If Now > deadline Then Return False
            Thread.Sleep(50)
        End While
        Return True
    End Function

    ''' <summary>The "Field N" column of the reference base that holds an item property.</summary>
    Private Shared Function RefColumn(ByVal h As AchatToolsHost, ByVal prop As String) As String
        Return "U_" & h.Rows("SELECT T2.""AliasID"" FROM ""@MG2S_DVT_OITM_P"" T1 INNER JOIN CUFD T2 ON T2.""TableID""='@MG2S_DVT_OITM' AND T2.""AliasID""='Field' || T1.""U_UDT_ZU"" WHERE T1.""U_UDT_Prop""=@p0", prop)(0)(0)
    End Function

    ''' <summary>The import assistant of a menu, with a file chosen and read (pane 1 to the mapping, pane 2).</summary>
    Private Shared Function OpenImport(ByVal h As AchatToolsHost, ByVal menu As String, ByVal file As String, Optional ByVal format As String = "0") As SAPbouiCOM.Form
        h.App.ActivateMenuItem(menu)
        Dim f As SAPbouiCOM.Form = h.App.Forms.ActiveForm
        CType(f.Items.Item("cFileForm").Specific, SAPbouiCOM.ComboBox).Select(format, SAPbouiCOM.BoSearchKey.psk_ByValue)
        CType(f.Items.Item("tFileName").Specific, SAPbouiCOM.EditText).Value = Path.Combine(Data, file)
        If format = "0" Then
            CType(f.Items.Item("tStartData").Specific, SAPbouiCOM.EditText).Value = "2" ' data from line 2
            h.App.NextAnswers.Enqueue(1) ' the file has its column names on its first line
        End If
        f.Items.Item("bSuivant").Click()
        Assert.Equal(2, f.PaneLevel)
        Return f
    End Function

    <Fact>
    Public Sub Job20_Install_ReferenceTables_ItemPropertyFields_SqlStepsReported()
        Using h As New AchatToolsHost
            For Each t As String In {"MG2S_DVT_OITM_P", "MG2S_DVT_ITM10_P", "MG2S_DVT_OITM", "MG2S_DVT_ITM10", "MG2S_DVT_ITM1", "IXVINOR_DVT_MLT1", "IXVINOR_DVT_MAPS", "MG2S_DVT_RECOD_REF", "MG2S_DVT_OSPP", "MG2S_DVT_SPP1", "MG2S_DVT_SPP2", "MG2S_DVT_PARAM_REF", "MG2S_DVTC_OITMASS"}
                Assert.NotEmpty(h.Rows("SELECT 1 FROM OUTB WHERE ""TableName""=@p0", t))
            Next
            ' One Field N column a DI item property, ItemCode under a unique key; the correspondence file names the OITM columns.
            Assert.Equal("U_Field" & h.Rows("SELECT ""U_UDT_ZU"" FROM ""@MG2S_DVT_OITM_P"" WHERE ""U_UDT_Prop""='ItemName'")(0)(0), RefColumn(h, "ItemName"))
            Assert.NotEmpty(h.Rows("SELECT 1 FROM OUKD WHERE ""TableName""='MG2S_DVT_OITM' AND ""KeyName""='IITEMCODE'"))
            Assert.Equal("FrgnName", h.Rows("SELECT ""U_OITMNAME"" FROM ""@MG2S_DVT_OITM_P"" WHERE ""U_UDT_Prop""='ForeignName'")(0)(0))
            Assert.Equal("QryGroup1", h.Rows("SELECT ""U_OITMNAME"" FROM ""@MG2S_DVT_OITM_P"" WHERE ""U_UDT_Prop""='Property1'")(0)(0))
            Assert.Equal("Y", h.Rows("SELECT ""U_TradEnabled"" FROM ""@MG2S_DVT_OITM_P"" WHERE ""U_UDT_Prop""='ItemName'")(0)(0))
            Assert.NotEmpty(h.Rows("SELECT 1 FROM CUFD WHERE ""TableID""='OITM' AND ""AliasID""='SYMETIX_DVT_ItemCode'"))
            ' The SQL install: its function, views and procedures, with no error; the menu's reinstall drops and makes
            ' them again, and they answer as before.
            Dim objects As Func(Of Object()) = Function() h.Rows("SELECT name FROM sqlite_master WHERE type='view' AND instr(name, 'MG2S_DVT_')=1 UNION ALL SELECT Name FROM SQLSCRIPT_OBJECTS WHERE instr(Name, 'MG2S_DVT_')=1 OR Name LIKE 'SYMETIX%' ORDER BY 1").Select(Function(r) r(0)).ToArray
            Dim made As Object() = objects()
            Assert.Equal(New Object() {"MG2S_DVT_ListeArticles", "MG2S_DVT_ListesPrix", "MG2S_DVT_SPPRICE_COPY_SAP", "MG2S_DVT_SPPRICE_OSPP_ADD", "MG2S_DVT_SPPRICE_SPP1_ADD", "MG2S_DVT_SPPRICE_SPP2_ADD",
                                       "MG2S_DVT_vwITM10", "MG2S_DVT_vwMLT1", "MG2S_DVT_vwOSPP", "MG2S_DVT_vwSPP1", "MG2S_DVT_vwSPP2", "SYMETIX_DTVC_fnGetItemCode"}, made)
            Assert.DoesNotContain(h.App.Messages, Function(s) s.Contains("installation SQL"))
            h.Exec("INSERT INTO OITM (""ItemCode"", ""ItemName"", ""U_SYMETIX_DVT_ItemCode"") VALUES ('A1', 'Vis', 'ALT-1')")
            Assert.Equal({"A1", "A1"}, {h.Rows("SELECT ""ItemCode"" FROM ""SYMETIX_DTVC_fnGetItemCode""('ALT-1')")(0)(0), h.Rows("SELECT ""ItemCode"" FROM ""MG2S_DVT_ListeArticles"" WHERE ""ItemCode""='A1'")(0)(0)})
            h.App.NextAnswers.Enqueue(1) ' confirm the reinstall
            h.App.ActivateMenuItem("IXVINOR_DVT_REF_INSTSQL")
            Assert.Contains("Procedures SQL ré-installées", h.App.Messages)
            Assert.Equal(made, objects())
            Assert.Equal("A1", h.Rows("SELECT ""ItemCode"" FROM ""SYMETIX_DTVC_fnGetItemCode""('ALT-1')")(0)(0))
            ' A reference item's price is listed, also while a SAP item has no alternate code.
            h.Exec("INSERT INTO OITM (""ItemCode"", ""ItemName"") VALUES ('A2', 'Ecrou')")
            h.Exec("INSERT INTO ""@MG2S_DVT_OITM"" (""Code"", ""Name"", """ & RefColumn(h, "ItemCode") & """) VALUES ('00000001', '00000001', 'R-1')")
            h.Exec("INSERT INTO ""@MG2S_DVT_ITM1"" (""Code"", ""Name"", ""U_ParentKey"", ""U_PriceList"", ""U_Price"", ""U_Currency"") VALUES ('1', '1', '00000001', 1, 12, 'EUR')")
            Assert.Equal(12.0, CDbl(h.Rows("SELECT ""Price"" FROM ""MG2S_DVT_ListesPrix"" WHERE ""ItemCode""='R-1'")(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub Job21_ImportArticles_Csv_MappedByHeader_UserValues_Preview_Import_CreatedInSap_ErrorRow()
        Using h As New AchatToolsHost(AddressOf Company)
            Dim f As SAPbouiCOM.Form = OpenImport(h, "IXVINOR_DVT_REF_Article", "articles.csv")
            ' Values typed by the user (UDV): the items to create in SAP, with their property 1.
            Dim map As SAPbouiCOM.DataTable = CType(f.Items.Item("ZeMapRules").Specific, SAPbouiCOM.Grid).DataTable
            For Each target As String In {"A créer dans SAP", "Property1"}
                map.SetValue("Champ Source", MapRow(f, target), "UDV")
                map.SetValue("Valeur", MapRow(f, target), "Y")
            Next
            f.Items.Item("bSuivant").Click()
            Assert.Equal(3, f.PaneLevel)
            Dim preview As SAPbouiCOM.DataTable = CType(f.Items.Item("ZePrevisu").Specific, SAPbouiCOM.Grid).DataTable
            Assert.Equal(3, preview.Rows.Count)

            h.App.NextAnswers.Enqueue(2) ' no simulation in SAP
            h.App.NextAnswers.Enqueue(1) ' confirm
            h.App.NextAnswers.Enqueue(2) ' no error file
            f.Items.Item("bRunImport").Click()
            Assert.True(Wait(h, Function() h.App.Messages.Exists(Function(s) s.StartsWith("Des erreurs se sont produite"))))
            Dim code As String = RefColumn(h, "ItemCode"), name As String = RefColumn(h, "ItemName")
            Dim refs = h.Rows("SELECT """ & code & """, """ & name & """ FROM ""@MG2S_DVT_OITM"" ORDER BY 1")
            Assert.Equal({"REF001", "REF002"}, refs.Select(Function(r) CStr(r(0))).ToArray)
            Assert.Equal("Vis inox 4x20", refs(0)(1))
            Assert.Equal({"REF001|Y", "REF002|Y"}, h.Rows("SELECT ""ItemCode"" || '|' || ""QryGroup1"" FROM OITM ORDER BY 1").Select(Function(r) CStr(r(0))).ToArray)
            Assert.Equal("ERREUR", preview.GetValue("Statut Import", 2))
            Assert.Contains("Code article non défini", CStr(preview.GetValue("Détail", 2)))
            ' The staging tables of the preview and the import are dropped.
            Assert.Empty(h.Rows("SELECT name FROM sqlite_master WHERE name LIKE 'TMP_%'"))
        End Using
    End Sub

    <Fact>
    Public Sub Job22_RecodingDefinition_Saved_Reloaded()
        Using h As New AchatToolsHost
            h.App.ActivateMenuItem("IXVINOR_DVT_REF_RECOD")
            Dim f As SAPbouiCOM.Form = h.App.Forms.ActiveForm
            CType(f.Items.Item("tRecodName").Specific, SAPbouiCOM.EditText).Value = "FAMILLE"
            CType(f.Items.Item("tDfltValue").Specific, SAPbouiCOM.EditText).Value = "Divers"
            Dim values As SAPbouiCOM.DataTable = f.DataSources.DataTables.Item("Values")
            For Each r As String() In {New String() {"N", "VIS", "Visserie"}, New String() {"Y", "EC*", "Ecrous"}}
                f.Items.Item("bAddLine").Click()
                values.SetValue("Type valeur", values.Rows.Count - 1, r(0))
                values.SetValue("Valeur Fichier", values.Rows.Count - 1, r(1))
                values.SetValue("Valeur Importée", values.Rows.Count - 1, r(2))
            Next
            f.Items.Item("bSave").Click()
            Dim rows = h.Rows("SELECT ""U_IsDflt"", ""U_UseLike"", ""U_Source"", ""U_Target"" FROM ""@MG2S_DVT_RECOD_REF"" WHERE ""U_Name""='FAMILLE' ORDER BY ""U_IsDflt"", ""U_Source""")
            Assert.Equal(3, rows.Count)
            Assert.Equal({"N", "Y", "EC*", "Ecrous"}, rows(0).Select(Function(v) CStr(v)).ToArray)
            Assert.Equal({"N", "N", "VIS", "Visserie"}, rows(1).Select(Function(v) CStr(v)).ToArray)
            Assert.Equal("Divers", rows(2)(3))
            ' Saved, it is reloaded under its name: the combo of names, its two values and its default.
            Assert.True(f.Items.Item("cRecodName").Visible)
            Assert.Equal(2, values.Rows.Count)
            Assert.Equal("Divers", f.DataSources.UserDataSources.Item("DfltValue").ValueEx)
            ' A strict value given twice is refused, and the stored definition stays as it was.
            f.Items.Item("bAddLine").Click()
            values.SetValue("Type valeur", values.Rows.Count - 1, "N")
            values.SetValue("Valeur Fichier", values.Rows.Count - 1, "VIS")
            f.Items.Item("bSave").Click()
            Assert.Contains(h.App.Messages, Function(m) m.Contains("""VIS"" ne peut pas être recodifier plusieurs fois"))
            Assert.Equal(3, h.Rows("SELECT 1 FROM ""@MG2S_DVT_RECOD_REF"" WHERE ""U_Name""='FAMILLE'").Count)
        End Using
    End Sub

    <Fact>
    Public Sub Job23_Maintenance_Columns_Filter_CreateInSap_DeleteFromReference()
        Using h As New AchatToolsHost(AddressOf Company)
            Dim code As String = RefColumn(h, "ItemCode"), name As String = RefColumn(h, "ItemName")
            For Each r As String() In {New String() {"00000001", "R-VIS", "Vis"}, New String() {"00000002", "R-ECR", "Ecrou"}, New String() {"00000003", "R-RON", "Rondelle"}}
                h.Exec("INSERT INTO ""@MG2S_DVT_OITM"" (""Code"", ""Name"", """ & code & """, """ & name & """) VALUES (@p0, @p0, @p1, @p2)", r(0), r(1), r(2))
            Next
            MG2S_ClassLib.Objets.LocalSaveSetting(clsModules.AppName, "FormCreate", "ParamType1", "") ' no filter kept from an earlier run
            h.App.ActivateMenuItem("IXVINOR_DVT_REF_MAINT")
            Dim f As SAPbouiCOM.Form = h.App.Forms.ActiveForm
            Dim grid As SAPbouiCOM.Grid = f.Items.Item("gSelection").Specific
            Assert.True(Wait(h, Function() CType(f.Items.Item("cTypeF1").Specific, SAPbouiCOM.ComboBox).ValidValues.Count > 1 AndAlso grid.DataTable.Rows.Count = 3))

            ' Displayed columns: the defaults (code, name, group), saved, back to the selection.
            f.Items.Item("bGoAff").Click()
            Assert.Equal(2, f.PaneLevel)
            f.Items.Item("bGoSel").Click()
            Assert.Equal(1, f.PaneLevel)
            Assert.Equal(3, grid.DataTable.Rows.Count)

            ' A filter on the name: "R*" finds the rondelle only.
            CType(f.Items.Item("cTypeF1").Specific, SAPbouiCOM.ComboBox).Select("ItemName", SAPbouiCOM.BoSearchKey.psk_ByValue)
            CType(f.Items.Item("tValF1").Specific, SAPbouiCOM.EditText).Value = "R*"
            f.Items.Item("bRecherche").Click()
            Assert.Equal(1, grid.DataTable.Rows.Count)
            Assert.Equal("R-RON", grid.DataTable.GetValue(code, 0))

            ' Created in SAP: it leaves the list; the item has the reference's name.
            grid.DataTable.SetValue("Sélectionner", 0, "Y")
            f.Items.Item("bCreer").Click()
            Assert.Equal("Rondelle", h.Rows("SELECT ""ItemName"" FROM OITM WHERE ""ItemCode""='R-RON'")(0)(0))
            Assert.True(grid.DataTable.IsEmpty)

            ' Deleted from the reference base, without the filter.
            CType(f.Items.Item("tValF1").Specific, SAPbouiCOM.EditText).Value = ""
            f.Items.Item("bRecherche").Click()
            Assert.Equal(2, grid.DataTable.Rows.Count)
            For r As Integer = 0 To grid.DataTable.Rows.Count - 1
                If grid.DataTable.GetValue(code, r) = "R-ECR" Then grid.DataTable.SetValue("Sélectionner", r, "Y")
            Next
            h.App.NextAnswers.Enqueue(1)
            f.Items.Item("bDelete").Click()
            Assert.Equal({"R-RON", "R-VIS"}, h.Rows("SELECT """ & code & """ FROM ""@MG2S_DVT_OITM"" ORDER BY 1").Select(Function(r) CStr(r(0))).ToArray)
            Assert.Equal(1, grid.DataTable.Rows.Count)

            ' The filter is kept when the window closes: a value typed, then cleared, opens again typed, then empty.
            For Each value As String In {"V*", ""}
                CType(f.Items.Item("tValF1").Specific, SAPbouiCOM.EditText).Value = value
                f.Close()
                h.App.ActivateMenuItem("IXVINOR_DVT_REF_MAINT")
                f = h.App.Forms.ActiveForm
                grid = f.Items.Item("gSelection").Specific
                Assert.True(Wait(h, Function() grid.DataTable.Rows.Count = 1))
                Assert.Equal("ItemName", CType(f.Items.Item("cTypeF1").Specific, SAPbouiCOM.ComboBox).Selected.Value)
                Assert.Equal(value, CType(f.Items.Item("tValF1").Specific, SAPbouiCOM.EditText).Value)
            Next
        End Using
    End Sub

    ''' <summary>The row of the mapping grid whose destination is a target.</summary>
    Private Shared Function MapRow(ByVal f As SAPbouiCOM.Form, ByVal target As String) As Integer
        Dim dt As SAPbouiCOM.DataTable = CType(f.Items.Item("ZeMapRules").Specific, SAPbouiCOM.Grid).DataTable
        For r As Integer = 0 To dt.Rows.Count - 1
            If dt.GetValue("Champ destination", r) = target Then Return r
        Next
        Return -1
    End Function

    ''' <summary>A source chosen in the mapping grid that opens the concatenation / recoding window: the file's fields
    ''' ("$name"), typed values (and a recoding's name) put together there, then OK.</summary>
    Private Shared Sub Compose(ByVal h As AchatToolsHost, ByVal f As SAPbouiCOM.Form, ByVal target As String, ByVal source As String, ByVal recod As String, ParamArray parts As String())
        CType(f.Items.Item("ZeMapRules").Specific, SAPbouiCOM.Grid).DataTable.SetValue("Champ Source", MapRow(f, target), source)
        Dim c As SAPbouiCOM.Form = h.App.Forms.ActiveForm
        If recod IsNot Nothing Then CType(c.Items.Item("cRecodName").Specific, SAPbouiCOM.ComboBox).Select(recod, SAPbouiCOM.BoSearchKey.psk_ByValue)
        For Each p As String In parts
            If p.StartsWith("$") Then
                CType(c.Items.Item("cFileValue").Specific, SAPbouiCOM.ComboBox).Select(p.Substring(1), SAPbouiCOM.BoSearchKey.psk_ByValue)
                c.Items.Item("bAddField").Click()
            Else
                CType(c.Items.Item("tUserValue").Specific, SAPbouiCOM.EditText).Value = p
                c.Items.Item("bAddVal").Click()
            End If
        Next
        c.Items.Item("bOK").Click()
    End Sub

    <Fact>
    Public Sub Job21_ImportArticles_Xml_Concatenation_Recoding_SavedMappingReloaded()
        Using h As New AchatToolsHost(AddressOf Company)
            h.Exec("INSERT INTO ""@MG2S_DVT_RECOD_REF"" (""Code"", ""Name"", ""U_Name"", ""U_IsDflt"", ""U_UseLike"", ""U_Source"", ""U_Target"") VALUES ('1', '1', 'FAMILLE', 'N', 'N', 'VIS', 'Visserie'), ('2', '2', 'FAMILLE', 'Y', 'N', NULL, 'Divers')")
            Dim f As SAPbouiCOM.Form = OpenImport(h, "IXVINOR_DVT_REF_Article", "articles.xml", "1")
            Compose(h, f, "ItemName", "Concat", Nothing, "$ItemName", " / ", "$Fam")
            Compose(h, f, "ForeignName", "Recod", "FAMILLE", "$Fam")
            Dim map As SAPbouiCOM.DataTable = CType(f.Items.Item("ZeMapRules").Specific, SAPbouiCOM.Grid).DataTable
            Assert.Equal("$[ItemName] / $[Fam]", map.GetValue("Valeur", MapRow(f, "ItemName")))
            Assert.Equal("FAMILLE{$[Fam]}", map.GetValue("Valeur", MapRow(f, "ForeignName")))
            CType(f.Items.Item("tConfName").Specific, SAPbouiCOM.EditText).Value = "XML"
            f.Items.Item("bSaveConf").Click()

            h.App.NextAnswers.Enqueue(1) ' the file's columns used only in the expressions: go on
            f.Items.Item("bSuivant").Click()
            Assert.Equal(3, f.PaneLevel)
            h.App.NextAnswers.Enqueue(2) ' no simulation in SAP
            h.App.NextAnswers.Enqueue(1) ' confirm
            f.Items.Item("bRunImport").Click()
            Dim code As String = RefColumn(h, "ItemCode"), name As String = RefColumn(h, "ItemName"), frgn As String = RefColumn(h, "ForeignName")
            Assert.True(Wait(h, Function() h.Rows("SELECT 1 FROM ""@MG2S_DVT_OITM""").Count = 2))
            Dim refs = h.Rows("SELECT """ & code & """, """ & name & """, """ & frgn & """ FROM ""@MG2S_DVT_OITM"" ORDER BY 1")
            Assert.Equal({"REF010", "Cheville 6mm / CHV", "Divers"}, refs(0).Select(Function(v) CStr(v)).ToArray)
            Assert.Equal({"REF011", "Vis 8mm / VIS", "Visserie"}, refs(1).Select(Function(v) CStr(v)).ToArray)

            ' The saved mapping, chosen in a new assistant, gives the same sources back.
            Dim g As SAPbouiCOM.Form = OpenImport(h, "IXVINOR_DVT_REF_Article", "articles.xml", "1")
            g.Items.Item("cMapRule").Click()
            h.App.NextAnswers.Enqueue(1) ' the mapping on screen is replaced
            CType(g.Items.Item("cMapRule").Specific, SAPbouiCOM.ComboBox).Select("XML", SAPbouiCOM.BoSearchKey.psk_ByValue)
            map = CType(g.Items.Item("ZeMapRules").Specific, SAPbouiCOM.Grid).DataTable
            Assert.Equal("Recod", map.GetValue("Champ Source", MapRow(g, "ForeignName")))
            Assert.Equal("$[ItemName] / $[Fam]", map.GetValue("Valeur", MapRow(g, "ItemName")))
        End Using
    End Sub

    ''' <summary>From the mapping (pane 2) to the end of an import run: go on at each question, no simulation in SAP, no
    ''' error file; done when the assistant says so or the rows are in.</summary>
    Private Shared Sub RunImport(ByVal h As AchatToolsHost, ByVal f As SAPbouiCOM.Form, ByVal button As String, ByVal answers As Integer(), ByVal done As Func(Of Boolean))
        f.Items.Item("bSuivant").Click()
        For Each a As Integer In answers
            h.App.NextAnswers.Enqueue(a)
        Next
        f.Items.Item(button).Click()
        Assert.True(Wait(h, done))
    End Sub

    <Fact>
    Public Sub Job21_ImportTranslations_UserTable_SpecialPricesReverseMapped()
        Using h As New AchatToolsHost(AddressOf Company)
            h.Exec("INSERT INTO OITM (""ItemCode"", ""ItemName"") VALUES ('REF001', 'Vis inox 4x20')")
            h.Exec("INSERT INTO ""@MG2S_DVT_OITM"" (""Code"", ""Name"", """ & RefColumn(h, "ItemCode") & """) VALUES ('00000001', '00000001', 'REF001')")

            ' Translations: kept in the reference base and given to the SAP item.
            Dim f As SAPbouiCOM.Form = OpenImport(h, "IXVINOR_DVT_REF_Trad", "traductions.csv")
            RunImport(h, f, "bRunImport", {2, 1}, Function() h.Rows("SELECT 1 FROM ""@IXVINOR_DVT_MLT1""").Count = 1)
            Assert.Equal({"REF001", "EN", "ItemName", "Stainless screw 4x20"}, h.Rows("SELECT ""U_ItemCode"", ""U_LangCode"", ""U_FieldName"", ""U_FieldValue"" FROM ""@IXVINOR_DVT_MLT1""")(0).Select(Function(v) CStr(v)).ToArray)
            Assert.True(Wait(h, Function() h.Rows("SELECT 1 FROM OMLT T0 INNER JOIN MLT1 T1 ON T1.""TranEntry""=T0.""TranEntry"" WHERE T0.""PK""='REF001' AND T1.""Trans""='Stainless screw 4x20'").Count = 1))

            ' A user table: rows keyed by their Code.
            h.App.ActivateMenuItem("IXVINOR_DVT_REF_TU")
            f = h.App.Forms.ActiveForm
            CType(f.Items.Item("cUDT").Specific, SAPbouiCOM.ComboBox).Select("MG2S_DVT_RECOD_REF", SAPbouiCOM.BoSearchKey.psk_ByValue)
            CType(f.Items.Item("tFileName").Specific, SAPbouiCOM.EditText).Value = Path.Combine(Data, "table.csv")
            CType(f.Items.Item("tStartData").Specific, SAPbouiCOM.EditText).Value = "2"
            h.App.NextAnswers.Enqueue(1)
            f.Items.Item("bSuivant").Click()
            RunImport(h, f, "bRunImport", {1}, Function() h.Rows("SELECT 1 FROM ""@MG2S_DVT_RECOD_REF"" WHERE ""U_Name""='PAYS'").Count = 2)
            Assert.Equal("Allemagne", h.Rows("SELECT ""U_Target"" FROM ""@MG2S_DVT_RECOD_REF"" WHERE ""Code""='11'")(0)(0))

            ' Special prices, mapped in reverse (each file column to its destination) with the quantity breaks of one
            ' column read by an interpreter: one row a break, each kept by the SQL procedures of the install.
            h.App.ActivateMenuItem("IXVINOR_DVT_REF_Prix")
            f = h.App.Forms.ActiveForm
            CType(f.Items.Item("cSeparator").Specific, SAPbouiCOM.ComboBox).Select(",", SAPbouiCOM.BoSearchKey.psk_ByValue)
            CType(f.Items.Item("tFileName").Specific, SAPbouiCOM.EditText).Value = Path.Combine(Data, "paliers.csv")
            CType(f.Items.Item("tStartData").Specific, SAPbouiCOM.EditText).Value = "2"
            h.App.NextAnswers.Enqueue(1)
            f.Items.Item("bSuivant").Click()
            h.App.NextAnswers.Enqueue(1) ' the mapping on screen is replaced
            f.Items.Item("chReverse").Click()
            Dim map As SAPbouiCOM.DataTable = CType(f.Items.Item("ZeMapRules").Specific, SAPbouiCOM.Grid).DataTable
            ' The breaks' line first: it keeps the separators its line starts with (";" between breaks, "=" in one).
            Dim sources As String() = {"3", "0", "1", "2"}, dests As String() = {"IT.SPP2_QTE_PRIX", "OSPP.ItemCode", "OSPP.CardCode", "OSPP.Price"}
            For c As Integer = 0 To dests.Length - 1
                If c > 0 Then h.App.ActivateMenuItem("IXVINOR_ADD_LINE")
                map.SetValue("Champ Source", map.Rows.Count - 1, sources(c))
                map.SetValue("Champ destination", map.Rows.Count - 1, dests(c))
            Next
            Assert.Equal(4, map.Rows.Count)
            Dim preview As SAPbouiCOM.DataTable = CType(f.Items.Item("ZePrevisu").Specific, SAPbouiCOM.Grid).DataTable
            RunImport(h, f, "bImportP", {2, 1}, Function() Not {"", "Non Traité"}.Contains(CStr(preview.GetValue("Statut Import", 1))))
            Assert.Equal({10.0, 50.0}, {CDbl(preview.GetValue("SPP2.Amount", 0)), CDbl(preview.GetValue("SPP2.Amount", 1))})
            Assert.Equal({9.0, 8.0}, {CDbl(preview.GetValue("SPP2.Price", 0)), CDbl(preview.GetValue("SPP2.Price", 1))})
            Assert.Equal({"OK", "OK"}, {preview.GetValue("Statut Import", 0), preview.GetValue("Statut Import", 1)})
            ' No period mapped: the header alone, in the reference base and in SAP.
            Assert.Equal({"REF001|C001|10", "REF001|C001|10"}, h.Rows("SELECT ""U_ItemCode"", ""U_CardCode"", ""U_Price"" FROM ""@MG2S_DVT_OSPP"" UNION ALL SELECT ""ItemCode"", ""CardCode"", ""Price"" FROM OSPP").Select(Function(r) String.Join("|", r)).ToArray)
        End Using
    End Sub

    ''' <summary>Job 21, special prices mapped forward (a file column chosen for each destination): a partner's prices of
    ''' two SAP items, the first with special prices in SAP (copied into the reference base first), and of a reference
    ''' item; each row through the install's procedures, then into SAP for the SAP items; the views read them back. A row
    ''' without its item is refused.</summary>
    <Fact>
    Public Sub Job21_ImportSpecialPrices_MappedForward_ProceduresViewsAndSap()
        Using h As New AchatToolsHost(Sub(x)
                                          x.Exec("INSERT INTO OCRD (""CardCode"", ""CardName"", ""CardType"") VALUES ('C001', 'Client', 'C')")
                                          x.Exec("INSERT INTO OITM (""ItemCode"", ""ItemName"") VALUES ('REF001', 'Vis'), ('REF002', 'Ecrou')")
                                          x.Exec("INSERT INTO OSPP (""ItemCode"", ""CardCode"", ""ListNum"", ""Price"", ""Currency"", ""Discount"", ""AutoUpdt"") VALUES ('REF001', 'C001', 1, 11, 'EUR', 0, 'N')")
                                          x.Exec("INSERT INTO SPP1 (""ItemCode"", ""CardCode"", ""LINENUM"", ""FromDate"", ""ListNum"", ""Price"", ""Currency"", ""Discount"", ""AutoUpdt"") VALUES ('REF001', 'C001', 0, '2025-01-01', 1, 10.5, 'EUR', 0, 'N')")
                                          x.Exec("INSERT INTO SPP2 (""ItemCode"", ""CardCode"", ""SPP1LNum"", ""SPP2LNum"", ""Amount"", ""Price"", ""Currency"", ""Discount"") VALUES ('REF001', 'C001', 0, 0, 100, 9.5, 'EUR', 0)")
                                      End Sub)
            h.App.ActivateMenuItem("IXVINOR_DVT_REF_Prix")
            Dim f As SAPbouiCOM.Form = h.App.Forms.ActiveForm
            CType(f.Items.Item("cSeparator").Specific, SAPbouiCOM.ComboBox).Select(",", SAPbouiCOM.BoSearchKey.psk_ByValue)
            CType(f.Items.Item("tFileName").Specific, SAPbouiCOM.EditText).Value = Path.Combine(Data, "prix.csv")
            CType(f.Items.Item("tStartData").Specific, SAPbouiCOM.EditText).Value = "2"
            h.App.NextAnswers.Enqueue(1)
            f.Items.Item("bSuivant").Click()
            Dim map As SAPbouiCOM.DataTable = CType(f.Items.Item("ZeMapRules").Specific, SAPbouiCOM.Grid).DataTable
            For Each m As String() In {New String() {"OSPP.ItemCode", "0"}, New String() {"OSPP.CardCode", "1"}, New String() {"OSPP.Price", "2"}, New String() {"SPP1.FromDate", "3"}, New String() {"SPP2.Amount", "4"}, New String() {"SPP2.Price", "5"}}
                map.SetValue("Champ Source", MapRow(f, m(0)), m(1))
            Next
            Dim preview As SAPbouiCOM.DataTable = CType(f.Items.Item("ZePrevisu").Specific, SAPbouiCOM.Grid).DataTable
            RunImport(h, f, "bImportP", {2, 1, 2}, Function() h.App.Messages.Exists(Function(s) s.StartsWith("Des erreurs se sont produite")))
            Assert.Equal({"|ERREUR", "REF001|OK", "REF002|OK", "REF999|OK"},
                         Enumerable.Range(0, 4).Select(Function(r) preview.GetValue("OSPP.ItemCode", r) & "|" & preview.GetValue("Statut Import", r)).OrderBy(Function(x) x).ToArray)

            ' The reference base: REF001's SAP period copied, its header's price now the file's, the file's period and
            ' break beside it.
            Dim text As Func(Of String, String()) = Function(q) h.Rows(q).Select(Function(r) String.Join("|", r.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd"), CStr(v))))).ToArray
            Assert.Equal({"REF001|1|10", "REF002|0|20", "REF999|0|30"}, text("SELECT ""U_ItemCode"", ""U_ListNum"", ""U_Price"" FROM ""@MG2S_DVT_OSPP"" ORDER BY 1"))
            Assert.Equal({"REF001|2025-01-01|100|9.5", "REF001|2026-01-01|10|9", "REF002|2026-01-01|5|18", "REF999|2026-01-01|5|25"},
                         text("SELECT T0.""U_ItemCode"", T1.""U_FromDate"", T2.""U_Amount"", T2.""U_Price"" FROM ""@MG2S_DVT_OSPP"" T0 INNER JOIN ""@MG2S_DVT_SPP1"" T1 ON T1.""U_OSPP_ID""=T0.""Code"" INNER JOIN ""@MG2S_DVT_SPP2"" T2 ON T2.""U_SPP1_ID""=T1.""Code"" ORDER BY 1, 2"))
            ' SAP: the prices of its items, each period with its own break.
            Assert.Equal({"REF001|2025-01-01|100|9.5", "REF001|2026-01-01|10|9", "REF002|2026-01-01|5|18"},
                         text("SELECT T1.""ItemCode"", T1.""FromDate"", T2.""Amount"", T2.""Price"" FROM SPP1 T1 INNER JOIN SPP2 T2 ON T2.""ItemCode""=T1.""ItemCode"" AND T2.""CardCode""=T1.""CardCode"" AND T2.""SPP1LNum""=T1.""LINENUM"" ORDER BY 1, 2"))
            ' The views: SAP's prices, and the reference item's (in the company's currency, with its break).
            Assert.Equal({"REF|REF999|30|EUR|Y", "SAP|REF001|10|EUR|N", "SAP|REF002|20||N"}, text("SELECT ""SOURCE"", ""ItemCode"", ""Price"", ""Currency"", ""EXPAND"" FROM ""MG2S_DVT_vwOSPP"" ORDER BY 1, 2"))
            Assert.Equal({"REF|REF999|2026-01-01", "SAP|REF001|2025-01-01", "SAP|REF001|2026-01-01", "SAP|REF002|2026-01-01"}, text("SELECT ""SOURCE"", ""ItemCode"", ""FromDate"" FROM ""MG2S_DVT_vwSPP1"" ORDER BY 1, 2, 3"))
            Assert.Equal({"REF|REF999|5|25|EUR"}, text("SELECT ""SOURCE"", ""ItemCode"", ""Amount"", ""Price"", ""Currency"" FROM ""MG2S_DVT_vwSPP2"" WHERE ""SOURCE""='REF'"))
        End Using
    End Sub

    ''' <summary>The special-price procedures of the install as 001 calls them, the SQLScript rules job 21 rests on
    ''' (parameters and variables bound bare and with ":", IF/ELSE, SELECT ... INTO): a header added, then updated
    ''' where a value is given (-1 and '' stand for none); a break of a period that does not exist finds no row, so
    ''' it is kept without its period, as the SQL Server form of the procedure does.</summary>
    <Fact>
    Public Sub SpecialPriceProcedures_HeaderAddedThenUpdated_BreakOfNoPeriod()
        Using h As New AchatToolsHost
            h.Exec("CALL ""MG2S_DVT_SPPRICE_OSPP_ADD"" ('I1', 'C1', -1, 12.5, '', -1, '')")
            Dim header As Func(Of String) = Function() String.Join("|", h.Rows("SELECT ""U_ListNum"", ""U_Price"", ""U_Currency"", ""U_Discount"", ""U_AutoUpdate"" FROM ""@MG2S_DVT_OSPP"" WHERE ""U_ItemCode""='I1' AND ""U_CardCode""='C1'").Single().Select(Function(v) CStr(v)))
            Assert.Equal("0|12.5||0|N", header())
            h.Exec("CALL ""MG2S_DVT_SPPRICE_OSPP_ADD"" ('I1', 'C1', 3, -1, 'EUR', 5, 'Y')")
            Assert.Equal("3|12.5|EUR|5|Y", header())
            h.Exec("CALL ""MG2S_DVT_SPPRICE_SPP2_ADD"" ('I1', 'C1', '2026-01-01', 10, 9, '', -1)")
            Assert.Equal("|10|9", String.Join("|", h.Rows("SELECT ""U_SPP1_ID"", ""U_Amount"", ""U_Price"" FROM ""@MG2S_DVT_SPP2""").Single().Select(Function(v) CStr(v))))
        End Using
    End Sub

    ''' <summary>What a person does in a file dialog (Mono's Windows Forms) that the add-on opens: the file name typed
    ''' in its name field, then its Open or Save button.</summary>
    Private Shared Function AnswerFileDialog(ByVal file As String, ByVal button As String) As Boolean
        Dim deadline As Date = Now.AddSeconds(60)
        While Now < deadline
            For Each frm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList
                Dim ctl As New List(Of System.Windows.Forms.Control)
                Dim walk As Action(Of System.Windows.Forms.Control) = Sub(c)
                                                                           ctl.Add(c)
                                                                           For Each k As System.Windows.Forms.Control In c.Controls
                                                                               walk(k)
                                                                           Next
                                                                       End Sub
                walk(frm)
                Dim name As System.Windows.Forms.ComboBox = ctl.OfType(Of System.Windows.Forms.ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown)
                Dim save As System.Windows.Forms.Button = ctl.OfType(Of System.Windows.Forms.Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = button)
                If name IsNot Nothing AndAlso save IsNot Nothing Then
                    frm.Invoke(Sub()
                                   name.Text = file
                                   save.PerformClick()
                               End Sub)
                    Return True
                End If
            Next
            Thread.Sleep(100)
        End While
        Return False
    End Function

    <Fact>
    Public Sub Job21_FileChosenInTheOpenDialog_ErrorFileNamedInTheSaveDialog()
        Using h As New AchatToolsHost(AddressOf Company)
            ' The file chosen in the open dialog, then shown.
            h.App.ActivateMenuItem("IXVINOR_DVT_REF_Article")
            Dim f As SAPbouiCOM.Form = h.App.Forms.ActiveForm
            CType(f.Items.Item("tStartData").Specific, SAPbouiCOM.EditText).Value = "2"
            h.App.NextAnswers.Enqueue(1) ' show the file
            h.App.NextAnswers.Enqueue(1) ' its column names on its first line
            f.Items.Item("bFileSrc").Click()
            Assert.True(AnswerFileDialog(Path.Combine(Data, "articles.csv"), "Open"))
            Dim shown As SAPbouiCOM.DataTable = CType(f.Items.Item("ItemsList").Specific, SAPbouiCOM.Grid).DataTable
            Assert.True(Wait(h, Function() shown.Rows.Count = 3 AndAlso shown.Columns.Count = 3))
            h.App.NextAnswers.Enqueue(1)
            f.Items.Item("bSuivant").Click()

            ' The rejected row written to the file named in the save dialog.
            Dim target As String = Path.Combine(Path.GetTempPath(), "baseref_err_" & Guid.NewGuid.ToString("N") & ".csv")
            Try
                RunImport(h, f, "bRunImport", {2, 1, 1}, Function() h.App.Messages.Exists(Function(s) s.StartsWith("Des erreurs se sont produite")))
                Assert.True(AnswerFileDialog(target, "Save"))
                Assert.True(Wait(h, Function() h.App.Messages.Exists(Function(s) s.StartsWith("Fichier des erreurs"))))
                Dim lines As String() = IO.File.ReadAllLines(target, Text.Encoding.GetEncoding("iso-8859-1"))
                Assert.Equal(2, lines.Length)
                Assert.Contains("Sans code", lines(1))
            Finally
                IO.File.Delete(target)
            End Try
        End Using
    End Sub
End Class
