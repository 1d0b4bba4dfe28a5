' A stand-in for Microsoft SQL Server, for this project's tests and example. It listens on
' 127.0.0.1, speaks enough of TDS 7.4 for System.Data.SqlClient (Mono's managed client) to take it
' for SQL Server, and executes every statement on SQLite through Microsoft.Data.Sqlite, interpreting
' the little T-SQL the project sends (declare, if, begin/end, variable assignment, set options).
'
' Usage: dotnet SqlServerStandIn.dll <port> <database file> [sql file ...]
' A database file that does not exist yet is created and the sql files are executed into it.

Module Program
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServerStandIn <port> <database file> [sql file ...]")
            Environment.Exit(2)
        End If
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim port = Integer.Parse(args(0), CultureInfo.InvariantCulture)
        Dim engine As New Engine(args(1), args.Skip(2).ToArray())
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Console.Out.Flush()
        Do
            Dim session As New Session(listener.AcceptTcpClient(), engine)
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub
End Module

' One client connection: reads TDS messages, answers prelogin and login itself and hands SQL
' batches and RPC calls to the engine.
Class Session
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly engine As Engine

    Sub New(client As TcpClient, engine As Engine)
        Me.client = client
        Me.engine = engine
        stream = client.GetStream()
    End Sub

    Sub Run()
        Try
            Do
                Dim kind As Byte
                Dim message = ReadMessage(kind)
                If message Is Nothing Then Exit Do
                Dim reply As New TdsWriter()
                Select Case kind
                    Case &H12 ' prelogin: VERSION, then ENCRYPTION 0x02 (not supported)
                        reply.PutBytes(0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2)
                    Case &H10 ' login
                        WriteLoginReply(reply)
                    Case &H1, &H3 ' SQL batch, RPC
                        engine.Execute(kind, message, reply)
                    Case &HE ' transaction manager request
                        reply.PutDone(&HFD, 0, 0)
                    Case &H6 ' attention
                        reply.PutDone(&HFD, &H20, 0)
                    Case Else
                        Exit Do
                End Select
                Send(reply.ToArray())
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Finally
            client.Close()
        End Try
    End Sub

    Private Shared Sub WriteLoginReply(reply As TdsWriter)
        Dim ack As New TdsWriter()
        ack.PutBytes(1, &H74, 0, 0, 4) ' interface T-SQL, TDS 7.4
        ack.PutBVarChar("SqlServerStandIn")
        ack.PutBytes(15, 0, 7, &HD0)
        reply.PutToken(&HAD, ack)
        Dim collation As New TdsWriter()
        collation.PutBytes(7, 5)
        collation.PutBytes(TdsWriter.Collation)
        collation.PutBytes(0)
        reply.PutToken(&HE3, collation)
        reply.PutDone(&HFD, 0, 0)
    End Sub

    ' Reads the packets of one message; Nothing when the client has gone.
    Private Function ReadMessage(ByRef kind As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(header, 8) Then Return Nothing
            kind = header(0)
            Dim length = CInt(header(2)) * 256 + header(3) - 8
            Dim part(length - 1) As Byte
            If Not ReadFully(part, length) Then Return Nothing
            body.Write(part, 0, length)
            If (header(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFully(buffer As Byte(), count As Integer) As Boolean
        Dim done = 0
        While done < count
            Dim n = stream.Read(buffer, done, count - done)
            If n <= 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ' Sends a reply as tabular-result packets of at most 4096 bytes.
    Private Sub Send(data As Byte())
        Dim offset = 0
        Dim packetId = 1
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(offset + size >= data.Length, 1, 0)
            packet(2) = (size + 8) >> 8
            packet(3) = (size + 8) And &HFF
            packet(6) = packetId And &HFF
            Array.Copy(data, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId += 1
        Loop While offset < data.Length
    End Sub
End Class
