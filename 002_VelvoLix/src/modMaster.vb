' Runs a report from a command line: with no command it shows the main menu form, otherwise it
' loads the report file named at the start of the command, applies logon and parameter switches to
' it, and then previews, prints or exports it, optionally mailing the export. main resolves
' RunMode and routes to DoPreview, DoPrint or DoExport. Each of these loads the report through the
' Crystal property, calls ApplySet, acts on the report and disposes it. Shared fields carry state
' between calls: _LastErrorString holds the last failure text and _ExportedFile the last export
' path. In service, DLL or non-interactive auto mode, failures are logged to the event log and
' returned as statuses; otherwise they are shown in message boxes and the process stops with End.
Imports MG2S_ClassLib.Objets

Public Class modMaster
    Public Const AppName As String = "VelvoLix"
    ''' <summary>
    ''' Key handed to StrDecrypt for every password read from settings, both the report logon
    ''' password and the SMTP password.
    ''' </summary>
    Public Const K As String = "d*2!7ué"
    ''' <summary>
    ''' Set by DoExport to the path it exported to. DoExport and DoPrint clear it when they return
    ''' NOROW.
    ''' </summary>
    Private Shared _ExportedFile As String
    ''' <summary>
    ''' Threshold for AddLog: a message is written only when its level is at most this value, so
    ''' with 3, levels 1 to 3 are logged.
    ''' </summary>
    Public Shared LogNiveauDetail As Integer = 3
    ''' <summary>
    ''' Failure text set by ApplySet and DoExport. The non-interactive OK and NOROW returns of
    ''' DoExport and DoPrint clear it; ApplySet never clears it on success.
    ''' </summary>
    Private Shared _LastErrorString As String = ""
    Private Shared _RunMode As enRunMode = enRunMode.ModeService
    ''' <summary>
    ''' Created on the first read of Crystal and then reused for every report load.
    ''' </summary>
    Private Shared _Crystal As MG2S_CrystalInterface.ICrystalDefinition = Nothing
    Public Shared Initialized As Boolean = False
    Public Shared ReadOnly Property LastErrorString() As String
        Get
            Return _LastErrorString
        End Get
    End Property
    Public Shared Property RunMode() As enRunMode
        Get
            Return _RunMode
        End Get
        Set(value As enRunMode)
            _RunMode = value
        End Set
    End Property

    ''' <summary>
    ''' Declared without a type, so it returns Object; it holds the path recorded by the last
    ''' successful export.
    ''' </summary>
    Public Shared ReadOnly Property ExportedFile
        Get
            Return _ExportedFile
        End Get
    End Property

    ''' <summary>
    ''' Writes to the Windows event log under the AppName source; calls that omit the level count as
    ''' level 1.
    ''' </summary>
    Private Shared Sub AddLog(ByVal pStr As String, Optional ByVal pNiveauDetail As Integer = 1)
        If pNiveauDetail <= LogNiveauDetail Then
            System.Diagnostics.EventLog.WriteEntry(AppName, pStr)
        End If
    End Sub

    ''' <summary>
    ''' Lazy creation: the factory is called only while _Crystal is Nothing, so every later caller
    ''' shares one instance.
    ''' </summary>
    Public Shared ReadOnly Property Crystal() As MG2S_CrystalInterface.ICrystalDefinition
        Get
            If _Crystal Is Nothing Then
                _Crystal = IXVINOR_CrystalTools.Tools.getCrystalTools(AppName)
            End If
            Return _Crystal
        End Get
    End Property

    Public Shared Sub main(Optional ByVal pCommand As String = "", Optional ByVal pRunMode As enRunMode = enRunMode.ModeAuto)
        Initialized = True
        ' An empty argument means the process command line is used. In auto mode that substitution
        ' also makes the comparison below succeed, so the run is treated as interactive.
        If pCommand = "" Then pCommand = Command()
        ' Auto mode is resolved here: a command equal to the process command line means
        ' application mode, and any other command means service mode. For example, a caller
        ' passing "a.rpt /printto:P" while the process was started without it gets ModeService.
        If pRunMode = enRunMode.ModeAuto Then
            If pCommand = Command() Then
                RunMode = enRunMode.ModeApplication
            Else
                RunMode = enRunMode.ModeService
            End If
        Else
            RunMode = pRunMode
        End If
        ' A blank command opens the menu modally; End then terminates the process, so no routing
        ' happens afterwards.
        If pCommand.Trim() = "" Then
            Dim v As New frmMenuPrincipal
            v.ShowDialog()
            End
        End If
        ' Export wins over print: a command holding both /exportto: and /printto: is exported, not
        ' printed.
        If pCommand.Contains("/mailto:") OrElse pCommand.Contains("/exportto:") Then
            DoExport(pCommand)
        ElseIf pCommand.Contains("/printto:") Then
            DoPrint(pCommand)
        Else
            DoPreview("", pCommand)
        End If
    End Sub

    ''' <summary>
    ''' Result of DoExport and DoPrint; NOROW is returned when /ifrow was given and the report has
    ''' no rows.
    ''' </summary>
    Public Enum enExportStatut
        OK
        FAILED
        NOROW
    End Enum

    ''' <summary>
    ''' ModeDLL is only reached through the RunMode setter; ApplySet, DoExport and DoPrint treat it
    ''' as non-interactive, while DoPreview's guard does not reject it.
    ''' </summary>
    Public Enum enRunMode
        ModeService
        ModeApplication
        ModeAuto
        ModeDLL
    End Enum

    Public Shared Sub DoPreview(Optional ByVal pFileName As String = "", Optional ByVal pCommand As String = "")
        ' Previewing needs a user interface, so it is refused and logged in service mode or in
        ' auto mode with a foreign command.
        If _RunMode = enRunMode.ModeService OrElse (_RunMode = enRunMode.ModeAuto AndAlso pCommand <> Command()) Then
            AddLog("Appel de DoPreview impossible en mode service.", 1)
            Exit Sub
        End If
        Dim lCrystalReport As MG2S_CrystalInterface.ICrystalDefinition.ICrystalReport

        If pCommand = "" Then pCommand = Command()
        Dim FileName As String = pCommand
        ' The file name comes from pFileName when given, otherwise from the command up to its
        ' first "/".
        If pFileName <> "" Then FileName = pFileName
        ' The test is > 0, so a "/" at position 0 is not treated as a separator. Example:
        ' "C:\r\a.rpt /setdb:X" becomes "C:\r\a.rpt".
        If FileName.IndexOf("/") > 0 Then
            FileName = FileName.Substring(0, FileName.IndexOf("/")).Trim()
        End If
        ' Drops the first and the last character, so a quoted name must end right at its closing
        ' quote.
        If FileName.StartsWith("""") Then FileName = FileName.Substring(1, FileName.Length - 2)

        lCrystalReport = Crystal.loadreport(FileName)
        ApplySet(lCrystalReport, pCommand)

        ' Preview returns before Dispose, so the report stays alive while it is being viewed.
        lCrystalReport.Preview()

        lCrystalReport.Dispose()
    End Sub

    ''' <summary>
    ''' Works in three stages on the same report: a logon override from settings, logon switches
    ''' from the command, and then /setparm assignments. It returns False only when a parameter
    ''' assignment fails in a non-interactive mode; in interactive mode such a failure ends the
    ''' process.
    ''' </summary>
    Public Shared Function ApplySet(ByRef pReport As MG2S_CrystalInterface.ICrystalDefinition.ICrystalReport, Optional ByVal pCommand As String = "") As Boolean
        Dim lCnxTo As String = ""
        Dim lUsr As String = ""
        Dim lMdp As String = ""
        Dim lSrv As String = ""
        Dim lNme As String = ""
        Dim pAuthWin = False

        If pCommand = "" Then pCommand = Command()

        ' With cReplaceLogin set and both tServer and tBase filled, the settings logon is applied
        ' first, either trusted (cAuthWin) or with tLogin and the decrypted tPassword. Later
        ' stages may apply another logon on top of it.
        If GlobalGetSetting(AppName, "Params", "cReplaceLogin", False) Then
            If GlobalGetSetting(AppName, "Params", "tServer", "") <> "" AndAlso GlobalGetSetting(AppName, "Params", "tBase", "") <> "" Then
                If GlobalGetSetting(AppName, "Params", "cAuthWin", False) Then
                    pReport.setTrustedLogon(GlobalGetSetting(AppName, "Params", "tServer", ""), GlobalGetSetting(AppName, "Params", "tBase", ""), True)
                Else
                    pReport.setLogon(GlobalGetSetting(AppName, "Params", "tServer", ""), GlobalGetSetting(AppName, "Params", "tBase", ""), GlobalGetSetting(AppName, "Params", "tLogin", ""), StrDecrypt(GlobalGetSetting(AppName, "Params", "tPassword", ""), K))
                End If
            End If
        End If

        ' Each switch value starts after its first occurrence and runs to the next "/" after
        ' position 0, trimmed. Example: "/setdb:Prod /setlogin:u" gives "Prod".
        If pCommand.Contains("/setdb:") Then
            lCnxTo = pCommand.Substring(pCommand.IndexOf("/setdb:") + "/setdb:".Length).Trim
            If lCnxTo.IndexOf("/") > 0 Then lCnxTo = lCnxTo.Substring(0, lCnxTo.IndexOf("/")).Trim
        End If
        If pCommand.Contains("/setlogin:") Then
            lUsr = pCommand.Substring(pCommand.IndexOf("/setlogin:") + "/setlogin:".Length).Trim
            If lUsr.IndexOf("/") > 0 Then lUsr = lUsr.Substring(0, lUsr.IndexOf("/")).Trim
        End If
        If pCommand.Contains("/setpassword:") Then
            lMdp = pCommand.Substring(pCommand.IndexOf("/setpassword:") + "/setpassword:".Length).Trim
            If lMdp.IndexOf("/") > 0 Then lMdp = lMdp.Substring(0, lMdp.IndexOf("/")).Trim
        End If
        If pCommand.Contains("/setserver:") Then
            lSrv = pCommand.Substring(pCommand.IndexOf("/setserver:") + "/setserver:".Length).Trim
            If lSrv.IndexOf("/") > 0 Then lSrv = lSrv.Substring(0, lSrv.IndexOf("/")).Trim
        End If
        If pCommand.Contains("/authwin") Then
            pAuthWin = True
        End If
        ' When a database or server is given, the missing pieces come from settings. Example:
        ' "/setserver:S2" with tLogin "u" calls setLogon(S2, tBase, u, decrypted tPassword);
        ' /authwin or an empty login gives a trusted logon instead.
        If lCnxTo <> "" Or lSrv <> "" Then
            If lUsr = "" Then lUsr = GlobalGetSetting(AppName, "Params", "tLogin", "")
            If lMdp = "" Then lMdp = StrDecrypt(GlobalGetSetting(AppName, "Params", "tPassword", ""), K)
            If lSrv = "" Then lSrv = GlobalGetSetting(AppName, "Params", "tServer", "")
            If lCnxTo = "" Then lCnxTo = GlobalGetSetting(AppName, "Params", "tBase", "")
            If lUsr <> "" AndAlso pAuthWin = False Then
                pReport.setLogon(lSrv, lCnxTo, lUsr, lMdp)
            Else
                pReport.setTrustedLogon(lSrv, lCnxTo, True)
            End If
        Else
            ' Without /setdb: or /setserver:, this stage acts only when no login was given but a
            ' password or /authwin was. A /setlogin: on its own therefore sets nothing here.
            If lUsr = "" AndAlso (lMdp <> "" OrElse pAuthWin = True) Then
                If lUsr = "" Then lUsr = GlobalGetSetting(AppName, "Params", "tLogin", "")
                If lMdp = "" Then lMdp = StrDecrypt(GlobalGetSetting(AppName, "Params", "tPassword", ""), K)

                ' When tServer or tBase is missing, the fallback branch runs while lSrv and lCnxTo
                ' are still empty, so both calls below pass empty server and database.
                If GlobalGetSetting(AppName, "Params", "tServer", "") <> "" AndAlso GlobalGetSetting(AppName, "Params", "tBase", "") <> "" Then
                    If lUsr <> "" Then
                        pReport.setLogon(GlobalGetSetting(AppName, "Params", "tServer", ""), GlobalGetSetting(AppName, "Params", "tBase", ""), lUsr, lMdp)
                    Else
                        If pAuthWin = True Then
                            pReport.setTrustedLogon(GlobalGetSetting(AppName, "Params", "tServer", ""), GlobalGetSetting(AppName, "Params", "tBase", ""), True)
                        End If
                    End If
                Else
                    If lUsr <> "" Then
                        pReport.setLogon("", "", lUsr, lMdp)
                    Else
                        pReport.setTrustedLogon(lSrv, lCnxTo, True)
                    End If
                End If
            End If
        End If

        Dim lCmd As String = pCommand
        ' Every /setparm: after position 0 is handled in turn. lNme holds everything after the
        ' current marker and lCmd is then advanced past that marker. Example: "r.rpt /setparm:A=1
        ' /setparm:B:x" assigns A="1" on the first pass and B="x" on the second, then stops.
        Do While lCmd.IndexOf("/setparm:") > 0

            lNme = lCmd.Substring(lCmd.IndexOf("/setparm:") + "/setparm:".Length).Trim()
            ' /debug anywhere in the command shows message boxes whatever the run mode.
            If pCommand.IndexOf("/debug") > -1 Then MsgBox(lNme)

            Dim lVal As String

            'Récupération du paramètre /setparm:variable=valeur et de sa valeur à attribuer

            Dim pName As String
            ' Whichever of "=" or ":" comes first splits the name from the value. "Path=C:\x"
            ' gives name Path and value C:\x, while "Nom:a=b" gives name Nom and value a=b.
            If lNme.IndexOf("=") > -1 AndAlso (lNme.IndexOf(":") = -1 OrElse lNme.IndexOf("=") < lNme.IndexOf(":")) Then
                pName = lNme.Substring(0, lNme.IndexOf("=")).Trim()
                lVal = lNme.Substring(lNme.IndexOf("=") + 1).Trim()
            ElseIf lNme.IndexOf(":") > -1 Then
                pName = lNme.Substring(0, lNme.IndexOf(":")).Trim()
                lVal = lNme.Substring(lNme.IndexOf(":") + 1).Trim()
            Else
                ' With no separator, the whole remaining text becomes the name and the value is
                ' empty.
                pName = lNme
                lVal = ""
            End If
            If pCommand.IndexOf("/debug") > -1 Then
                MsgBox("Paramètre : " & pName & vbCrLf & "Valeur : " & lVal)
            End If
            ' A quoted value runs to the next quote, or to the end when there is none, and may
            ' hold "/". An unquoted value ends at the next "/".
            If lVal.StartsWith("""") Then
                lVal = lVal.Substring(1)
                If lVal.IndexOf("""") > -1 Then lVal = lVal.Substring(0, lVal.IndexOf(""""))
            Else
                If lVal.IndexOf("/") > 0 Then
                    lVal = lVal.Substring(0, lVal.IndexOf("/")).Trim()
                End If
            End If

            'Attribution du paramétre à l'état

            Try
                ' Any exception from the parameter setter is caught; the message keeps the raw
                ' text in lNme to show what was parsed.
                pReport.ParamValue(pName) = lVal
            Catch ex As Exception
                _LastErrorString = "Impossible d'attribuer la valeur '" & lVal.ToString & "' au paramètre " & pName.ToString & " : " & ex.Message & vbCrLf & "(" & lNme & ")"
                ' Non-interactive runs log and return False at once, leaving the later /setparm
                ' switches unapplied. Interactive runs show the error and end the process.
                If _RunMode = enRunMode.ModeService OrElse _RunMode = enRunMode.ModeDLL OrElse (_RunMode = enRunMode.ModeAuto AndAlso pCommand <> Command()) Then
                    AddLog(LastErrorString)
                    Return False
                Else
                    MsgBox(LastErrorString, MsgBoxStyle.Critical)
                    End
                End If
            End Try

            ' Cuts lCmd after this marker so the next IndexOf finds the following /setparm:.
            lCmd = lCmd.Substring(lCmd.IndexOf("/setparm:") + "/setparm:".Length)
        Loop

        Return True
    End Function

    ''' <summary>
    ''' The report file is the text before the first "/", so the command must contain a "/" after
    ''' the file name. Routing through main guarantees this, because /mailto: or /exportto: is
    ''' present.
    ''' </summary>
    Public Shared Function DoExport(Optional ByVal pCommand As String = "") As enExportStatut
        Dim lUser = ""
        Dim lPwd = ""
        Dim lSMTP = ""
        Dim lCommandes As String
        Dim lExport As enExportStatut
        Dim lFromUs = ""
        Dim lOut As String = ""
        Dim lSujet As String
        Dim lBoby As String
        Dim lTo As String
        Dim lCrystalReport As MG2S_CrystalInterface.ICrystalDefinition.ICrystalReport

        Dim lFileName As String = ""

        If pCommand = "" Then pCommand = Command()
        lFileName = pCommand.Substring(0, pCommand.IndexOf("/")).Trim()
        If lFileName.StartsWith("""") Then lFileName = lFileName.Substring(1, lFileName.Length - 2)

        ' For mail, HTML formats export to a timestamped file under TEMP. Other formats use the
        ' report's base name with a new extension and no directory, so C:\r\Ventes.rpt in PDF
        ' gives "Ventes.pdf". An unlisted format leaves "Ventes" with no extension.
        If pCommand.Contains("/mailto:") Then
            lOut = My.Computer.FileSystem.GetName(lFileName)
            lOut = lOut.Substring(0, lOut.LastIndexOf("."))
            Select Case GlobalGetSetting(AppName, "Params", "cFormatMail", "HTML 4.0")
                Case "HTML 4.0"
                    lOut = Environment.GetEnvironmentVariable("TEMP") & "\" & AppName & "_Export_" & Format(Date.Now, "yyyyMMddhhmmss") & ".html"
                Case "HTML 3.2"
                    lOut = Environment.GetEnvironmentVariable("TEMP") & "\" & AppName & "_Export_" & Format(Date.Now, "yyyyMMddhhmmss") & ".htm"
                Case "PDF"
                    lOut &= ".pdf"
                Case "Word"
                    lOut &= ".doc"
                Case "Excel"
                    lOut &= ".xls"
                Case "RTF"
                    lOut &= ".rtf"
            End Select
        End If

        ' /exportto: overrides the mail path; when both switches are present, the export goes to
        ' the given path and is then mailed from there.
        If pCommand.Contains("/exportto:") Then
            lOut = pCommand.Substring(pCommand.IndexOf("/exportto:") + "/exportto:".Length).Trim
            If lOut.IndexOf("/") > 0 Then lOut = lOut.Substring(0, lOut.IndexOf("/")).Trim
        End If

        'Init du rapport
        lCrystalReport = Crystal.loadreport(lFileName)
        ' A failed parameter assignment aborts before anything is exported, and the report is
        ' still disposed.
        If ApplySet(lCrystalReport, pCommand) = False Then
            lCrystalReport.Dispose()
            Return enExportStatut.FAILED
        End If


        ' /ifrow with zero rows skips the export: non-interactive runs return NOROW with both
        ' shared fields cleared, and interactive runs end silently.
        If pCommand.Contains("/ifrow") AndAlso lCrystalReport.getRowsCount() = 0 Then
            If _RunMode = enRunMode.ModeService OrElse _RunMode = enRunMode.ModeDLL OrElse (_RunMode = enRunMode.ModeAuto AndAlso pCommand <> Command()) Then
                _ExportedFile = ""
                _LastErrorString = ""
                lCrystalReport.Dispose()
                Return enExportStatut.NOROW
            Else
                End
            End If
        End If

        'Export du rapport vers le format spécifié
        lCrystalReport.ExportToFile(lOut)
        ' Recorded only after ExportToFile returns, so a failed export leaves the previous path in
        ' place.
        _ExportedFile = lOut

        If pCommand.Contains("/mailto:") Then

            ' The sender comes from tExpediteur and can be overridden by /mailfrom:.
            lFromUs = GlobalGetSetting(AppName, "Params", "tExpediteur", "IXVINOR Crystal Viewer Export <email@societe.com>")

            If pCommand.Contains("/mailfrom:") Then
                lFromUs = pCommand.Substring(pCommand.IndexOf("/mailfrom:") + "/mailfrom:".Length).Trim
                If lFromUs.IndexOf("/") > 0 Then lFromUs = lFromUs.Substring(0, lFromUs.IndexOf("/")).Trim
            End If

            ' The default subject is the report path plus the current date and time. /subject:
            ' replaces it and supports the $date and $time placeholders.
            lSujet = lFileName & " au " & Format(Date.Now, "dd/MM/yyyy HH:mm:ss")
            If pCommand.Contains("/subject:") Then
                lSujet = pCommand.Substring(pCommand.IndexOf("/subject:") + "/subject:".Length).Trim
                If lSujet.IndexOf("/") > 0 Then lSujet = lSujet.Substring(0, lSujet.IndexOf("/")).Trim
                lSujet = lSujet.Replace("$date", Format(Date.Now, "dd/MM/yyyy")).Replace("$time", Format(Date.Now, "HH:mm:ss"))
            End If

            lBoby = "Rapport ci-joint"

            ' In a /body: value, a literal \n becomes a line break. If the result names an
            ' existing file, that file's text becomes the body, with placeholders substituted
            ' again. Since the value stops at the next "/", such a path must use backslashes.
            If pCommand.Contains("/body:") Then
                lBoby = pCommand.Substring(pCommand.IndexOf("/body:") + "/body:".Length).Trim
                If lBoby.IndexOf("/") > 0 Then lBoby = lBoby.Substring(0, lBoby.IndexOf("/")).Trim
                lBoby = lBoby.Replace("$date", Format(Date.Now, "dd/MM/yyyy")).Replace("$time", Format(Date.Now, "HH:mm:ss"))
                lBoby = lBoby.Replace("\n", vbCrLf)
                If My.Computer.FileSystem.FileExists(lBoby) Then
                    lBoby = FileRead(lBoby)
                    lBoby = lBoby.Replace("$date", Format(Date.Now, "dd/MM/yyyy")).Replace("$time", Format(Date.Now, "HH:mm:ss"))
                End If
            End If

            lSMTP = GlobalGetSetting(AppName, "Params", "tServeurSMTP", "")
            lUser = GlobalGetSetting(AppName, "Params", "tLoginSMTP", "")
            lPwd = GlobalGetSetting(AppName, "Params", "tPasswordSMTP", "")
            ' The SMTP password is stored encrypted and decrypted only when it is non-empty.
            If lPwd <> "" Then lPwd = StrDecrypt(lPwd, K)

            lCommandes = pCommand
            ' The first /mailto: gives the main recipient; the loop further down adds the rest.
            lTo = lCommandes.Substring(lCommandes.IndexOf("/mailto:") + "/mailto:".Length).Trim
            If lTo.IndexOf("/") > 0 Then lTo = lTo.Substring(0, lTo.IndexOf("/")).Trim

            Dim lMailTools As IXVINOR_Mail.MailTools

            ' HTML exports are sent as the message body, read from the exported file, and are not
            ' attached, so lBoby is unused in this case. Other formats send lBoby with the export
            ' attached. The HTML branch passes True where the other passes False.
            If lOut.EndsWith(".htm") Or lOut.EndsWith(".html") Then
                Dim lHTML1 As String = My.Computer.FileSystem.ReadAllText(lOut)
                ' cSMTPAuth decides whether the SMTP login and password are passed or left empty.
                If GlobalGetSetting(AppName, "Params", "cSMTPAuth", False) Then
                    lMailTools = New IXVINOR_Mail.MailTools(lFromUs, lTo, lSujet, lHTML1, _
                                                         lSMTP, lUser, lPwd, True, Nothing, False)
                Else
                    lMailTools = New IXVINOR_Mail.MailTools(lFromUs, lTo, lSujet, lHTML1, _
                                         lSMTP, "", "", True, Nothing, False)
                End If

            Else
                If GlobalGetSetting(AppName, "Params", "cSMTPAuth", False) Then
                    lMailTools = New IXVINOR_Mail.MailTools(lFromUs, lTo, lSujet, lBoby, _
                                                            lSMTP, lUser, lPwd, False, Nothing, False)

                Else
                    lMailTools = New IXVINOR_Mail.MailTools(lFromUs, lTo, lSujet, lBoby, _
                                                        lSMTP, "", "", False, Nothing, False)
                End If

                If Not lMailTools.Attach(lOut) Then
                    _LastErrorString = "Echec à l'attachement de l'export au mail : " & lMailTools.LastErrorString
                    If _RunMode = enRunMode.ModeService OrElse _RunMode = enRunMode.ModeDLL OrElse (_RunMode = enRunMode.ModeAuto AndAlso pCommand <> Command()) Then
                        AddLog(_LastErrorString)
                        lCrystalReport.Dispose()
                        Return enExportStatut.FAILED
                    Else
                        MsgBox(_LastErrorString)
                        End
                    End If
                End If
            End If

            ' Skips the first marker, then adds each further /mailto: value. Example: "/mailto:a@x
            ' /mailto:b@x" sends to a@x and adds b@x.
            lCommandes = lCommandes.Substring(lCommandes.IndexOf("/mailto:") + "/mailto:".Length).Trim
            Do While lCommandes.Contains("/mailto:")
                lTo = lCommandes.Substring(lCommandes.IndexOf("/mailto:") + "/mailto:".Length).Trim
                If lTo.IndexOf("/") > 0 Then lTo = lTo.Substring(0, lTo.IndexOf("/")).Trim
                lMailTools.AddRecipient(lTo, False)
                lCommandes = lCommandes.Substring(lCommandes.IndexOf("/mailto:") + "/mailto:".Length).Trim
            Loop

            ' A send failure follows the same rule as an attach failure: log, dispose and return
            ' FAILED when non-interactive, or show the message and end.
            If Not lMailTools.Send(True) Then
                _LastErrorString = "Echec à l'envoi du mail : " & lMailTools.LastErrorString
                If _RunMode = enRunMode.ModeService OrElse _RunMode = enRunMode.ModeDLL OrElse (_RunMode = enRunMode.ModeAuto AndAlso pCommand <> Command()) Then
                    AddLog(_LastErrorString)
                    lCrystalReport.Dispose()
                    Return enExportStatut.FAILED
                Else
                    MsgBox(_LastErrorString)
                    End
                End If
            End If

        End If


        ' The report is disposed only after the mail is sent, so the exported file is complete
        ' before it is read or attached.
        lCrystalReport.Dispose()

        ' Only non-interactive runs get a status back; an interactive run ends the process here.
        If _RunMode = enRunMode.ModeService OrElse _RunMode = enRunMode.ModeDLL OrElse (_RunMode = enRunMode.ModeAuto AndAlso pCommand <> Command()) Then
            _LastErrorString = ""
            Return enExportStatut.OK
        Else
            End
        End If
        Return lExport
    End Function

    Public Shared Function DoPrint(Optional ByVal pCommand As String = "") As enExportStatut
        Dim lFileName As String = ""
        Dim lPrint As String = ""
        Dim lCrystalReports As MG2S_CrystalInterface.ICrystalDefinition.ICrystalReport
        Dim lNbExemp As Integer

        If pCommand = "" Then pCommand = Command()
        ' As in DoExport, the file name is the text before the first "/", and quotes are stripped
        ' by dropping the first and last characters.
        lFileName = pCommand.Substring(0, pCommand.IndexOf("/")).Trim()
        If lFileName.StartsWith("""") Then lFileName = lFileName.Substring(1, lFileName.Length - 2)

        If pCommand.Contains("/printto:") Then
            lPrint = pCommand.Substring(pCommand.IndexOf("/printto:") + "/printto:".Length).Trim
            If lPrint.IndexOf("/") > 0 Then lPrint = lPrint.Substring(0, lPrint.IndexOf("/")).Trim
        End If

        lCrystalReports = Crystal.loadreport(lFileName)
        If ApplySet(lCrystalReports, pCommand) = False Then
            lCrystalReports.Dispose()
            Return enExportStatut.FAILED
        End If

        ' The copy count is read with Val, so "/nb:2 /ifrow" gives 2 and a non-numeric value gives
        ' 0. Without /nb:, 0 is passed to PrintTo.
        If pCommand.Contains("/nb:") Then
            Dim lNb As String = pCommand.Substring(pCommand.IndexOf("/nb:") + "/nb:".Length).Trim
            If lNb.IndexOf("/") > 0 Then lNb = lNb.Substring(0, lNb.IndexOf("/")).Trim
            lNbExemp = CInt(Val(lNb))
        End If

        ' /ifrow with zero rows prints nothing and returns NOROW, or ends the process when
        ' interactive.
        If pCommand.Contains("/ifrow") AndAlso lCrystalReports.getRowsCount() = 0 Then
            If _RunMode = enRunMode.ModeService OrElse _RunMode = enRunMode.ModeDLL OrElse (_RunMode = enRunMode.ModeAuto AndAlso pCommand <> Command()) Then
                _ExportedFile = ""
                _LastErrorString = ""
                lCrystalReports.Dispose()
                Return enExportStatut.NOROW
            Else
                End
            End If
        End If

        ' Printing happens only when /printto: produced a non-empty printer name.
        If lPrint <> "" Then
            lCrystalReports.PrintTo(lPrint, False, lNbExemp)
        End If

        lCrystalReports.Dispose()

        ' As in DoExport, non-interactive runs clear the error and return OK, while interactive
        ' runs end the process.
        If _RunMode = enRunMode.ModeService OrElse _RunMode = enRunMode.ModeDLL OrElse (_RunMode = enRunMode.ModeAuto AndAlso pCommand <> Command()) Then
            _LastErrorString = ""
            Return enExportStatut.OK
        Else
            End
        End If

    End Function

End Class
