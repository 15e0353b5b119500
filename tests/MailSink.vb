''' <summary>
''' A one-message SMTP sink on 127.0.0.1 for the mail that getNotify sends; it points the library's
''' SMTP settings at itself and keeps the message text it receives.
''' </summary>
Public NotInheritable Class MailSink
    Implements IDisposable
    ''' <summary>
    ''' Port 0 lets the system pick a free loopback port; the constructor reads the chosen port back
    ''' from LocalEndpoint after Start.
    ''' </summary>
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly received As Task(Of String)

    Public Sub New()
        listener.Start()
        Environment.SetEnvironmentVariable("TIMEMANAGER_SMTP_HOST", "127.0.0.1")
        ' These variables are process-wide, so they are set after Start, once the port is known,
        ' and tests in the same process share them.
        Environment.SetEnvironmentVariable("TIMEMANAGER_SMTP_PORT", CType(listener.LocalEndpoint, IPEndPoint).Port.ToString())
        Environment.SetEnvironmentVariable("TIMEMANAGER_MAIL_FROM", "attendance@example.test")
        ' AcceptTcpClient blocks until a client connects, so the exchange runs on a pool thread
        ' and the constructor returns at once.
        received = Task.Run(AddressOf Receive)
    End Sub

    ''' <summary>
    ''' Serves exactly one connection: 250 for EHLO and any other command, 354 after DATA, then
    ''' lines collected until a lone dot; QUIT or a closed stream ends it.
    ''' </summary>
    Private Function Receive() As String
        Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream(),
              reader As New IO.StreamReader(stream), writer As New IO.StreamWriter(stream)
            ' AutoFlush sends each reply at once, because the client waits for it before its next
            ' command.
            writer.AutoFlush = True
            writer.NewLine = vbCrLf
            writer.WriteLine("220 sink")
            Dim message As New Text.StringBuilder
            Do
                Dim line As String = reader.ReadLine()
                ' Nothing means the client closed the connection; the text gathered so far is
                ' still returned.
                If line Is Nothing Then Exit Do
                If line.StartsWith("DATA", StringComparison.OrdinalIgnoreCase) Then
                    writer.WriteLine("354 go on")
                    line = reader.ReadLine()
                    Do Until line Is Nothing OrElse line = "."
                        message.AppendLine(line)
                        line = reader.ReadLine()
                    Loop
                    writer.WriteLine("250 ok")
                ElseIf line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase) Then
                    writer.WriteLine("221 bye")
                    Exit Do
                ElseIf line.StartsWith("EHLO", StringComparison.OrdinalIgnoreCase) Then
                    writer.WriteLine("250 sink")
                Else
                    writer.WriteLine("250 ok")
                End If
            Loop
            Return message.ToString()
        End Using
    End Function

    ''' <summary>The message text (headers and body), or Nothing when none came within the wait.</summary>
    Public Function Message(Optional ByVal waitMs As Integer = 5000) As String
        ' After waitMs without completion Wait returns False, giving Nothing; a faulted receive
        ' makes Wait throw instead.
        Return If(received.Wait(waitMs), received.Result, Nothing)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
