' Stand-in for the maker's IXVINOR_Waiter.clsWaiter: a small borderless window that shows a
' message while a long task runs. Only the members that the project's files call.
Imports System.Drawing
Imports System.Windows.Forms

Namespace IXVINOR_Waiter
  Public Class clsWaiter
    Private _Form As Form
    Private _Label As Label

    ''' <summary>Shows pMessage; pPosition is vertical then horizontal: "CC" centre of the screen, "BC" bottom centre.</summary>
    Public Sub Show(ByVal pMessage As String, ByVal pPosition As String)
      Close()
      _Form = New Form With {.FormBorderStyle = FormBorderStyle.FixedToolWindow, .ShowInTaskbar = False, .TopMost = True,
                             .StartPosition = FormStartPosition.Manual, .Size = New Size(360, 90), .ControlBox = False}
      _Label = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Text = pMessage}
      _Form.Controls.Add(_Label)
      Dim Area As Rectangle = Screen.PrimaryScreen.WorkingArea
      Dim Top As Integer = If(pPosition.StartsWith("B"), Area.Bottom - _Form.Height, Area.Top + (Area.Height - _Form.Height) \ 2)
      _Form.Location = New Point(Area.Left + (Area.Width - _Form.Width) \ 2, Top)
      _Form.Show()
      _Form.Refresh()
    End Sub

    Public Sub SetMessage(ByVal pMessage As String)
      If _Form Is Nothing Then Return
      _Label.Text = pMessage
      _Form.Refresh()
    End Sub

    Public Sub Close()
      If _Form Is Nothing Then Return
      _Form.Close()
      _Form.Dispose()
      _Form = Nothing
    End Sub
  End Class
End Namespace
