' A stand-in for SQL Server that speaks enough TDS for System.Data.SqlClient and runs statements on MariaDB.
' This file: the listener and one client connection's conversation - PRELOGIN (no encryption), LOGIN7
' (any user and password), then SQL batches, RPCs and attentions until the client hangs up.
'
' Usage: SqlServerStandIn [port]          (port 1433 when not given; listens on 127.0.0.1 only)
' Environment: STANDIN_MARIADB  MySqlConnector connection string for MariaDB
'                               (default Server=127.0.0.1;Port=3306;User ID=timemanager;Password=timemanager;Database=timemanager)
'              STANDIN_TRACE=1  print every statement as it is handed to MariaDB

Module Program
    Private Const LoginPacketSize As Integer = 4096

    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim port = If(args.Length > 0, CInt(args(0)), 1433)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}, statements go to MariaDB.", port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ''' <summary>Talks to one client connection until it closes.</summary>
    Private Sub Serve(client As TcpClient)
        Dim session As MariaDbSession = Nothing
        Try
            client.NoDelay = True
            Dim stream = client.GetStream()
            Dim packetSize = LoginPacketSize
            Do
                Dim type As Byte
                Dim message = ReadMessage(stream, type)
                If message Is Nothing Then Exit Do
                Dim reply As Byte()
                Select Case type
                    Case PacketPrelogin
                        reply = PreloginReply()
                    Case PacketLogin7
                        Dim requested = BitConverter.ToInt32(message, 8)
                        reply = Login(message, session)
                        WriteMessage(stream, PacketReply, reply, packetSize)
                        If session Is Nothing Then Exit Do
                        If requested >= 512 AndAlso requested <= 32767 Then packetSize = requested
                        Continue Do
                    Case PacketSqlBatch
                        reply = session.RunBatch(message)
                    Case PacketRpc
                        reply = session.RunRpc(message)
                    Case PacketAttention
                        reply = DoneOnly(TokenDone, DoneAttn)
                    Case Else ' transaction manager requests and the like: acknowledged, not acted on
                        reply = DoneOnly(TokenDone, DoneFinal)
                End Select
                WriteMessage(stream, PacketReply, reply, packetSize)
            Loop
        Catch ex As IOException
            ' the client went away
        Catch ex As Exception
            Console.Error.WriteLine("Connection failed: " & ex.ToString())
        Finally
            If session IsNot Nothing Then session.Dispose()
            client.Dispose()
        End Try
    End Sub

    ''' <summary>PRELOGIN answer: version 16.0.1000, ENCRYPT_NOT_SUP, instance ok, no MARS.</summary>
    Private Function PreloginReply() As Byte()
        Dim options = {
            New With {.Token = 0, .Data = New Byte() {16, 0, 3, &HE8, 0, 0}},
            New With {.Token = 1, .Data = New Byte() {2}},
            New With {.Token = 2, .Data = New Byte() {0}},
            New With {.Token = 4, .Data = New Byte() {0}}}
        Dim head As New List(Of Byte)()
        Dim data As New List(Of Byte)()
        Dim offset = options.Length * 5 + 1
        For Each o In options
            head.AddRange({CByte(o.Token), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(o.Data.Length)})
            data.AddRange(o.Data)
            offset += o.Data.Length
        Next
        head.Add(&HFF)
        Return head.Concat(data).ToArray()
    End Function

    ''' <summary>
    ''' LOGIN7: any user and password are accepted. Opens MariaDB on the database the client named and answers
    ''' ENVCHANGE (database, collation, packet size), LOGINACK and DONE, or an ERROR when MariaDB refuses.
    ''' </summary>
    Private Function Login(message As Byte(), ByRef session As MariaDbSession) As Byte()
        Dim database = LoginString(message, 68)
        Dim packetSize = BitConverter.ToInt32(message, 8)
        Dim w As New TokenWriter()
        Try
            session = New MariaDbSession(database)
        Catch ex As Exception
            Console.Error.WriteLine("Login to MariaDB failed: " & ex.Message)
            w.ErrorToken(4060, 1, 14, "Cannot open the database on MariaDB: " & ex.Message, "standin", "", 1)
            w.Done(TokenDone, DoneError, 0, 0)
            Return w.ToArray()
        End Try
        w.EnvChange(1, session.Database, "master")
        w.EnvChangeBytes(7, DefaultCollation, New Byte() {})
        If packetSize >= 512 AndAlso packetSize <= 32767 Then
            w.EnvChange(4, packetSize.ToString(), LoginPacketSize.ToString())
        End If
        w.LoginAck()
        w.Done(TokenDone, DoneFinal, 0, 0)
        Return w.ToArray()
    End Function

    ''' <summary>A LOGIN7 string: its offset and length in characters sit at the given place of the fixed part.</summary>
    Private Function LoginString(message As Byte(), at As Integer) As String
        Dim offset = BitConverter.ToUInt16(message, at)
        Dim chars = BitConverter.ToUInt16(message, at + 2)
        If chars = 0 OrElse offset + chars * 2 > message.Length Then Return ""
        Return Encoding.Unicode.GetString(message, offset, chars * 2)
    End Function

    Private Function DoneOnly(token As Byte, status As Integer) As Byte()
        Dim w As New TokenWriter()
        w.Done(token, status, 0, 0)
        Return w.ToArray()
    End Function
End Module
