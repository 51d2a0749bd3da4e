' Edits the stored database-connection and mail-sending parameters. On load, each control is
' filled from the VelvoLix/Params setting store, falling back to a default when a key is absent,
' and the two passwords are decrypted with modMaster.K. bOk writes every value back under the same
' keys, encrypting the passwords with the same key so the next load can reverse them. The two
' CheckedChanged handlers keep the connection fields enabled or disabled to match the override and
' Windows-authentication boxes.
Imports MG2S_ClassLib.Objets

Public Class frmParams

    Private Sub frmParams_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'chargement des settings bdd
        cReplaceLogin.Checked = GlobalGetSetting("VelvoLix", "Params", "cReplaceLogin", False, Nothing)
        tLogin.Text = GlobalGetSetting("VelvoLix", "Params", "tLogin", "", Nothing)
        tPassword.Text = GlobalGetSetting("VelvoLix", "Params", "tPassword", "", Nothing)
        tServer.Text = GlobalGetSetting("VelvoLix", "Params", "tServer", "", Nothing)
        tBase.Text = GlobalGetSetting("VelvoLix", "Params", "tBase", "", Nothing)
        ' The stored password is decrypted only when something was saved, so an absent key leaves
        ' the box empty instead of passing an empty string to StrDecrypt.
        If tPassword.Text <> "" Then
            tPassword.Text = StrDecrypt(tPassword.Text, modMaster.K, False)
        End If
        cAuthWin.Checked = GlobalGetSetting("VelvoLix", "Params", "cAuthWin", False, Nothing)

        'chargement des settings courriels
        tServeurSMTP.Text = GlobalGetSetting("VelvoLix", "Params", "tServeurSMTP", "", Nothing)
        cSMTPAuth.Checked = GlobalGetSetting("VelvoLix", "Params", "cSMTPAuth", False, Nothing)
        tLoginSMTP.Text = GlobalGetSetting("VelvoLix", "Params", "tLoginSMTP", "", Nothing)
        tPasswordSMTP.Text = GlobalGetSetting("VelvoLix", "Params", "tPasswordSMTP", "", Nothing)
        If tPasswordSMTP.Text <> "" Then
            tPasswordSMTP.Text = StrDecrypt(tPasswordSMTP.Text, modMaster.K, False)
        End If
        ' The default sender and the HTML 4.0 format apply only until the user first saves these
        ' settings.
        tExpediteur.Text = GlobalGetSetting("VelvoLix", "Params", "tExpediteur", "IXVINOR Crystal Viewer Export <email@societe.example>", Nothing)
        cFormatMail.Text = GlobalGetSetting("VelvoLix", "Params", "cFormatMail", "HTML 4.0", Nothing)

    End Sub

    ''' <summary>
    ''' Settings are written only here, so closing the form any other way discards the edits.
    ''' </summary>
    Private Sub bOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bOk.Click

        GlobalSaveSetting("VelvoLix", "Params", "cReplaceLogin", cReplaceLogin.Checked, Nothing)
        GlobalSaveSetting("VelvoLix", "Params", "tServer", tServer.Text, Nothing)
        GlobalSaveSetting("VelvoLix", "Params", "tBase", tBase.Text, Nothing)
        GlobalSaveSetting("VelvoLix", "Params", "tLogin", tLogin.Text, Nothing)
        ' The password is saved encrypted with the same key that Load uses to decrypt it, so the
        ' two must stay in step.
        GlobalSaveSetting("VelvoLix", "Params", "tPassword", StrCrypt(tPassword.Text, modMaster.K), Nothing)

        GlobalSaveSetting("VelvoLix", "Params", "cAuthWin", cAuthWin.Checked, Nothing)

        GlobalSaveSetting("VelvoLix", "Params", "tServeurSMTP", tServeurSMTP.Text, Nothing)
        GlobalSaveSetting("VelvoLix", "Params", "cSMTPAuth", cSMTPAuth.Checked, Nothing)
        GlobalSaveSetting("VelvoLix", "Params", "tLoginSMTP", tLoginSMTP.Text, Nothing)
        GlobalSaveSetting("VelvoLix", "Params", "tPasswordSMTP", StrCrypt(tPasswordSMTP.Text, modMaster.K), Nothing)
        GlobalSaveSetting("VelvoLix", "Params", "tExpediteur", tExpediteur.Text, Nothing)
        GlobalSaveSetting("VelvoLix", "Params", "cFormatMail", cFormatMail.Text, Nothing)

        Close()

    End Sub

    ''' <summary>
    ''' When the override is on, login and password still stay disabled while Windows authentication
    ''' is checked, because those credentials are not used in that mode.
    ''' </summary>
    Private Sub cReplaceLogin_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cReplaceLogin.CheckedChanged
        If cReplaceLogin.Checked Then
            tServer.Enabled = True
            tLogin.Enabled = Not cAuthWin.Checked
            tPassword.Enabled = Not cAuthWin.Checked
            tBase.Enabled = True
            cAuthWin.Enabled = True
        Else
            tServer.Enabled = False
            tLogin.Enabled = False
            tPassword.Enabled = False
            tBase.Enabled = False
            cAuthWin.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Only the credential fields are toggled here. The server and database fields stay under
    ''' cReplaceLogin's control.
    ''' </summary>
    Private Sub cAuthWin_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cAuthWin.CheckedChanged
        If cAuthWin.Checked Then
            tLogin.Enabled = False
            tPassword.Enabled = False
        Else
            tLogin.Enabled = True
            tPassword.Enabled = True
        End If
    End Sub

End Class
