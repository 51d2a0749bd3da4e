Imports Xunit
Imports B1_SolriTix_BaseRefLib
Imports B1_SolriTix_BaseRefLib.clsObjectForBaseRef

''' <summary>GenereErrorFile: the mapped rows marked ERREUR in the preview, written as CSV or, for a .xml name, as XML.</summary>
Public Class ErrorFileTests

    ''' <summary>
    ''' Two data rows, VIS and ECR, go through the user-table mapping into the preview. Only the
    ''' second is then marked ERREUR, so the error file must hold ECR and not VIS.
    ''' </summary>
    <Fact>
    Public Sub Rejected_rows_in_csv_and_xml()
        Using h As New LibHost
            Dim o As New clsUserTableForBaseRef("MG2S_DVT_RECOD_REF", "BaseRefTests", h.Comp, h.Ado, AddressOf h.StatusBar)
            o.LoadFile(h.File("r.csv", "Code;Name;U_Source;U_Target", "1;1;VIS;Visserie", "2;2;ECR;Ecrous"), LibHost.Fmt(";"))
            o.MappageDefinition(enImportObjectType.eUserTable).Apply()
            Dim preview As New System.Data.DataTable
            Assert.True(o.TranscoddedLoad(preview, True), o.LastImportErrors)
            ' Index 1 is the ECR line. GenereErrorFile keeps only the preview rows whose "Statut
            ' Import" reads ERREUR.
            preview.Rows(1)("Statut Import") = "ERREUR"

            Dim csv As String = IO.Path.Combine(h.Dir, "err.csv")
            o.GenereErrorFile(csv, preview)
            ' Read with iso-8859-1, the encoding LibHost.File writes in. Two lines means a header
            ' plus the one rejected row.
            Dim lines As String() = IO.File.ReadAllLines(csv, Text.Encoding.GetEncoding("iso-8859-1"))
            Assert.Equal(2, lines.Length)
            ' The header names are sorted before the comparison, so the check does not depend on
            ' the column order the file is written in.
            Assert.Equal({"Code", "Name", "U_Source", "U_Target"}, lines(0).Split(";"c).OrderBy(Function(s) s).ToArray)
            Assert.Contains("ECR", lines(1).Split(";"c))
            Assert.DoesNotContain("VIS", lines(1).Split(";"c))

            Dim xml As String = IO.Path.Combine(h.Dir, "err.xml")
            o.GenereErrorFile(xml, preview)
            Dim doc As New Xml.XmlDocument
            doc.Load(xml)
            ' "*" takes the children of the root element, one per written row. A count of 1 shows
            ' the VIS row was left out.
            Dim rows = doc.DocumentElement.SelectNodes("*")
            Assert.Equal(1, rows.Count)
            Assert.Equal("Ecrous", rows(0).SelectSingleNode("U_Target").InnerText)
        End Using
    End Sub
End Class
