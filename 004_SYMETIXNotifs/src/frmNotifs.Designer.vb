<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNotifs
  Inherits System.Windows.Forms.Form

  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  Private components As System.ComponentModel.IContainer

  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.Titre = New NoticeLabel()
    Me.Infos = New NoticeLabel()
    Me.SuspendLayout()
    '
    'Titre
    '
    Me.Titre.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold)
    Me.Titre.Location = New System.Drawing.Point(8, 6)
    Me.Titre.Name = "Titre"
    Me.Titre.Size = New System.Drawing.Size(284, 18)
    '
    'Infos
    '
    Me.Infos.Location = New System.Drawing.Point(8, 28)
    Me.Infos.MaximumSize = New System.Drawing.Size(284, 0)
    Me.Infos.Name = "Infos"
    Me.Infos.Size = New System.Drawing.Size(284, 40)
    '
    'frmNotifs
    '
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
    Me.BackColor = System.Drawing.Color.LightYellow
    Me.ClientSize = New System.Drawing.Size(300, 77)
    Me.Controls.Add(Me.Titre)
    Me.Controls.Add(Me.Infos)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
    Me.Name = "frmNotifs"
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.ResumeLayout(False)
  End Sub

  Friend WithEvents Titre As System.Windows.Forms.Label
  Public WithEvents Infos As System.Windows.Forms.Label
End Class
