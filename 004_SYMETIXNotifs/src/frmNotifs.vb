''' <summary>
''' One notice: a borderless window with a title and the Infos text, shown by clsNotifs on its own thread.
''' </summary>
Public Class frmNotifs
  Public Key As String = ""
  Public OpaciteNominale As Integer = 255

  Private Delegate Sub dCloseForm()

  Public Sub frmNotifs_Load(ByVal sender As Object, ByVal e As System.EventArgs)
    Me.Titre.Text = ""
    Me.Infos.Text = ""
  End Sub

  ''' <summary>Opacity from 0 (transparent) to 255 (opaque).</summary>
  Public Sub SetOpacite(ByVal pOpacite As Integer)
    Me.Opacity = pOpacite / 255
  End Sub

  Public Sub SetInfos(ByVal pTitle As String, ByVal pMessage As String)
    If Me.InvokeRequired Then
      Me.Invoke(New Action(Of String, String)(AddressOf SetInfos), pTitle, pMessage)
      Return
    End If
    Me.Titre.Text = pTitle
    Me.Infos.Text = pMessage
  End Sub

  ''' <summary>Closes the notice on the thread that shows it.</summary>
  Public Sub CloseForm()
    If Me.IsHandleCreated AndAlso Me.InvokeRequired Then
      Me.Invoke(New dCloseForm(AddressOf CloseForm))
    Else
      Me.Close()
    End If
  End Sub
End Class
