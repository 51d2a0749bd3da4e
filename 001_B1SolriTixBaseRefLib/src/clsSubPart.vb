''' <summary>
''' Expands one pricing row into several rows by parsing a packed text column, named "IT." plus the
''' interpreter's Name, into records of quantity with a price or a coefficient. A shared registry,
''' built on first access, holds one instance of each of the three concrete interpreters, keyed by
''' Name. InterpreteRow asks the subclass's InterpreteValues for numbered records. For each record
''' it copies the row's other columns, leaving out those named in ListOfCol, and then adds the
''' record's parsed columns. The coefficient variants share one parser and override InterpreteRow to
''' turn the coefficient into a net price or into a discount percentage.
''' </summary>
Public MustInherit Class clsInterpreteurs

    Private Shared _Interpreteurs As Dictionary(Of String, clsInterpreteurs)
    Public MustOverride ReadOnly Property Name() As String
    Public MustOverride ReadOnly Property Description As String
    ''' <summary>
    ''' Maps each column this interpreter produces to a type name; the keys decide which source-row
    ''' columns are left out, so the parsed values can be added without a duplicate-key error.
    ''' </summary>
    Public MustOverride ReadOnly Property ListOfCol() As Dictionary(Of String, String)

    ''' <summary>
    ''' Must return records keyed 0, 1, 2 and so on, each a Hashtable from column name to value.
    ''' </summary>
    Protected MustOverride Function InterpreteValues(ByVal pVal As String) As Hashtable
    Protected RecordSeparator As String = ";"
    Protected FieldSeparator As String = "="


    Protected Sub New()
    End Sub

    ''' <summary>
    ''' The instances are built once and handed to every caller, so separators changed on one of
    ''' them stay in effect for every later use of that interpreter.
    ''' </summary>
    Public Shared ReadOnly Property ListOfInterpreteur As Dictionary(Of String, clsInterpreteurs)
        Get
            If _Interpreteurs Is Nothing Then
                _Interpreteurs = New Dictionary(Of String, clsInterpreteurs)
                Dim tp As clsInterpreteurs = New Interprete_QTE_PRIX_MULTIPLE
                _Interpreteurs.Add(tp.Name, tp)

                tp = New Interprete_QTE_COEF_MULTIPLE_TONETPRICE()
                _Interpreteurs.Add(tp.Name, tp)

                tp = New Interprete_QTE_COEF_MULTIPLE_TODISCOUNT()
                _Interpreteurs.Add(tp.Name, tp)
            End If

            Return _Interpreteurs
        End Get
    End Property

    ''' <summary>
    ''' Only the first character of each separator matters, because the parsers split on CChar of
    ''' it.
    ''' </summary>
    Public Sub setSepartors(SepRecord As String, SepField As String)
        RecordSeparator = SepRecord
        FieldSeparator = SepField
    End Sub


    Public Overridable Function InterpreteRow(pRow As Hashtable) As Hashtable



        Dim ret As New Hashtable

        ' If the row has no such column, Nothing is passed and the parsers shown return no
        ' records, so the result is an empty Hashtable.
        Dim tp As Hashtable = InterpreteValues(pRow("IT." & Name))

        For Each idx As Integer In tp.Keys
            Dim Base As New Hashtable

            For Each cl As String In pRow.Keys
                ' Dropping the ListOfCol columns here stops the Base.Add calls below from throwing
                ' on keys the record already supplies.
                If cl <> "IT." & Name And Not ListOfCol.ContainsKey(cl) Then
                    Base.Add(cl, pRow(cl))
                End If
            Next

            Dim rgv As Hashtable = tp(idx)
            For Each cl As String In rgv.Keys
                Base.Add(cl, rgv(cl))
            Next

            ' Output rows keep the record's index, so their numbering matches the parsed order
            ' even though Hashtable enumeration order is not fixed.
            ret.Add(idx, Base)
        Next

        Return ret
    End Function

End Class

Public Class Interprete_QTE_PRIX_MULTIPLE
    Inherits clsInterpreteurs

    Public Overrides ReadOnly Property Name As String
        Get
            Return "SPP2_QTE_PRIX"
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "SPP2.Amount->SPP2.Price"
        End Get
    End Property

    Public Overrides ReadOnly Property ListOfCol As Dictionary(Of String, String)
        Get
            Dim RetList As New Dictionary(Of String, String)
            RetList.Add("SPP2.Amount", GetType(Double).ToString)
            RetList.Add("SPP2.Price", GetType(Double).ToString)
            Return RetList
        End Get
    End Property

    Protected Overrides Function InterpreteValues(pVal As String) As Hashtable
        Dim Ret As New Hashtable

        If pVal IsNot Nothing Then

            ' With the default separators, "10=5.5;20=5;" gives records 0 and 1 holding Amount 10
            ' with Price 5.5 and Amount 20 with Price 5; the empty piece after the trailing
            ' separator is skipped.
            For Each brParents As String In pVal.Split(CChar(RecordSeparator))
                If brParents <> "" Then

                    Dim tfvf As New Hashtable
                    ' A record with no field separator has no element (1), so the second lookup
                    ' throws IndexOutOfRangeException.
                    tfvf.Add("SPP2.Amount", MG2S_ClassLib.Objets.xVal(brParents.Split(CChar(FieldSeparator))(0)))
                    tfvf.Add("SPP2.Price", MG2S_ClassLib.Objets.xVal(brParents.Split(CChar(FieldSeparator))(1)))
                    ' Keying by the current count numbers records 0, 1, 2 with no gaps.
                    Ret.Add(Ret.Count, tfvf)
                End If

            Next

        End If


        Return Ret

    End Function
