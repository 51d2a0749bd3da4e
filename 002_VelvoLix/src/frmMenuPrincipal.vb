''' <summary>
''' Menu window shown by modMaster.main when there is no command: opens the parameters window, or previews a
''' report file chosen in an open-file dialog.
''' </summary>
Public Class frmMenuPrincipal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The three buttons are placed by hand with fixed coordinates; the constructor adds them to
    ''' Controls, and WithEvents lets the Handles clauses below receive their Click events.
    ''' </summary>
    Friend WithEvents bParams As New Button With {.Text = "Paramètres...", .Location = New Point(20, 20), .Size = New Size(240, 30)}
    Friend WithEvents bApercu As New Button With {.Text = "Aperçu d'un rapport...", .Location = New Point(20, 60), .Size = New Size(240, 30)}
    Friend WithEvents bQuitter As New Button With {.Text = "Quitter", .Location = New Point(20, 100), .Size = New Size(240, 30)}

    Public Sub New()
        Text = modMaster.AppName
        ClientSize = New Size(280, 150)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        Controls.AddRange({bParams, bApercu, bQuitter})
    End Sub

    Private Sub bParams_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bParams.Click
        ' A form shown with ShowDialog is not disposed when it closes, so the Using block disposes
        ' the parameters window once it returns.
        Using v As New frmParams
            v.ShowDialog(Me)
        End Using
    End Sub

    Private Sub bApercu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bApercu.Click
        Using d As New OpenFileDialog
            ' Only an OK answer previews the chosen file; cancelling the dialog does nothing.
            If d.ShowDialog(Me) = DialogResult.OK Then modMaster.DoPreview(d.FileName)
        End Using
    End Sub

    Private Sub bQuitter_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bQuitter.Click
        Close()
    End Sub
End Class
