' Stand-in for the maker's MG2S_ClassLib.Objets (string, number, date, file and settings helpers).
' Only the members that the project's files call, written from those callers.
Namespace MG2S_ClassLib
  Partial Public Module Objets
    Private _LastStamp As String = ""

    ''' <summary>A unique time-stamp string (date, time to the ten-thousandth of a second, and a counter on clash).</summary>
    Public Function TimeStamp() As String
      SyncLock GetType(Objets)
        Dim s As String = Now.ToString("yyyyMMddHHmmssffff")
        Dim n As Integer = 0
        Dim r As String = s
        While String.Compare(r, _LastStamp) <= 0
          n += 1
          r = s & n.ToString("000")
        End While
        _LastStamp = r
        Return r
      End SyncLock
    End Function
  End Module
End Namespace
