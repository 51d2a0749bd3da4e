Imports System.Threading

''' <summary>
''' One notice: a borderless window with a title and the Infos text, shown by clsNotifs on its own thread.
''' </summary>
''' <remarks>
''' clsNotifs.Show builds the form, sets it up and shows it on the notice's own thread; the rest (RefreshPositions,
''' SetMessage, Close) comes from the caller's thread. So the form makes its window handles when it is built, on the
''' notice's thread, and each member clsNotifs calls from another thread (CloseForm, Close, SetInfos, SetOpacite,
''' Refresh, a size or a position) runs on the notice's thread. Closing destroys the window and ends that thread.
''' Under Mono the X events of every window are read by whichever thread pumps messages, and are put on the window
''' they concern (expose areas included) without a lock; libgdiplus (pango) is not safe for text handled on several
''' threads at once either. So the notices pump, paint and measure text under one lock (UiLock), one at a time.
''' </remarks>
Public Class frmNotifs
  Public Key As String = ""
  Public OpaciteNominale As Integer = 255

  ''' <summary>Held by a notice while it works with Windows Forms once shown, and while it builds or measures text.</summary>
  Friend Shared ReadOnly UiLock As New Object
  ''' <summary>Notices built and not yet on screen (under UiLock).</summary>
  Private Shared _NotShownYet As Integer = 0

  ''' <summary>How often, in milliseconds, an idle notice looks for messages.</summary>
  Private Const PumpInterval As Integer = 10
  ''' <summary>Longest wait, in milliseconds, for notices to come on screen or for a closed notice's thread to end.</summary>
  Private Const LongestWait As Integer = 10000

  Private ReadOnly _NoticeThread As Thread
  Private ReadOnly _Wake As New AutoResetEvent(False)
  Private _Counted As Boolean

  Public Sub New()
    SyncLock UiLock
      InitializeComponent()
      ' The handles are made now, on the thread that builds the form and then shows it: a handle made later by a
      ' call from another thread would tie the window to that thread, which pumps no messages for it (the window
      ' would never paint, and Mono's X11 driver would wait forever for it to map).
      Dim h As IntPtr = Me.Handle
      For Each c As Control In Me.Controls
        h = c.Handle
      Next
      _NotShownYet += 1
      _Counted = True
    End SyncLock
    _NoticeThread = Thread.CurrentThread
  End Sub

  ''' <summary>The thread that made the form's window and pumps its messages.</summary>
  Public ReadOnly Property NoticeThread As Thread
    Get
      Return _NoticeThread
    End Get
  End Property

  Public Sub frmNotifs_Load(ByVal sender As Object, ByVal e As System.EventArgs)
    SyncLock UiLock
      Me.Titre.Text = ""
      Me.Infos.Text = ""
    End SyncLock
  End Sub

  ''' <summary>
  ''' Shows the notice and pumps this thread's messages until the notice is closed (clsNotifs.Show calls it on the
  ''' notice's own thread, which it blocks). Not a modal loop: under Mono a modal loop disables the windows of every
  ''' thread, takes another thread's active window as owner and will not close while another notice, modal too, is
  ''' the active window.
  ''' </summary>
  Public Shadows Function ShowDialog() As DialogResult
    SyncLock UiLock
      Try
        ' Visible waits until the X server has mapped the window; PointToScreen asks the server a question, so
        ' every event of the mapping (the exposed areas) has come in by its answer; DoEvents takes them on this
        ' thread. Then the whole notice is painted.
        Me.Visible = True
        Me.PointToScreen(Point.Empty)
        Application.DoEvents()
        MyBase.Refresh()
        Application.DoEvents()
      Finally
        Uncount()
      End Try
    End SyncLock
    Do Until Me.IsDisposed
      _Wake.WaitOne(PumpInterval)
      SyncLock UiLock
        Application.DoEvents()
      End SyncLock
    Loop
    Return Me.DialogResult
  End Function

  ''' <summary>Takes the notice off the count of notices not yet on screen (under UiLock).</summary>
  Private Sub Uncount()
    If _Counted Then
      _Counted = False
      _NotShownYet -= 1
      Monitor.PulseAll(UiLock)
    End If
  End Sub

  ''' <summary>Runs a method on the notice's thread and waits for it.</summary>
  Private Sub OnNoticeThread(ByVal method As [Delegate], ByVal ParamArray args As Object())
    Dim r As IAsyncResult = Me.BeginInvoke(method, args)
    _Wake.Set()
    Me.EndInvoke(r)
  End Sub

  ''' <summary>Opacity from 0 (transparent) to 255 (opaque).</summary>
  Public Sub SetOpacite(ByVal pOpacite As Integer)
    If Me.InvokeRequired Then
      OnNoticeThread(New Action(Of Integer)(AddressOf SetOpacite), pOpacite)
      Return
    End If
    Me.Opacity = pOpacite / 255
  End Sub

  Public Sub SetInfos(ByVal pTitle As String, ByVal pMessage As String)
    If Me.InvokeRequired Then
      OnNoticeThread(New Action(Of String, String)(AddressOf SetInfos), pTitle, pMessage)
      Return
    End If
    SyncLock UiLock
      Me.Titre.Text = pTitle
      Me.Infos.Text = pMessage
    End SyncLock
  End Sub

  ''' <summary>Repaints the notice on its own thread.</summary>
  Public Overrides Sub Refresh()
    If Me.InvokeRequired Then
      OnNoticeThread(New MethodInvoker(AddressOf Refresh))
      Return
    End If
    MyBase.Refresh()
  End Sub

  ''' <summary>Size and position (Top, Height, Left...) are set on the notice's own thread.</summary>
  Protected Overrides Sub SetBoundsCore(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal specified As BoundsSpecified)
    If Me.InvokeRequired Then
      OnNoticeThread(New Action(Of Integer, Integer, Integer, Integer, BoundsSpecified)(AddressOf SetBoundsCore), x, y, width, height, specified)
      Return
    End If
    MyBase.SetBoundsCore(x, y, width, height, specified)
  End Sub

  ''' <summary>Closes the notice as CloseForm does (from any thread).</summary>
  Public Shadows Sub Close()
    CloseForm()
  End Sub

  ''' <summary>
  ''' Closes the notice on the thread that shows it: its window is destroyed and that thread ends. Called from another
  ''' thread, returns once that thread has ended, every notice shown so far is on screen and the X events waiting have
  ''' been taken under UiLock (clsNotifs.Close pumps the caller's messages next, without that lock).
  ''' </summary>
  Public Sub CloseForm()
    If Not Me.InvokeRequired Then
      MyBase.Close()
      Return
    End If
    Dim limit As DateTime = DateTime.UtcNow.AddMilliseconds(LongestWait)
    SyncLock UiLock
      While _NotShownYet > 0 AndAlso DateTime.UtcNow < limit
        Monitor.Wait(UiLock, PumpInterval)
      End While
    End SyncLock
    If Me.IsHandleCreated Then
      OnNoticeThread(New MethodInvoker(AddressOf CloseForm))
    End If
    _NoticeThread.Join(LongestWait)
    SyncLock UiLock
      Application.DoEvents()
    End SyncLock
  End Sub

  Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
    SyncLock UiLock
      Uncount()
    End SyncLock
    MyBase.OnHandleDestroyed(e)
  End Sub
End Class

''' <summary>A notice's label: measures its text under frmNotifs.UiLock (clsNotifs.Show measures it).</summary>
Friend Class NoticeLabel
  Inherits Label

  Public Overrides Function GetPreferredSize(ByVal proposedSize As Size) As Size
    SyncLock frmNotifs.UiLock
      Return MyBase.GetPreferredSize(proposedSize)
    End SyncLock
  End Function
End Class
