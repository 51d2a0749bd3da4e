Imports System.Drawing
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports SYMETIX_Notifs
Imports Xunit

' The notices as a person sees them: each test reads the screen back (Xvfb, no compositor, so a notice shows its own
' colours) where clsNotifs placed each notice, and runs within a time limit.
<Collection("Notifs")>
Public Class clsNotifsTests
  Implements IDisposable

  ''' <summary>Seconds a test may take.</summary>
  Private Const TimeLimit As Integer = 60
  ''' <summary>Seconds the screen may take to show a change.</summary>
  Private Const ScreenWait As Integer = 10

  Public Sub Dispose() Implements IDisposable.Dispose
    WithinTimeLimit(Sub() clsNotifs.Close("*"))
  End Sub

  ''' <summary>Runs body on a thread of its own; fails when it takes longer than TimeLimit (a hang).</summary>
  Private Shared Sub WithinTimeLimit(ByVal body As Action)
    Dim failure As ExceptionDispatchInfo = Nothing
    Dim t As New Thread(Sub()
                          Try
                            body()
                          Catch ex As Exception
                            failure = ExceptionDispatchInfo.Capture(ex)
                          End Try
                        End Sub)
    t.IsBackground = True
    t.Start()
    If Not t.Join(TimeLimit * 1000) Then Throw New TimeoutException("not done in " & TimeLimit & " s")
    If failure IsNot Nothing Then failure.Throw()
  End Sub

  Private Shared Function Notice(ByVal pKey As String, ByVal pWhere As String, Optional ByVal pInfos As String = "ligne") As clsNotifs
    Dim n As New clsNotifs(pKey)
    n.Title = "Titre " & pKey
    n.Infos = pInfos
    n.Where = pWhere
    n.ShowInThread()
    Return n
  End Function

  ''' <summary>What the screen shows in place.</summary>
  Private Shared Function Shot(ByVal place As Rectangle) As Bitmap
    Dim b As New Bitmap(place.Width, place.Height)
    Using g As Graphics = Graphics.FromImage(b)
      g.CopyFromScreen(place.Location, Point.Empty, place.Size)
    End Using
    Return b
  End Function

  Private Shared Function Near(ByVal a As Color, ByVal b As Color) As Boolean
    Return Math.Abs(CInt(a.R) - b.R) <= 8 AndAlso Math.Abs(CInt(a.G) - b.G) <= 8 AndAlso Math.Abs(CInt(a.B) - b.B) <= 8
  End Function

  Private Shared Function DarkPixels(ByVal s As Bitmap, ByVal r As Rectangle) As Integer
    Dim n As Integer = 0
    For y As Integer = Math.Max(r.Top, 0) To Math.Min(r.Bottom, s.Height) - 1
      For x As Integer = Math.Max(r.Left, 0) To Math.Min(r.Right, s.Width) - 1
        Dim c As Color = s.GetPixel(x, y)
        If CInt(c.R) + c.G + c.B < 300 Then n += 1
      Next
    Next
    Return n
  End Function

  ''' <summary>Points of a notice that no text covers: its corners and the middle of its bottom edge.</summary>
  Private Shared Function Margins(ByVal size As Size) As Point()
    Return {New Point(2, 2), New Point(size.Width - 3, 2), New Point(2, size.Height - 3),
            New Point(size.Width - 3, size.Height - 3), New Point(size.Width \ 2, size.Height - 3)}
  End Function

  ''' <summary>The screen shows notice f at place: its colour all round, a title above its message and the message.</summary>
  Private Shared Function Shows(ByVal f As frmNotifs, ByVal place As Rectangle) As Boolean
    Using s As Bitmap = Shot(place)
      For Each p As Point In Margins(place.Size)
        If Not Near(s.GetPixel(p.X, p.Y), f.BackColor) Then Return False
      Next
      Dim message As Rectangle = f.Infos.Bounds
      Return DarkPixels(s, New Rectangle(0, 0, place.Width, message.Top)) >= 10 AndAlso DarkPixels(s, message) >= 10
    End Using
  End Function

  ''' <summary>The screen shows nothing of notice f at place: none of its margins has its colour.</summary>
  Private Shared Function ShowsNothingOf(ByVal f As frmNotifs, ByVal place As Rectangle) As Boolean
    Using s As Bitmap = Shot(place)
      For Each p As Point In Margins(place.Size)
        If Near(s.GetPixel(p.X, p.Y), f.BackColor) Then Return False
      Next
      Return True
    End Using
  End Function

  Private Shared Function Eventually(ByVal condition As Func(Of Boolean)) As Boolean
    Dim limit As DateTime = DateTime.UtcNow.AddSeconds(ScreenWait)
    Do
      If condition() Then Return True
      If DateTime.UtcNow > limit Then Return False
      Thread.Sleep(50)
    Loop
  End Function

  ''' <summary>Notice n is open, visible and painted at its place on screen.</summary>
  Private Shared Sub AssertShown(ByVal n As clsNotifs)
    Dim f As frmNotifs = n.hWaitForm
    Assert.NotNull(f)
    Assert.True(f.NoticeThread.IsAlive, n.Key & ": its thread has ended")
    ' ShowInThread returns once the notice's thread is about to show it.
    Assert.True(Eventually(Function() f.Visible), n.Key & ": not visible")
    Dim place As Rectangle = f.Bounds
    Assert.True(Eventually(Function() Shows(f, place)), n.Key & ": not seen on screen at " & place.ToString)
  End Sub

  ''' <summary>Notice window f, which stood at place, is closed: not visible, its thread ended, off the screen.</summary>
  Private Shared Sub AssertGone(ByVal f As frmNotifs, ByVal place As Rectangle)
    Assert.False(f.Visible AndAlso Not f.IsDisposed, f.Key & ": still visible")
    Assert.True(f.NoticeThread.Join(5000), f.Key & ": its thread has not ended")
    Assert.True(Eventually(Function() ShowsNothingOf(f, place)), f.Key & ": still on screen at " & place.ToString)
  End Sub

  <Fact>
  Public Sub NoticesStackReplaceByKeyAndCloseAll()
    WithinTimeLimit(
      Sub()
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        Dim a = Notice("a", "BR")
        Dim b = Notice("b", "BR")
        Dim c = Notice("c", "BR")
        Assert.Equal(3, clsNotifs.colNotifs.Count)
        Dim fa = a.hWaitForm, fb = b.hWaitForm, fc = c.hWaitForm
        ' Bottom right: the first notice just above the bottom of the working area, each next one just above the
        ' one before, the same margin each time, all 10 pixels from the right edge.
        Dim margin As Integer = area.Height - fa.Bottom
        Assert.InRange(margin, 1, 20)
        Assert.Equal(fa.Top - margin, fb.Bottom)
        Assert.Equal(fb.Top - margin, fc.Bottom)
        For Each f In {fa, fb, fc}
          Assert.Equal(area.Width - f.Width - 10, f.Left)
        Next
        For Each n In {a, b, c}
          AssertShown(n)
        Next

        ' An update is drawn on the notice.
        Dim title As New Rectangle(fb.Left, fb.Top, fb.Width, fb.Infos.Top)
        Dim before As Bitmap = Shot(title)
        b.SetMessage("Nouveau", "texte mis à jour")
        Assert.Equal("texte mis à jour", fb.Infos.Text)
        Assert.True(Eventually(Function()
                                 Using now As Bitmap = Shot(title)
                                   For y As Integer = 0 To now.Height - 1
                                     For x As Integer = 0 To now.Width - 1
                                       If now.GetPixel(x, y) <> before.GetPixel(x, y) Then Return True
                                     Next
                                   Next
                                 End Using
                                 Return False
                               End Function), "the new title is not drawn")
        before.Dispose()
        AssertShown(b)

        ' Same key: the old notice is closed, the new one stacks above the others.
        Dim placeB As Rectangle = fb.Bounds
        Dim b2 = Notice("b", "BR", "remplacée")
        Assert.Null(b.hWaitForm)
        Assert.Same(b2, clsNotifs.colNotifs("b"))
        Assert.Equal(3, clsNotifs.colNotifs.Count)
        AssertGone(fb, placeB)
        Dim fb2 = b2.hWaitForm
        Assert.Equal(fc.Top - margin, fb2.Bottom)
        AssertShown(b2)

        ' Closed by key: that notice only.
        Dim placeC As Rectangle = fc.Bounds
        clsNotifs.Close("c")
        Assert.Null(c.hWaitForm)
        Assert.Equal(2, clsNotifs.colNotifs.Count)
        AssertGone(fc, placeC)
        AssertShown(a)
        AssertShown(b2)

        ' All.
        Dim placeA As Rectangle = fa.Bounds, placeB2 As Rectangle = fb2.Bounds
        clsNotifs.Close("*")
        Assert.Equal(0, clsNotifs.colNotifs.Count)
        Assert.Null(a.hWaitForm)
        Assert.Null(b2.hWaitForm)
        AssertGone(fa, placeA)
        AssertGone(fb2, placeB2)
      End Sub)
  End Sub

  <Fact>
  Public Sub TopStackingGoesDownFromTheTop()
    WithinTimeLimit(
      Sub()
        Dim a = Notice("t1", "TL")
        Dim b = Notice("t2", "TL")
        Dim fa = a.hWaitForm, fb = b.hWaitForm
        Assert.True(fa.Top >= 0 AndAlso fa.Top < 20)
        Assert.True(fb.Top >= fa.Bottom)
        Assert.Equal(10, fa.Left)
        AssertShown(a)
        AssertShown(b)
        Dim placeA As Rectangle = fa.Bounds, placeB As Rectangle = fb.Bounds
        clsNotifs.Close("*")
        AssertGone(fa, placeA)
        AssertGone(fb, placeB)
      End Sub)
  End Sub

  <Fact>
  Public Sub EmptyKeyGetsAUniqueKey()
    Dim a As New clsNotifs()
    Dim b As New clsNotifs()
    Assert.NotEqual("", a.Key)
    Assert.NotEqual(a.Key, b.Key)
  End Sub
End Class
