Imports Xunit
Imports B1_SolriTix_BaseRefLib
Imports B1_SolriTix_BaseRefLib.clsObjectForBaseRef

''' <summary>clsObjectForBaseRef.LoadFile: separators, header line, start line, XML by values and by attributes.</summary>
Public Class LoadFileTests

    ''' <summary>
    ''' Passing the column number as text, with an empty expression, returns that column's distinct
    ''' values. They come out sorted, so Vis and Ecrou give {"Ecrou", "Vis"}.
    ''' </summary>
    Private Shared Function Col(ByVal o As clsObjectForBaseRef, ByVal c As Integer) As List(Of String)
        Return o.GetFileValues(c.ToString, "").Keys.ToList
    End Function

    <Fact>
    Public Sub Separators_and_header_line()
        Using h As New LibHost
            Dim o = h.Articles()
            ' LoadFile returns "OK" on success and a French message otherwise. The second test
            ' checks those messages.
            Assert.Equal("OK", o.LoadFile(h.File("a.csv", "ItemCode;ItemName", "A1;Vis", "A2;Ecrou"), LibHost.Fmt(";")))
            Assert.Equal(2, o.ColCount)
            Assert.Equal("ItemName", o.colName(1))
            Assert.Equal({"Ecrou", "Vis"}, Col(o, 1))

            o = h.Articles()
            ' "{TAB}" as the separator stands for a tab character.
            Assert.Equal("OK", o.LoadFile(h.File("t.txt", "Code" & vbTab & "Nom", "A1" & vbTab & "Vis", "A2" & vbTab & "Ecrou"), LibHost.Fmt("{TAB}")))
            Assert.Equal({"A1", "A2"}, Col(o, 0))

            ' Without a header line the columns are named after their number, and the first line is data; an empty cell
            ' is an empty value.
            o = h.Articles()
            ' With the header flag False, the first line "A1;Vis" counts as data and column 1 is
            ' named "Col no 1".
            Assert.Equal("OK", o.LoadFile(h.File("n.csv", "A1;Vis", "A2;Ecrou", "A3;"), LibHost.Fmt(";", False)))
            Assert.Equal("Col no 1", o.colName(1))
            Assert.Equal({"A1", "A2", "A3"}, Col(o, 0))
            ' A3's empty cell becomes the key "", which sorts first.
            Assert.Equal({"", "Ecrou", "Vis"}, Col(o, 1))

            ' Quoted values lose their quotes, the first column's too.
            o = h.Articles()
            ' The quotes around the header names and the values are stripped in every column, the
            ' first included.
            Assert.Equal("OK", o.LoadFile(h.File("q.csv", """Code"";""Nom""", """A1"";""Vis"""), LibHost.Fmt(";")))
            Assert.Equal("Code", o.colName(0))
            Assert.Equal({"A1"}, Col(o, 0))

            ' Start line 3 with a header: the first data line is skipped; a repeated header name is numbered.
            o = h.Articles()
            Assert.Equal("OK", o.LoadFile(h.File("s.csv", "Code,Code", "X,1", "Y,2"), LibHost.Fmt(",", True, 3)))
            Assert.Equal("Code(2)", o.colName(1))
            Assert.Equal({"2"}, Col(o, 1))
        End Using
    End Sub

    <Fact>
    Public Sub Wrong_separator_and_uneven_lines_are_refused()
        Using h As New LibHost
            ' A semicolon file read with a comma separator is refused.
            Assert.StartsWith("Le fichier ne semble pas utiliser le séparateur", h.Articles().LoadFile(h.File("a.csv", "ItemCode;ItemName", "A1;Vis"), LibHost.Fmt(",")))
            ' A data line of three fields under a header of two is refused as incoherent.
            Assert.StartsWith("Le fichier ne semble pas cohérent", h.Articles().LoadFile(h.File("b.csv", "ItemCode;ItemName", "A1;Vis;x"), LibHost.Fmt(";")))
            Assert.Equal("Le fichier est vide", h.Articles().LoadFile(h.File("c.csv", ""), LibHost.Fmt(";")))
        End Using
    End Sub

    <Fact>
    Public Sub Xml_by_values_and_by_attributes()
        Using h As New LibHost
            ' Only format is set. The separator, header and start fields keep their default values
            ' for XML.
            Dim f As str_FileFormat
            f.format = Ref_Format.Xml_ByValues
            Dim o = h.Articles()
            ' The second Article lists its elements in the other order. Columns are matched by
            ' name, so A2 still lands in column 0.
            Assert.Equal("OK", o.LoadFile(h.File("v.xml", "<Articles><Article><ItemCode>A1</ItemCode><ItemName>Vis</ItemName></Article>",
                                                 "<Article><ItemName>Ecrou</ItemName><ItemCode>A2</ItemCode></Article></Articles>"), f))
            Assert.Equal({"ItemCode", "ItemName"}, {o.colName(0), o.colName(1)})
            Assert.Equal({"A1", "A2"}, Col(o, 0))

            f.format = Ref_Format.Xml_ByAttributes
            o = h.Articles()
            ' By attributes, too, their order in each element does not matter.
            Assert.Equal("OK", o.LoadFile(h.File("a.xml", "<Articles><Article ItemCode=""A1"" ItemName=""Vis""/><Article ItemName=""Ecrou"" ItemCode=""A2""/></Articles>"), f))
            Assert.Equal({"Ecrou", "Vis"}, Col(o, 1))
            ' An unclosed root element makes LoadFile return something other than "OK".
            Assert.NotEqual("OK", o.LoadFile(h.File("bad.xml", "<Articles>"), f))
        End Using
    End Sub
End Class
