Imports System.Net
Imports System.Net.Sockets
Imports System.IO

''' <summary>A tiny SMTP server on 127.0.0.1 that accepts every mail and keeps what it received.</summary>
Public Class SmtpListener
  Implements IDisposable

  ''' <summary>
  ''' Port 0 lets the system pick a free port; Server reads back the actual one.
  ''' </summary>
  Private ReadOnly _Listener As New TcpListener(IPAddress.Loopback, 0)
  Public ReadOnly Recipients As New List(Of String)
  Public Data As String = ""
  ''' <summary>
  ''' Signalled once Serve has finished its one session, however it ended.
  ''' </summary>
  Private ReadOnly _Done As New Threading.ManualResetEvent(False)

  Public Sub New()
    ' The listener starts here, before the thread, so Server has a valid port as soon as the
    ' constructor returns.
    _Listener.Start()
    Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
    t.Start()
  End Sub

  Public ReadOnly Property Server As String
    Get
      Return "127.0.0.1:" & CType(_Listener.LocalEndpoint, IPEndPoint).Port
    End Get
  End Property

  ''' <summary>
  ''' True when the session ends within 10 seconds, even if it ended on an I/O error. Only the first
  ''' client is ever served.
  ''' </summary>
  Public Function WaitMail() As Boolean
    Return _Done.WaitOne(10000)
  End Function

  Private Sub Serve()
    Try
      Using c As TcpClient = _Listener.AcceptTcpClient(), s As NetworkStream = c.GetStream(), r As New StreamReader(s), w As New StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
        w.WriteLine("220 localhost")
        Do
          Dim l As String = r.ReadLine()
          If l Is Nothing Then Exit Do
          Dim verb As String = l.ToUpperInvariant()
          If verb.StartsWith("RCPT TO:") Then Recipients.Add(l.Substring(8).Trim(" "c, "<"c, ">"c))
          If verb = "DATA" Then
            w.WriteLine("354 go")
            Dim sb As New Text.StringBuilder
            Do
              Dim d As String = r.ReadLine()
              ' A line holding only "." ends the message body, and so does a closed connection.
              ' The dot line itself is not kept.
              If d = "." OrElse d Is Nothing Then Exit Do
              sb.AppendLine(d)
            Loop
            Data = sb.ToString()
            w.WriteLine("250 ok")
          ElseIf verb = "QUIT" Then
            w.WriteLine("221 bye")
            Exit Do
          Else
            ' Every other command, such as HELO or MAIL FROM, is answered 250, so any client
            ' carries on.
            w.WriteLine("250 ok")
          End If
        Loop
      End Using
    Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
    End Try
    ' Set outside the Try so that an accept ended by Dispose or a dropped connection still
    ' releases WaitMail.
    _Done.Set()
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Stopping the listener makes a pending AcceptTcpClient throw, and Serve catches that.
    _Listener.Stop()
  End Sub
End Class
