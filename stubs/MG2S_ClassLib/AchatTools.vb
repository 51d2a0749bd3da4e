' Stand-in for the maker's MG2S_ClassLib members that 001_B1SolriTixBaseRefLib and 006_B1SolriTixAchatTools call
' beyond the stand-in's core: number helpers of Objets, and clsChrono. Written from those callers.
Namespace MG2S_ClassLib
    Partial Public Module Objets

        ''' <summary>A number as SQL literal text (decimal point), in quotes when pAddQuotes; empty or not a number gives 0.
        ''' With pDecimalPoint False the user's decimal separator is kept.</summary>
        Public Function ValClean(ByVal pValue As Object, Optional ByVal pAddQuotes As Boolean = False, Optional ByVal pDecimalPoint As Boolean = True) As String
            Dim d As Double = xVal(pValue)
            Dim s As String = If(pDecimalPoint, d.ToString(Globalization.CultureInfo.InvariantCulture), d.ToString(Globalization.CultureInfo.CurrentCulture))
            Return If(pAddQuotes, "'" & s & "'", s)
        End Function

        ''' <summary>A number read from a value or a text whichever its decimal separator ("1,5" or "1.5"); 0 when it is none.</summary>
        Public Function xVal(ByVal pValue As Object) As Double
            If pValue Is Nothing OrElse TypeOf pValue Is DBNull Then Return 0
            If Not TypeOf pValue Is String Then
                Try
                    Return Convert.ToDouble(pValue)
                Catch ex As InvalidCastException
                    Return 0
                End Try
            End If
            Dim s As String = CStr(pValue).Trim.Replace(" ", "").Replace(Chr(160), "").Replace(",", ".")
            Dim d As Double
            If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
            Return 0
        End Function

        Public Function Max(ByVal pValue1 As Integer, ByVal pValue2 As Integer) As Integer
            Return Math.Max(pValue1, pValue2)
        End Function
    End Module

    ''' <summary>A stopwatch: started at creation when pStart.</summary>
    Public Class clsChrono
        Private ReadOnly _Watch As New Diagnostics.Stopwatch

        Public Sub New(Optional ByVal pStart As Boolean = True, Optional ByVal pHighResolution As Boolean = True)
            If pStart Then _Watch.Start()
        End Sub

        ''' <summary>Seconds elapsed since the start.</summary>
        Public ReadOnly Property ValueSeconds As Double
            Get
                Return _Watch.Elapsed.TotalSeconds
            End Get
        End Property
    End Class
End Namespace
