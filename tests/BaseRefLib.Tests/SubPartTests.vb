Imports Xunit
Imports B1_SolriTix_BaseRefLib

''' <summary>The quantity-break interpreters of clsSubPart.vb (a special-price row split into one row a break).</summary>
Public Class SubPartTests

    ''' <summary>
    ''' Builds a source row: the break text under "IT." plus the interpreter name, ItemCode A1, and
    ''' extra key/value pairs taken from kv two at a time.
    ''' </summary>
    Private Shared Function Row(ByVal name As String, ByVal breaks As String, ParamArray kv As Object()) As Hashtable
        Dim r As New Hashtable From {{"IT." & name, breaks}, {"OSPP.ItemCode", "A1"}}
        For i As Integer = 0 To kv.Length - 1 Step 2
            r.Add(kv(i), kv(i + 1))
        Next
        Return r
    End Function

    <Fact>
    Public Sub Quantity_price_breaks_with_own_separators()
        Dim it As clsInterpreteurs = clsInterpreteurs.ListOfInterpreteur("SPP2_QTE_PRIX")
        ' The break separator becomes "|" and the quantity/value separator ":". They are set back
        ' to ";" and "=" right after, the separators the other test's break strings use.
        it.setSepartors("|", ":")
        ' "10:9.5|50:8|" gives two breaks, 10 at 9.5 and 50 at 8. The trailing "|" adds no third
        ' row.
        Dim res As Hashtable = it.InterpreteRow(Row("SPP2_QTE_PRIX", "10:9.5|50:8|"))
        it.setSepartors(";", "=")
        Assert.Equal(2, res.Count)
        Assert.Equal(50.0, CDbl(res(1)("SPP2.Amount")))
        Assert.Equal(8.0, CDbl(res(1)("SPP2.Price")))
        ' Each result row keeps the source fields, such as ItemCode, and drops the IT. break
        ' field.
        Assert.Equal("A1", res(0)("OSPP.ItemCode"))
        Assert.False(res(0).ContainsKey("IT.SPP2_QTE_PRIX"))
    End Sub

    <Fact>
    Public Sub Coefficient_breaks_give_net_price_or_discount()
        ' Price 20 and quantity 1 with the breaks 1=1 and 10=0.9 give a single row: quantity 10 at
        ' a net price of 20 × 0.9 = 18.
        Dim net As Hashtable = clsInterpreteurs.ListOfInterpreteur("SPP2_QTE_COEF_PRICE").InterpreteRow(Row("SPP2_QTE_COEF_PRICE", "1=1;10=0.9", "SPP2.Price", 20.0, "SPP2.Amount", 1.0))
        Assert.Equal(1, net.Count)
        Assert.Equal(18.0, CDbl(net(0)("SPP2.Price")), 6)
        Assert.Equal(10.0, CDbl(net(0)("SPP2.Amount")))

        ' Without SPP2.Price in the row, the coefficient interpreter throws, and the message names
        ' the missing field.
        Dim ex = Assert.Throws(Of Exception)(Function() clsInterpreteurs.ListOfInterpreteur("SPP2_QTE_COEF_PRICE").InterpreteRow(Row("SPP2_QTE_COEF_PRICE", "10=0.9")))
        Assert.Contains("SPP2.Price", ex.Message)

        ' The coefficient 0.85 becomes a discount of (1 − 0.85) × 100 = 15, which replaces the
        ' row's 3. The price stays 20.
        Dim disc As Hashtable = clsInterpreteurs.ListOfInterpreteur("SPP2_QTE_COEF_DISC").InterpreteRow(Row("SPP2_QTE_COEF_DISC", "5=0.85", "SPP2.Price", 20.0, "SPP2.Discount", 3.0))
        Assert.Equal(15.0, CDbl(disc(0)("SPP2.Discount")), 6)
        Assert.Equal(20.0, CDbl(disc(0)("SPP2.Price")))
    End Sub
End Class
