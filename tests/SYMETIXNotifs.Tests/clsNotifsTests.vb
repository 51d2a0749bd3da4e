Imports System.Windows.Forms
Imports SYMETIX_Notifs
Imports Xunit

<Collection("Notifs")>
Public Class clsNotifsTests
  Implements IDisposable

  Public Sub Dispose() Implements IDisposable.Dispose
    clsNotifs.Close("*")
  End Sub

  Private Shared Function Notice(ByVal pKey As String, ByVal pWhere As String, Optional ByVal pInfos As String = "ligne") As clsNotifs
    Dim n As New clsNotifs(pKey)
    n.Title = "Titre " & pKey
    n.Infos = pInfos
    n.Where = pWhere
    n.ShowInThread()
    Return n
  End Function

  <Fact>
  Public Sub NoticesStackReplaceByKeyAndCloseAll()
    Dim a = Notice("a", "BR")
    Dim b = Notice("b", "BR")
    Dim c = Notice("c", "BR")
    Assert.Equal(3, clsNotifs.colNotifs.Count)
    ' Bottom stacking: each new notice stands above the previous one, at the right edge.
    Assert.True(b.hWaitForm.Top + b.hWaitForm.Height <= a.hWaitForm.Top)
    Assert.True(c.hWaitForm.Top + c.hWaitForm.Height <= b.hWaitForm.Top)
    Assert.Equal(Screen.PrimaryScreen.WorkingArea.Width - a.hWaitForm.Width - 10, a.hWaitForm.Left)

    b.SetMessage("Nouveau", "texte mis à jour")
    Assert.Equal("texte mis à jour", b.hWaitForm.Infos.Text)

    ' Same key: the old notice is closed and replaced.
    Dim b2 = Notice("b", "BR", "remplacée")
    Assert.Null(b.hWaitForm)
    Assert.Same(b2, clsNotifs.colNotifs("b"))
    Assert.Equal(3, clsNotifs.colNotifs.Count)

    clsNotifs.Close("*")
    Assert.Equal(0, clsNotifs.colNotifs.Count)
    Assert.Null(a.hWaitForm)
    Assert.Null(b2.hWaitForm)
  End Sub

  <Fact>
  Public Sub TopStackingGoesDownFromTheTop()
    Dim a = Notice("t1", "TL")
    Dim b = Notice("t2", "TL")
    Assert.True(a.hWaitForm.Top >= 0 AndAlso a.hWaitForm.Top < 20)
    Assert.True(b.hWaitForm.Top >= a.hWaitForm.Top + a.hWaitForm.Height)
    Assert.Equal(10, a.hWaitForm.Left)
  End Sub

  <Fact>
  Public Sub EmptyKeyGetsAUniqueKey()
    Dim a As New clsNotifs()
    Dim b As New clsNotifs()
    Assert.NotEqual("", a.Key)
    Assert.NotEqual(a.Key, b.Key)
  End Sub
End Class
