' Shows always-on-top notification popups, each run modally on its own STA thread, and tracks them
' in a shared table keyed by notification key. A caller sets Title, Infos and Where, then calls
' ShowInThread. ShowInThread finds the edge of the existing stack and starts a thread that runs
' Show to build and place the form. It then registers the instance, waits until the form is
' placed, and calls RefreshPositions to shrink and restack the popups if the stack overflows the
' working area. Close removes one popup, or all of them when given an empty key or "*".
Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms
Imports SYMETIX_Notifs.clsNotifs

Public Class clsNotifs
  Public hWaitForm As frmNotifs = Nothing
  Public ReadOnly Key As String = ""
  Public Title As String = ""
  Public Infos As String = ""
  ''' <summary>
  ''' The first letter of Where picks the vertical edge (T, B, or centred for anything else) and the
  ''' last letter picks the horizontal one (L, R, or centred otherwise), so "BR" is bottom right.
  ''' </summary>
  Public Where As String = "BR"
  ''' <summary>
  ''' Edge that Show stacks from, computed by ShowInThread before the thread starts.
  ''' </summary>
  Private Top As Integer = 0
  ''' <summary>
  ''' NewHeight and NewTop carry values from RefreshPositions to SetHeight and SetTop when the form
  ''' belongs to another thread.
  ''' </summary>
  Private NewHeight As Integer = 0
  Private NewTop As Integer = 0
  ''' <summary>
  ''' Set by Show once the form is placed; ShowInThread spins on it.
  ''' </summary>
  Private IsShow As Boolean = False

  ''' <summary>
  ''' Parameterless so they can bind to SetHeight and SetTop.
  ''' </summary>
  Private Delegate Sub dMAJHeightBulle()
  Private Delegate Sub dMAJTopBulle()

  ''' <summary>
  ''' Open notifications keyed by Key.
  ''' </summary>
  Public Shared colNotifs As New Hashtable

  ''' <summary>
  ''' Without a key a timestamp is used; reusing a key replaces the earlier popup.
  ''' </summary>
  Sub New(Optional ByVal pKey As String = "")
    If pKey = "" Then
      Me.Key = MG2S_ClassLib.Objets.TimeStamp
    Else
      Me.Key = pKey
    End If
  End Sub

  ''' <summary>
  ''' Thread entry point; it takes no arguments, so it forwards the fields.
  ''' </summary>
  Public Sub ShowShowInThread()
    Me.Show(Me.Title, Me.Infos, Me.Where, Me.Top)
  End Sub

  ''' <summary>
  ''' Form height is the text's preferred height plus 37 pixels scaled by DpiY/96. For example, at
  ''' 144 DPI with 40-pixel text, 37*1.5+40 = 95.5, which is rounded to 96 when assigned. ShowDialog
  ''' blocks this thread until the form closes.
  ''' </summary>
  Public Sub Show(Optional ByVal pTitle As String = "Appel entrant", Optional ByVal pMessage As String = "Traitement en cours..." & vbCrLf & "Merci de bien vouloir patienter...", Optional ByVal pWhere As String = "BR", Optional ByVal sumHeight As Integer = 0)
    If hWaitForm IsNot Nothing Then
      hWaitForm.Close()
    End If
    hWaitForm = New SYMETIX_Notifs.frmNotifs
    hWaitForm.Key = Key
    hWaitForm.frmNotifs_Load(Nothing, Nothing)

    hWaitForm.OpaciteNominale = 204
    hWaitForm.SetOpacite(hWaitForm.OpaciteNominale)
    hWaitForm.SetInfos(pTitle, pMessage)

    Dim g As Graphics = hWaitForm.Infos.CreateGraphics
    Dim W, H As Integer

    ' Measured first so the form fits the wrapped message.
    H = hWaitForm.Infos.GetPreferredSize(hWaitForm.Infos.Size).Height

    W = 37 * g.DpiY / 96 + H
    hWaitForm.Height = W
    hWaitForm.Infos.Height = H + 3

    Select Case Left(pWhere, 1)
      Case "T"
        hWaitForm.Top = Top + 5 * g.DpiY / 96
      Case "B"
        hWaitForm.Top = Top - W - 5 * g.DpiY / 96
      Case Else
        hWaitForm.Top = (Screen.PrimaryScreen.WorkingArea.Height - hWaitForm.Height) / 2
    End Select
    g.Dispose()
    Select Case Right(pWhere, 1)
      Case "L"
        hWaitForm.Left = 10
      Case "R"
        hWaitForm.Left = Screen.PrimaryScreen.WorkingArea.Width - hWaitForm.Width - 10
      Case Else
        hWaitForm.Left = (Screen.PrimaryScreen.WorkingArea.Width - hWaitForm.Width) / 2
    End Select

    hWaitForm.TopMost = True

    ' Set before ShowDialog because ShowDialog does not return while the popup is open, and
    ' ShowInThread is waiting for the position.
    IsShow = True
    hWaitForm.ShowDialog()
  End Sub

  Public Sub ShowInThread()
    Dim counter As Integer
    ' Start at the screen edge, then move past every open popup: for T, to the lowest bottom;
    ' otherwise, to the highest top.
    Me.Top = IIf(Left(Me.Where, 1) = "T", 0, Screen.PrimaryScreen.WorkingArea.Height)

    ' Closing a popup with the same key keeps colNotifs.Add from failing on a duplicate key.
    If colNotifs.Contains(Me.Key) Then
      clsNotifs.Close(Me.Key)
    End If

    Dim Notifs As clsNotifs
    For Each Notifs In clsNotifs.colNotifs.Values
      Select Case Left(Me.Where, 1)
        Case "T"
          If Me.Top < (Notifs.hWaitForm.Top + Notifs.hWaitForm.Height) Then Me.Top = Notifs.hWaitForm.Top + Notifs.hWaitForm.Height
        Case "B"
          If Me.Top > Notifs.hWaitForm.Top Then Me.Top = Notifs.hWaitForm.Top
        Case Else
          If Me.Top > Notifs.hWaitForm.Top Then Me.Top = Notifs.hWaitForm.Top
      End Select
    Next

    ' STA is needed for the Windows Forms message loop on the new thread.
    Dim bulle As New Thread(AddressOf Me.ShowShowInThread)
    bulle.SetApartmentState(ApartmentState.STA)
    bulle.Start()
    clsNotifs.colNotifs.Add(Me.Key, Me)
    counter = 1
    ' Waits until Show has placed the form, since RefreshPositions reads hWaitForm.Top.
    While IsShow = False
      Thread.Sleep(1)
      counter = counter + 1
    End While
    RefreshPositions()
  End Sub

  Public Shared Sub Close(ByVal pKey As String)
    ' Keys are copied first because closing removes entries from colNotifs, which cannot change
    ' while it is being enumerated.
    If pKey = "" Or pKey = "*" Then
      Dim colIndex As New Collection
      For Each pKey In colNotifs.Keys
        colIndex.Add(pKey)
      Next
      For Each pKey In colIndex
        Close(pKey)
      Next

    Else
      If colNotifs.Contains(pKey) Then
        DirectCast(colNotifs.Item(pKey), clsNotifs).Close()
      End If
    End If
  End Sub

  Public Sub Close()
    If hWaitForm IsNot Nothing Then
      hWaitForm.CloseForm()
      hWaitForm = Nothing
      IsShow = False
      ' Lets pending window messages run so the closed popup disappears at once.
      Application.DoEvents()
    End If
    colNotifs.Remove(Me.Key)
  End Sub

  Public Sub SetMessage(ByVal pStatus As String, ByVal pMessage As String)
    hWaitForm.SetInfos(pStatus, pMessage)
    hWaitForm.Refresh()
  End Sub

  ''' <summary>
  ''' Runs on the form's own thread through a delegate from RefreshPositions.
  ''' </summary>
  Public Sub SetHeight()
    hWaitForm.Height = NewHeight
  End Sub

  Public Sub SetTop()
    hWaitForm.Top = NewTop
  End Sub

  ''' <summary>
  ''' Acts only when the new popup does not fit. Then each popup at least as tall as its share
  ''' (working-area height divided by count) is shrunk to that share less a 5-pixel scaled margin,
  ''' and all popups are restacked in Hashtable enumeration order. For example, with height 1000, 4
  ''' popups and 96 DPI, a 300-pixel popup becomes 245, and in bottom stacking it goes first at
  ''' 1000-245-5 = 750.
  ''' </summary>
  Private Sub RefreshPositions()
    Dim LastTop As Integer = -1
    Dim LastHeight As Integer = -1
    Dim gNotifs As Graphics = Nothing
    Dim MaxHeight As Integer = Screen.PrimaryScreen.WorkingArea.Height

    Select Case Left(Where, 1)
      Case "B"
        LastTop = MaxHeight
        If hWaitForm.Top < (MaxHeight / colNotifs.Values.Count) Then
          gNotifs = Nothing
          For Each Notifs As clsNotifs In colNotifs.Values
            gNotifs = Notifs.hWaitForm.CreateGraphics
            If Notifs.hWaitForm.Height >= (MaxHeight / colNotifs.Values.Count) Then
              Dim pt As Type = Notifs.GetType()
              Dim methodeHeight As System.Reflection.MethodInfo = pt.GetMethod("SetHeight")

              ' Each form belongs to its own thread, so the value goes through NewHeight and a
              ' delegate bound by reflection to SetHeight, run there with Invoke.
              If Notifs.hWaitForm.InvokeRequired Then
                Notifs.NewHeight = MaxHeight / colNotifs.Values.Count - 5 * gNotifs.DpiY / 96  'Marge = 5 pixel selon la PPP
                Dim m1 As dMAJHeightBulle = System.Delegate.CreateDelegate(GetType(dMAJHeightBulle), Notifs, methodeHeight, False)
                Notifs.hWaitForm.Invoke(m1)
              Else
                Notifs.hWaitForm.Height = MaxHeight / colNotifs.Values.Count - 5 * gNotifs.DpiY / 96  'Marge = 5 pixel selon la PPP
              End If
            End If
            If Not Notifs.hWaitForm Is Nothing Then
              Dim pt As Type = Notifs.GetType()
              Dim methodeTop As System.Reflection.MethodInfo = pt.GetMethod("SetTop")

              If Notifs.hWaitForm.InvokeRequired Then
                Notifs.NewTop = LastTop - Notifs.hWaitForm.Height - 5 * gNotifs.DpiY / 96  'Marge = 5 pixel selon la PPP
                Dim m1 As dMAJTopBulle = System.Delegate.CreateDelegate(GetType(dMAJTopBulle), Notifs, methodeTop, False)
                Notifs.hWaitForm.Invoke(m1)
              Else
                Notifs.hWaitForm.Top = LastTop - Notifs.hWaitForm.Height - 5 * gNotifs.DpiY / 96  'Marge = 5 pixel selon la PPP
              End If
            End If
            ' The next popup is placed just above this one.
            LastTop = Notifs.hWaitForm.Top
            gNotifs.Dispose()
          Next
        End If
      Case "T"
        LastTop = 0
        LastHeight = 0
        ' Mirrors the bottom case: each popup goes below the previous bottom plus the margin.
        If hWaitForm.Top + hWaitForm.Height > MaxHeight Then
          gNotifs = Nothing
          For Each Notifs As clsNotifs In colNotifs.Values
            gNotifs = Notifs.hWaitForm.CreateGraphics
            If Notifs.hWaitForm.Height >= (MaxHeight / colNotifs.Values.Count) Then
              Dim pt As Type = Notifs.GetType()
              Dim methodeHeight As System.Reflection.MethodInfo = pt.GetMethod("SetHeight")

              If Notifs.hWaitForm.InvokeRequired Then
                Notifs.NewHeight = MaxHeight / colNotifs.Values.Count - 5 * gNotifs.DpiY / 96  'Marge = 5 pixel selon la PPP
                Dim m1 As dMAJHeightBulle = System.Delegate.CreateDelegate(GetType(dMAJHeightBulle), Notifs, methodeHeight, False)
                Notifs.hWaitForm.Invoke(m1)
              Else
                Notifs.hWaitForm.Height = MaxHeight / colNotifs.Values.Count - 5 * gNotifs.DpiY / 96  'Marge = 5 pixel selon la PPP
              End If
            End If
            If Not Notifs.hWaitForm Is Nothing Then
              Dim pt As Type = Notifs.GetType()
              Dim methodeTop As System.Reflection.MethodInfo = pt.GetMethod("SetTop")

              If Notifs.hWaitForm.InvokeRequired Then
                Notifs.NewTop = LastTop + LastHeight + 5 * gNotifs.DpiY / 96  'Marge = 5 pixel selon la PPP
                Dim m1 As dMAJTopBulle = System.Delegate.CreateDelegate(GetType(dMAJTopBulle), Notifs, methodeTop, False)
                Notifs.hWaitForm.Invoke(m1)
              Else
                Notifs.hWaitForm.Top = LastTop + LastHeight + 5 * gNotifs.DpiY / 96  'Marge = 5 pixel selon la PPP
              End If
            End If
            LastTop = Notifs.hWaitForm.Top
            LastHeight = Notifs.hWaitForm.Height
            gNotifs.Dispose()
          Next
        End If
      ' Centred popups are not restacked.
      Case Else
    End Select
  End Sub
End Class
