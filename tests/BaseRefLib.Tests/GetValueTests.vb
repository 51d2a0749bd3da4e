Imports Xunit
Imports B1_SolriTix_BaseRefLib

''' <summary>The sources of a mapped value (clsObjectForBaseRef.GetValue, read through GetFileValues): a user value
''' (UDV), a concatenation (Concat, plain or SQL:) and a recoding (Recod: strict, approaching, default).</summary>
Public Class GetValueTests

    <Fact>
    Public Sub Udv_and_concat()
        Using h As New LibHost
            Dim o = h.Articles()
            o.LoadFile(h.File("a.csv", "Code;Nom", "A1;Vis", "A2;"), LibHost.Fmt(";"))
            ' The keys are the distinct values over all rows. A fixed UDV gives the same value for
            ' A1 and A2, so there is one key.
            Assert.Equal({"Fixe"}, o.GetFileValues("UDV", "Fixe").Keys)
            ' getdate() turns into today's date as yyyyMMdd.
            Assert.Equal({Format(Now, "yyyyMMdd")}, o.GetFileValues("UDV", "getdate()").Keys)
            ' $[Code] and $[Nom] are replaced by each row's cells. A2's empty Nom gives "A2-".
            Assert.Equal({"A1-Vis", "A2-"}, o.GetFileValues("Concat", "$[Code]-$[Nom]").Keys)
            h.Exec("INSERT INTO OITM (""ItemCode"", ""ItemName"") VALUES ('A1', 'Vis inox')")
            ' After the SQL: prefix, the query runs once per row with $[Code] filled in. A2 has no
            ' OITM row and gives "", which comes first because the keys come out sorted.
            Assert.Equal({"", "Vis inox"}, o.GetFileValues("Concat", "SQL:SELECT ""ItemName"" FROM OITM WHERE ""ItemCode""='$[Code]'").Keys)
        End Using
    End Sub

    <Fact>
    Public Sub Recod_strict_then_approaching_then_default()
        Using h As New LibHost
            ' Three FAM rules are inserted: VIS is strict (UseLike N), EC* is approaching (UseLike
            ' Y), and the third, with IsDflt Y and an empty source, is the default.
            For Each r As String() In {New String() {"1", "N", "N", "VIS", "Visserie"}, New String() {"2", "N", "Y", "EC*", "Ecrous"}, New String() {"3", "Y", "N", "", "Divers"}}
                h.Exec("INSERT INTO ""@MG2S_DVT_RECOD_REF"" (""Code"", ""Name"", ""U_Name"", ""U_IsDflt"", ""U_UseLike"", ""U_Source"", ""U_Target"") VALUES (@p0, @p0, 'FAM', @p1, @p2, @p3, @p4)", r(0), r(1), r(2), r(3), r(4))
            Next
            Dim o = h.Articles()
            o.LoadFile(h.File("a.csv", "Code;Fam", "A1;VIS", "A2;ECR", "A3;BOIS"), LibHost.Fmt(";"))
            ' A1's VIS matches strictly and A2's ECR matches EC*. A3's BOIS matches neither and
            ' falls to the default, Divers.
            Assert.Equal({"Divers", "Ecrous", "Visserie"}, o.GetFileValues("Recod", "FAM{$[Fam]}").Keys)
        End Using
    End Sub
End Class
