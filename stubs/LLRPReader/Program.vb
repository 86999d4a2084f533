' Stands for the handheld's RFID reader: listens for one LLRP client at a time on TCP (by default
' 127.0.0.1 port 5084, the LLRP port) and hands its messages to the reader.
'   LLRPReader.exe TAGFILE [--address 127.0.0.1] [--port 5084] [--antennas 4]

Public Module Program

    Private mBusy As Integer

    Public Function Main(ByVal Args As String()) As Integer
        Dim Address As IPAddress = IPAddress.Loopback
        Dim Port As Integer = 5084
        Dim Antennas As Integer = 4
        Dim TagPath As String = Nothing
        Dim i As Integer = 0

        Do While i < Args.Length
            Select Case Args(i)
                Case "--address"
                    i += 1
                    Address = IPAddress.Parse(Args(i))
                Case "--port"
                    i += 1
                    Port = Integer.Parse(Args(i))
                Case "--antennas"
                    i += 1
                    Antennas = Integer.Parse(Args(i))
                Case Else
                    TagPath = Args(i)
            End Select
            i += 1
        Loop
        If TagPath Is Nothing Then
            Console.Error.WriteLine("usage: LLRPReader.exe TAGFILE [--address 127.0.0.1] [--port 5084] [--antennas 4]")
            Return 2
        End If

        Dim Reader As New Reader(Antennas, TagPath)
        Dim Listener As New TcpListener(Address, Port)
        Listener.Start()
        Console.WriteLine("LLRP reader listening on {0} with {1} antennas, tags in {2}", Listener.LocalEndpoint, Antennas, TagPath)

        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            If Interlocked.CompareExchange(mBusy, 1, 0) <> 0 Then
                ' A reader takes one client: a second one is told so and closed.
                Try
                    Dim Refusal As Byte() = Reader.ConnectionAttempt(2)
                    Client.GetStream().Write(Refusal, 0, Refusal.Length)
                Catch ex As IOException
                End Try
                Client.Close()
            Else
                Dim Server As New Thread(Sub() Serve(Client, Reader))
                Server.IsBackground = True
                Server.Start()
            End If
        Loop
    End Function

    Private Sub Serve(ByVal Client As TcpClient, ByVal Reader As Reader)
        Try
            Dim Stream As NetworkStream = Client.GetStream()
            Reader.Attach(Stream)
            Reader.Send(Reader.ConnectionAttempt(0))
            Do
                Dim Header As Byte() = ReadExactly(Stream, 10)
                If Header Is Nothing Then
                    Exit Do
                End If
                Dim Length As Long = (CLng(Header(2)) << 24) Or (CLng(Header(3)) << 16) Or (CLng(Header(4)) << 8) Or Header(5)
                If Length < 10 OrElse Length > 1048576 Then
                    Exit Do
                End If
                Dim Rest As Byte() = ReadExactly(Stream, CInt(Length) - 10)
                If Rest Is Nothing Then
                    Exit Do
                End If
                If Not Reader.Handle(Cat(Header, Rest)) Then
                    Exit Do
                End If
            Loop
        Catch ex As IOException
        Finally
            Reader.Detach()
            Client.Close()
            Interlocked.Exchange(mBusy, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing when the client closed the connection first.
    ''' </summary>
    Private Function ReadExactly(ByVal Stream As Stream, ByVal Count As Integer) As Byte()
        Dim Data(Count - 1) As Byte
        Dim Done As Integer = 0
        Do While Done < Count
            Dim Got As Integer = Stream.Read(Data, Done, Count - Done)
            If Got <= 0 Then
                Return Nothing
            End If
            Done += Got
        Loop
        Return Data
    End Function

End Module
