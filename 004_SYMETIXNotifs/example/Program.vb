Imports SYMETIX_Notifs

' Shows three notices at the bottom right, updates one, replaces one by key, closes one by key, then closes them all.
' Ends by itself once every notice's thread has ended.
' Optional argument: seconds to wait between steps (default 2).
Module Program
  Sub Main(ByVal args As String())
    Dim pause As Integer = If(args.Length > 0, CInt(args(0)), 2) * 1000
    Dim notices As New List(Of clsNotifs)
    For i As Integer = 1 To 3
      Dim n As New clsNotifs("N" & i)
      n.Title = "Notice " & i
      n.Infos = "Message of notice " & i
      n.Where = "BR"
      n.ShowInThread()
      notices.Add(n)
    Next
    Console.WriteLine("3 notices shown")
    Threading.Thread.Sleep(pause)
    notices(0).SetMessage("Notice 1", "Message updated by SetMessage")
    Console.WriteLine("notice N1 updated")
    Threading.Thread.Sleep(pause)
    Dim r As New clsNotifs("N2")
    r.Title = "Notice 2 (replaced)"
    r.Infos = "Same key N2: the old notice was closed"
    r.Where = "BR"
    r.ShowInThread()
    Console.WriteLine("notice N2 replaced; open: " & clsNotifs.colNotifs.Count)
    Threading.Thread.Sleep(pause)
    clsNotifs.Close("N3")
    Console.WriteLine("notice N3 closed; open: " & clsNotifs.colNotifs.Count)
    Threading.Thread.Sleep(pause)
    clsNotifs.Close("*")
    Console.WriteLine("all closed; open: " & clsNotifs.colNotifs.Count)
  End Sub
End Module
