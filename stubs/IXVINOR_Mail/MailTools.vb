' Stand-in for the maker's IXVINOR_Mail.MailTools: one mail sent through System.Net.Mail. Only the members that
' 002 VelvoLix calls. The SMTP server is "host" or "host:port" (port 25 by default).
Imports System.Net
Imports System.Net.Mail

Namespace IXVINOR_Mail
  Public Class MailTools
    Private ReadOnly _Message As New MailMessage
    Private ReadOnly _Client As SmtpClient
    Private _LastErrorString As String = ""

    Public ReadOnly Property LastErrorString As String
      Get
        Return _LastErrorString
      End Get
    End Property

    ''' <summary>pFiles: files to attach (or Nothing); pSSL: a TLS connection to the server. With no user, no credentials are sent.</summary>
    Public Sub New(ByVal pFrom As String, ByVal pTo As String, ByVal pSubject As String, ByVal pBody As String, ByVal pSMTPServer As String,
                   ByVal pUser As String, ByVal pPassword As String, ByVal pIsHtml As Boolean, ByVal pFiles As String(), ByVal pSSL As Boolean)
      _Message.From = New MailAddress(pFrom)
      _Message.To.Add(pTo)
      _Message.Subject = pSubject
      _Message.Body = pBody
      _Message.IsBodyHtml = pIsHtml
      _Message.BodyEncoding = New System.Text.UTF8Encoding(False)
      _Message.SubjectEncoding = System.Text.Encoding.UTF8
      Dim lHost As String = pSMTPServer
      Dim lPort As Integer = 25
      If lHost.Contains(":") Then
        lPort = CInt(lHost.Substring(lHost.LastIndexOf(":") + 1))
        lHost = lHost.Substring(0, lHost.LastIndexOf(":"))
      End If
      _Client = New SmtpClient(lHost, lPort) With {.EnableSsl = pSSL}
      If pUser <> "" Then _Client.Credentials = New NetworkCredential(pUser, pPassword)
      If pFiles IsNot Nothing Then
        For Each lFile As String In pFiles
          _Message.Attachments.Add(New Attachment(lFile))
        Next
      End If
    End Sub

    Public Function Attach(ByVal pFileName As String) As Boolean
      Try
        _Message.Attachments.Add(New Attachment(pFileName))
        Return True
      Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
        _LastErrorString = ex.Message
        Return False
      End Try
    End Function

    ''' <summary>Adds a recipient, in copy when pCC.</summary>
    Public Sub AddRecipient(ByVal pAddress As String, ByVal pCC As Boolean)
      If pCC Then
        _Message.CC.Add(pAddress)
      Else
        _Message.To.Add(pAddress)
      End If
    End Sub

    ''' <summary>Sends the mail; with pDispose the message and its attachment files are then released.</summary>
    Public Function Send(ByVal pDispose As Boolean) As Boolean
      Try
        _Client.Send(_Message)
        Return True
      Catch ex As Exception When TypeOf ex Is SmtpException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is FormatException
        _LastErrorString = ex.Message & If(ex.InnerException IsNot Nothing, " (" & ex.InnerException.Message & ")", "")
        Return False
      Finally
        If pDispose Then
          For Each lAttachment As Attachment In _Message.Attachments
            lAttachment.Dispose()
          Next
          _Message.Dispose()
        End If
      End Try
    End Function
  End Class
End Namespace