End Class


Public MustInherit Class clsInterprete_QTE_COEF_MULTIPLE
    Inherits clsInterpreteurs

    Protected Overrides Function InterpreteValues(pVal As String) As Hashtable
        Dim Ret As New Hashtable

        If pVal IsNot Nothing Then

            For Each brParents As String In pVal.Split(CChar(RecordSeparator))
                If brParents <> "" Then

                    Dim tfvf As New Hashtable
                    tfvf.Add("SPP2.Amount", MG2S_ClassLib.Objets.xVal(brParents.Split(CChar(FieldSeparator))(0)))
                    tfvf.Add("COEF", MG2S_ClassLib.Objets.xVal(brParents.Split(CChar(FieldSeparator))(1)))
                    ' A record is dropped only when both values equal 1, so "1=1" adds nothing,
                    ' while "1=0.9" or "5=1" is kept. Numbering by Ret.Count leaves no gap for a
                    ' dropped record.
                    If tfvf("COEF") <> 1 OrElse tfvf("SPP2.Amount") <> 1 Then
                        Ret.Add(Ret.Count, tfvf)
                    End If
                End If

            Next

        End If


        Return Ret

    End Function
End Class

Public Class Interprete_QTE_COEF_MULTIPLE_TONETPRICE
    Inherits clsInterprete_QTE_COEF_MULTIPLE

    Public Overrides ReadOnly Property Name As String
        Get
            Return "SPP2_QTE_COEF_PRICE"
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "SPP2.Amount->Coef*SPP2.Price"
        End Get
    End Property

    Public Overrides ReadOnly Property ListOfCol As Dictionary(Of String, String)
        Get
            Dim RetList As New Dictionary(Of String, String)
            RetList.Add("SPP2.Amount", GetType(Double).ToString)
            RetList.Add("SPP2.Price", GetType(Double).ToString)
            Return RetList
        End Get
    End Property

    Public Overrides Function InterpreteRow(pRow As Hashtable) As Hashtable

        Dim ret As New Hashtable

        Dim tp As Hashtable = InterpreteValues(pRow("IT." & Name))
        For Each idx As Integer In tp.Keys
            Dim Base As New Hashtable
            Dim BasePrice As Double = 0
            Dim FoundPriceBase As Boolean = False

            For Each cl As String In pRow.Keys
                ' SPP2.Amount is left out here because each record supplies its own, and
                ' SPP2.Price is held back as the base that the coefficient multiplies.
                If cl <> "IT." & Name And cl <> "SPP2.Amount" Then
                    If cl = "SPP2.Price" Then
                        FoundPriceBase = True
                        BasePrice = pRow(cl)
                    Else
                        Base.Add(cl, pRow(cl))
                    End If
                End If
            Next

            ' This check runs inside the record loop, so a row with no records returns empty
            ' without throwing, even when SPP2.Price is missing.
            If Not FoundPriceBase Then
                Throw New Exception("Impossible de générer un prix net basé sur le coefficient : le prix de base 'SPP2.Price' n'est pas défini")
            End If

            Dim rgv As Hashtable = tp(idx)
            For Each cl As String In rgv.Keys
                If cl = "COEF" Then
                    ' With a base price of 20, the record "10=0.9" becomes Amount 10 with Price
                    ' 18.
                    Base.Add("SPP2.Price", rgv(cl) * BasePrice)
                Else
                    Base.Add(cl, rgv(cl))
                End If
            Next

            ret.Add(idx, Base)
        Next

        Return ret


    End Function
End Class

Public Class Interprete_QTE_COEF_MULTIPLE_TODISCOUNT
    Inherits clsInterprete_QTE_COEF_MULTIPLE

    Public Overrides ReadOnly Property Name As String
        Get
            Return "SPP2_QTE_COEF_DISC"
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "SPP2.Amount->Coef=SPP2.Discount"
        End Get
    End Property

    Public Overrides ReadOnly Property ListOfCol As Dictionary(Of String, String)
        Get
            Dim RetList As New Dictionary(Of String, String)
            RetList.Add("SPP2.Amount", GetType(Double).ToString)
            RetList.Add("SPP2.Discount", GetType(Double).ToString)
            Return RetList
        End Get
    End Property

    Public Overrides Function InterpreteRow(pRow As Hashtable) As Hashtable

        Dim ret As New Hashtable

        Dim tp As Hashtable = InterpreteValues(pRow("IT." & Name))
        For Each idx As Integer In tp.Keys
            Dim Base As New Hashtable

            For Each cl As String In pRow.Keys
                ' Any source columns named SPP2.Amount or SPP2.Discount are left out and replaced
                ' by each record's values.
                If cl <> "IT." & Name And Not ListOfCol.ContainsKey(cl) Then
                    Base.Add(cl, pRow(cl))
                End If
            Next

            Dim rgv As Hashtable = tp(idx)
            For Each cl As String In rgv.Keys
                If cl = "COEF" Then
                    ' The coefficient is read as the fraction of price kept. For example, 0.85
                    ' gives Discount 15, 1 gives 0, and 1.2 gives -20.
                    Base.Add("SPP2.Discount", (1 - rgv(cl)) * 100)
                Else
                    Base.Add(cl, rgv(cl))
                End If
            Next

            ret.Add(idx, Base)
        Next

        Return ret


    End Function
End Class
