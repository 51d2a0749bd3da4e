' Stand-in for the maker's MG2S_ClassLib.Objets (formerly IXVINOR_ClassLib.Objets): string, date and path helpers.
' Only the members that the project's files call, written from those callers.
Namespace MG2S_ClassLib
    Partial Public Module Objets

        ''' <summary>The program's folder, with a trailing separator when pEndSeparator.</summary>
        Public Function AppPath(Optional ByVal pEndSeparator As Boolean = False) As String
            Dim p As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            Return If(pEndSeparator, p & IO.Path.DirectorySeparatorChar, p)
        End Function

        ''' <summary>A text made safe inside an SQL string literal (quotes doubled); surrounded by quotes when pAddQuotes.</summary>
        Public Function StrClean(ByVal pText As String, Optional ByVal pAddQuotes As Boolean = False) As String
            Dim s As String = If(pText, "").Replace("'", "''")
            Return If(pAddQuotes, "'" & s & "'", s)
        End Function

        ''' <summary>A date as its ANSI text, yyyyMMdd (an SQL date literal's text; a date user data source's value).</summary>
        Public Function Date2Str(ByVal pDate As Date) As String
            Return pDate.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A date as an SQL date literal's text, yyyy-MM-dd (with the time when pWithTime, in quotes when pWithQuotes).</summary>
        Public Function Date2SQL(ByVal pDate As Date, Optional ByVal pWithTime As Boolean = False, Optional ByVal pWithQuotes As Boolean = False) As String
            Dim s As String = pDate.ToString(If(pWithTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), Globalization.CultureInfo.InvariantCulture)
            Return If(pWithQuotes, "'" & s & "'", s)
        End Function
    End Module
End Namespace
