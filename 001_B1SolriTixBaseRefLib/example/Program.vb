' Example of 001 B1SolriTixBaseRefLib: the reference-base import of an article file, as 006's import assistant
' drives it. A company file (SQLite, SAP Business One stand-in) is prepared by starting 006 on it (its BaseRef
' install: reference tables and the Field<N> columns of the item properties); then clsArticleForBaseRef loads
' articles.csv, maps its columns on the targets of the same name, previews the mapped rows and imports them into
' the reference base, creating in SAP the items whose "A créer dans SAP" column says Y.
'   BaseRefLibExample.exe [company file]
Imports B1_SolriTix_BaseRefLib
Imports B1_SolriTix_BaseRefLib.clsObjectForBaseRef

Module Program
    Sub Main(ByVal args As String())
        Dim file As String = If(args.Length > 0, args(0), IO.Path.Combine(Environment.CurrentDirectory, "BaseRefLibExample.sqlite"))
        If IO.File.Exists(file) Then IO.File.Delete(file)

        ' 006 started on the company file installs its modules, then the client shuts down.
        Dim app As SAPbouiCOM.Application = SAPbouiCOM.Application.Start(file)
        Dim addOn As New Threading.Thread(Sub() B1_SolriTix_Achat_Tools.AddOnMain.Main(New String() {file}))
        addOn.Start()
        While Not app.Menus.Exists("IXVINOR_DVT_REF_MainMenu")
            If Not addOn.IsAlive Then Throw New Exception("006 stopped before adding its menus")
            Threading.Thread.Sleep(50)
        End While
        app.ShutDown()
        addOn.Join()

        ' 001 on that company: its DI connection, its ADO connection and a status bar.
        Dim comp As New SAPbobsCOM.Company With {.CompanyDB = file}
        If comp.Connect() <> 0 Then Throw New Exception(comp.GetLastErrorDescription)
        MG2S_SBOClass.SBOTools.SBOcomp = comp
        Dim rs As SAPbobsCOM.Recordset = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("INSERT INTO OITB (""ItmsGrpCod"", ""ItmsGrpNam"") VALUES (100, 'Articles')")
        Dim ado As New ADODB.Connection
        ado.Open(file)
        Dim import As New clsArticleForBaseRef("BaseRefLibExample", comp, ado, Sub(m, isErr) Console.WriteLine("  [{0}] {1}", If(isErr, "erreur", "info"), m))

        ' Load: a ";" file with its column names on the first line.
        Dim fmt As str_FileFormat
        fmt.format = Ref_Format.Separateur : fmt.Separateur = ";" : fmt.HasColName = True : fmt.startdata = 2
        Console.WriteLine("LoadFile: " & import.LoadFile(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "articles.csv"), fmt))

        ' Map: with no saved configuration each target takes the file column of its name.
        Dim mapping As clsMapps = import.MappageDefinition(enImportObjectType.eArticles)
        For i As Integer = 0 To mapping.MappsCount - 1
            Console.WriteLine("  {0} <- column {1} ({2})", mapping.GetMappDefById(i).TargetField, mapping.GetMappDefById(i).SourceFileColNum, mapping.GetMappDefById(i).SourceField)
        Next
        mapping.Apply()

        ' Preview, then import (creation and update) into the reference base, and into SAP where asked.
        Dim preview As New System.Data.DataTable
        If Not import.TranscoddedLoad(preview, True) Then Throw New Exception(import.LastImportErrors)
        Threading.Thread.Sleep(1000)
        import.ImportToSAP_ImportMode = enImportMode.eFull
        Dim ok As Boolean = import.ImportToSAP(preview, Sub(n, total, what) Console.WriteLine("  {0}/{1} {2}", n, total, what))
        Console.WriteLine("ImportToSAP: " & If(ok, "OK", "errors"))
        For Each r As System.Data.DataRow In preview.Rows
            Console.WriteLine("  row {0}: {1} - {2}", r("#RowNum"), r("Statut Import"), r("Détail"))
        Next

        Console.WriteLine("Reference base (@MG2S_DVT_OITM):")
        Dim cols As New List(Of String)
        rs.DoQuery("SELECT T1.""U_UDT_Prop"", 'U_' || T2.""AliasID"" FROM ""@MG2S_DVT_OITM_P"" T1 INNER JOIN CUFD T2 ON T2.""TableID""='@MG2S_DVT_OITM' AND T2.""AliasID""='Field' || T1.""U_UDT_ZU"" WHERE T1.""U_UDT_Prop"" IN ('ItemCode', 'ItemName', 'ForeignName') ORDER BY 1")
        While Not rs.EoF
            cols.Add("""" & rs.Fields.Item(1).Value & """ AS """ & rs.Fields.Item(0).Value & """")
            rs.MoveNext()
        End While
        rs.DoQuery("SELECT ""Code"", " & String.Join(", ", cols) & " FROM ""@MG2S_DVT_OITM"" ORDER BY ""Code""")
        While Not rs.EoF
            Console.WriteLine("  {0}: {1} | {2} | {3}", rs.Fields.Item(0).Value, rs.Fields.Item("ItemCode").Value, rs.Fields.Item("ItemName").Value, rs.Fields.Item("ForeignName").Value)
            rs.MoveNext()
        End While
        Console.WriteLine("SAP items (OITM):")
        rs.DoQuery("SELECT ""ItemCode"", ""ItemName"", ""U_SYMETIX_DVT_ItemCode"" FROM OITM ORDER BY 1")
        While Not rs.EoF
            Console.WriteLine("  {0} | {1} | {2}", rs.Fields.Item(0).Value, rs.Fields.Item(1).Value, rs.Fields.Item(2).Value)
            rs.MoveNext()
        End While
        ado.Close()
        comp.Disconnect()
    End Sub
End Module
