Imports System.IO
Imports System.Windows.Forms
Imports MG2S_ClassLib.Objets
Imports VelvoLix
Imports Xunit

' modMaster keeps its state in shared fields: the tests of this class run one after another.
Public Class modMasterTests
  ''' <summary>
  ''' Shared by every test. Reports, exports and, in one test, TEMP all point here.
  ''' </summary>
  Private Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "VelvoLixTests")

  Public Sub New()
    ' The command line cuts the report's name at the first "/": the reports are named without a folder.
    Directory.CreateDirectory(Dir)
    ' The tests pass bare relative names like "t.rpt" and "out.txt", so they resolve inside Dir.
    Directory.SetCurrentDirectory(Dir)
    ' t.rpt declares Client and Lignes. Its body also shows the logon through {@Server},
    ' {@Database} and {@User}, which the assertions check.
    File.WriteAllText("t.rpt", "[Parameters]" & vbLf & "Client=" & vbLf & "Lignes=" & vbLf & "[Body]" & vbLf &
                      "Client {Client} sur {@Server}/{@Database} par {@User}" & vbLf & "{Lignes}" & vbLf)
    File.WriteAllText("vide.rpt", "[Parameters]" & vbLf & "Lignes=" & vbLf & "[Body]" & vbLf & "{Lignes}" & vbLf)
    ' Starts every test with cReplaceLogin off. Only the menu test turns it on.
    GlobalSaveSetting(modMaster.AppName, "Params", "cReplaceLogin", False)
  End Sub

  ''' <summary>Runs pAction (which opens a modal window) and, once a window of that text or type is open, hands it to pOnForm.</summary>
  Private Shared Sub OnWindow(ByVal pMatch As Func(Of Form, Boolean), ByVal pOnForm As Action(Of Form), ByVal pAction As Action)
    Dim deadline As Date = Now.AddSeconds(20)
    ' This is a Windows Forms timer, so it ticks on this thread inside the modal window's message
    ' loop while pAction blocks.
    Dim t As New Timer With {.Interval = 100}
    AddHandler t.Tick, Sub()
                         For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                           ' The timer stops before the callback runs, so the callback runs only
                           ' once even if it shows more windows.
                           If pMatch(f) Then t.Stop() : pOnForm(f) : Return
                         Next
                         ' After 20 seconds the newest open form is closed, so pAction returns and
                         ' the test fails on its assertions instead of hanging.
                         If Now > deadline Then t.Stop() : Application.OpenForms.Cast(Of Form).Last().Close()
                       End Sub
    t.Start()
    ' Blocks until the modal window that pAction opens has been closed.
    pAction()
    t.Dispose()
  End Sub

  ''' <summary>Removes a stored setting, as before it is ever saved.</summary>
  Private Shared Sub Unset(ByVal pKey As String)
    Dim settings As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, modMaster.AppName & ".settings.xml")
    Dim x As XDocument = XDocument.Load(settings)
    ' Drops every entry whose key attribute matches. The next read then behaves as if the setting
    ' had never been saved.
    x.Root.Elements().Where(Function(e) e.@key = pKey).Remove()
    x.Save(settings)
  End Sub

  Private Shared Function Ctl(Of T As Control)(ByVal f As Form, ByVal pName As String) As T
    ' Searches child controls at every depth. Index 0 throws if no control has that name.
    Return CType(f.Controls.Find(pName, True)(0), T)
  End Function

  Private Shared Function Preview(ByVal pAction As Action) As String
    Dim shown As String = Nothing
    ' The preview window's title starts with the application name and " - ". Its first control
    ' holds the rendered report text.
    OnWindow(Function(f) f.Text.StartsWith(modMaster.AppName & " - "),
             Sub(f)
               shown = f.Controls(0).Text
               f.Close()
             End Sub, pAction)
    Return shown
  End Function

  <Fact>
  Public Sub MenuOpensParametersWhichSaveAndReloadTheEncryptedPassword()
    ' Clears cFormatMail so that saving the parameters with no format chosen stores the default
    ' checked below.
    Unset("cFormatMail")
    Using menu As New frmMenuPrincipal
      menu.Show()
      ' The accented first password also exercises encryption of non-ASCII text. The second save
      ' must replace the first.
      For Each pwd As String In {"mot de passe é", "second"}
        OnWindow(Function(f) TypeOf f Is frmParams,
                 Sub(f)
                   Ctl(Of CheckBox)(f, "cReplaceLogin").Checked = True
                   Ctl(Of TextBox)(f, "tServer").Text = "srvP"
                   Ctl(Of TextBox)(f, "tBase").Text = "baseP"
                   Ctl(Of TextBox)(f, "tLogin").Text = "userP"
                   Ctl(Of TextBox)(f, "tPassword").Text = pwd
                   Ctl(Of Button)(f, "bOk").PerformClick()
                 End Sub, Sub() menu.Controls.OfType(Of Button)().First(Function(b) b.Text.StartsWith("Param")).PerformClick())
        Dim stored As String = GlobalGetSetting(modMaster.AppName, "Params", "tPassword", "")
        ' The stored value must differ from what was typed, so it is not kept in clear.
        Assert.NotEqual(pwd, stored)
        ' modMaster decrypts with its own key what the window saved.
        Assert.Equal(pwd, StrDecrypt(stored, modMaster.K))
      Next
      Dim reloaded As String = Nothing
      OnWindow(Function(f) TypeOf f Is frmParams,
               Sub(f)
                 reloaded = Ctl(Of TextBox)(f, "tPassword").Text
                 Ctl(Of Button)(f, "bAnnuler").PerformClick()
               End Sub, Sub() menu.Controls.OfType(Of Button)().First(Function(b) b.Text.StartsWith("Param")).PerformClick())
      ' Reopening the window shows the password from the last save, decrypted.
      Assert.Equal("second", reloaded)
      ' The mail format, never chosen, is saved as HTML 4.0.
      Assert.Equal("HTML 4.0", GlobalGetSetting(modMaster.AppName, "Params", "cFormatMail", ""))
      menu.Close()
    End Using

    ' The stored logon is the one the reports get; the menu previews a report file as it passes it.
    modMaster.RunMode = modMaster.enRunMode.ModeApplication
    Dim shown As String = Preview(Sub() modMaster.DoPreview(Path.Combine(Dir, "t.rpt")))
    ' Client is empty here, which gives two spaces between "Client" and "sur".
    Assert.Contains("Client  sur srvP/baseP par userP", shown)
  End Sub

  <Fact>
  Public Sub PreviewCommandAppliesParametersAndLogon()
    ' The quoted value keeps its "/" whole rather than being cut as the start of another switch.
    Dim shown As String = Preview(Sub() modMaster.main("t.rpt /setparm:Client=C1 /setparm:Lignes=""a/b"" /setdb:base1 /setserver:srv1 /setlogin:sa /setpassword:pw", modMaster.enRunMode.ModeApplication))
    Assert.Contains("Client C1 sur srv1/base1 par sa", shown)
    Assert.Contains("a/b", shown)
    ' /authwin: a trusted logon.
    shown = Preview(Sub() modMaster.main("t.rpt /setparm:Client=C2 /setdb:base2 /setserver:srv2 /setlogin:sa /authwin", modMaster.enRunMode.ModeApplication))
    Assert.Contains("Client C2 sur srv2/base2 par (trusted)", shown)
    ' /authwin alone: a trusted logon on the stored server and database.
    GlobalSaveSetting(modMaster.AppName, "Params", "tServer", "srv3")
    GlobalSaveSetting(modMaster.AppName, "Params", "tBase", "base3")
    ' An empty stored login, so only /authwin supplies the logon.
    GlobalSaveSetting(modMaster.AppName, "Params", "tLogin", "")
    shown = Preview(Sub() modMaster.main("t.rpt /setparm:Client=C3 /authwin", modMaster.enRunMode.ModeApplication))
    Assert.Contains("Client C3 sur srv3/base3 par (trusted)", shown)
  End Sub

  <Fact>
  Public Sub ExportWritesTheFilledReportAndIfRowSkipsAnEmptyOne()
    ' Deleted first so that the file read below can only come from this export.
    File.Delete("out.txt")
    modMaster.main("t.rpt /exportto:out.txt /setparm:Client=C7 /setparm:Lignes=L1", modMaster.enRunMode.ModeDLL)
    Assert.Equal("out.txt", modMaster.ExportedFile)
    ' CRLF is normalised to LF so the text compares the same whatever line endings the export
    ' writes.
    Assert.Equal("Client C7 sur / par " & vbLf & "L1" & vbLf, File.ReadAllText("out.txt").Replace(vbCrLf, vbLf))
    ' A quoted value without its closing quote runs to the end of the command.
    Assert.Equal(modMaster.enExportStatut.OK, modMaster.DoExport("t.rpt /exportto:out.txt /setparm:Client=""C8"))
    Assert.StartsWith("Client C8 ", File.ReadAllText("out.txt"))

    File.Delete("vide.txt")
    modMaster.RunMode = modMaster.enRunMode.ModeDLL
    ' Lignes is empty, so /ifrow reports NOROW, clears ExportedFile and writes nothing.
    Assert.Equal(modMaster.enExportStatut.NOROW, modMaster.DoExport("vide.rpt /exportto:vide.txt /ifrow"))
    Assert.Equal("", modMaster.ExportedFile)
    Assert.False(File.Exists("vide.txt"))
    ' With rows, /ifrow exports.
    Assert.Equal(modMaster.enExportStatut.OK, modMaster.DoExport("vide.rpt /exportto:vide.txt /ifrow /setparm:Lignes=x"))
    Assert.True(File.Exists("vide.txt"))
  End Sub

  <Fact>
  Public Sub DllModeReturnsFailedWithTheErrorInsteadOfEnding()
    modMaster.RunMode = modMaster.enRunMode.ModeDLL
    ' Inconnu is not declared in t.rpt. In DLL mode this comes back as FAILED, with the name in
    ' LastErrorString.
    Assert.Equal(modMaster.enExportStatut.FAILED, modMaster.DoExport("t.rpt /exportto:out.txt /setparm:Client=C1 /setparm:Inconnu=3"))
    Assert.Contains("Inconnu", modMaster.LastErrorString)

    ' No SMTP server listening: the mail fails and the caller gets FAILED.
    Dim closed As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    closed.Start()
    Dim port As Integer = CType(closed.LocalEndpoint, Net.IPEndPoint).Port
    ' Takes a port the system just handed out and frees it, so nothing is listening on it when the
    ' mail is sent.
    closed.Stop()
    GlobalSaveSetting(modMaster.AppName, "Params", "tServeurSMTP", "127.0.0.1:" & port)
    GlobalSaveSetting(modMaster.AppName, "Params", "cFormatMail", "PDF")
    Assert.Equal(modMaster.enExportStatut.FAILED, modMaster.DoExport("t.rpt /mailto:a@example.com"))
    Assert.StartsWith("Echec à l'envoi du mail", modMaster.LastErrorString)
  End Sub

  <Fact>
  Public Sub MailToSendsTheExportToEveryRecipient()
    modMaster.RunMode = modMaster.enRunMode.ModeDLL
    ' No SMTP authentication, since SmtpListener answers 250 to anything but offers no logon.
    GlobalSaveSetting(modMaster.AppName, "Params", "cSMTPAuth", False)
    GlobalSaveSetting(modMaster.AppName, "Params", "cFormatMail", "PDF")
    Using smtp As New SmtpListener
      GlobalSaveSetting(modMaster.AppName, "Params", "tServeurSMTP", smtp.Server)
      Assert.Equal(modMaster.enExportStatut.OK, modMaster.DoExport("t.rpt /mailto:a@example.com /mailto:b@example.com /mailfrom:velvo@example.com /subject:Rapport $date /setparm:Client=C9"))
      Assert.True(smtp.WaitMail())
      ' Both recipients arrive in the order of their /mailto switches.
      Assert.Equal({"a@example.com", "b@example.com"}, smtp.Recipients.ToArray())
      ' Other formats than HTML go as an attachment named after the report.
      Assert.Equal("t.pdf", modMaster.ExportedFile)
      Assert.Contains("t.pdf", smtp.Data)
      ' CRLFs are removed from the captured data because base64 attachments are sent wrapped
      ' across lines.
      Assert.Contains(Convert.ToBase64String(File.ReadAllBytes("t.pdf")), smtp.Data.Replace(vbCrLf, ""))
    End Using

    ' HTML formats, HTML 4.0 by default, are sent as the mail's body.
    Environment.SetEnvironmentVariable("TEMP", Dir)
    Unset("cFormatMail")
    File.WriteAllText("h.rpt", "[Parameters]" & vbLf & "Client=" & vbLf & "[Body]" & vbLf & "<p>HTML {Client}</p>" & vbLf)
    Using smtp As New SmtpListener
      GlobalSaveSetting(modMaster.AppName, "Params", "tServeurSMTP", smtp.Server)
      Assert.Equal(modMaster.enExportStatut.OK, modMaster.DoExport("h.rpt /mailto:c@example.com /setparm:Client=C10"))
      Assert.True(smtp.WaitMail())
      Assert.Contains("text/html", smtp.Data)
      Assert.DoesNotContain("Content-Disposition: attachment", smtp.Data)
      ' The first 16 base64 characters encode exactly the first 12 bytes and fit before any line
      ' wrap. The check therefore holds however the rest of the body is wrapped.
      Assert.Contains(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("<p>HTML C10</p>")).Substring(0, 16), smtp.Data)
    End Using
  End Sub

  <Fact>
  Public Sub PrintToSpoolsTheCopies()
    ' The spool file for printer Imprimante1, deleted first so that only this run's copies are
    ' counted.
    Dim spool As String = Path.Combine(Path.GetTempPath(), "spool", "Imprimante1.prn")
    File.Delete(spool)
    modMaster.main("t.rpt /printto:Imprimante1 /nb:3 /setparm:Client=P1", modMaster.enRunMode.ModeDLL)
    ' Each copy ends with a form feed, so three copies split into four pieces. The fourth is what
    ' follows the last feed.
    Dim copies As String() = File.ReadAllText(spool).Split(vbFormFeed)
    Assert.Equal(4, copies.Length)
    Assert.All(copies.Take(3), Sub(c) Assert.StartsWith("Client P1", c))
  End Sub
End Class
