' Stand-in for Microsoft SQL Server: a TDS listener on 127.0.0.1 that runs every batch on a
' SQLite database file through Mono.Data.Sqlite.
' Usage: mono SqlServer.exe PORT DATABASE_FILE
Imports System.Net
Imports System.Threading

Namespace SqlServer
    Public Module Program
        Public Sub Main(ByVal Args() As String)
            Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
            Listener.Start()
            Console.WriteLine("Listening on 127.0.0.1:" & Args(0))
            Do
                Dim Session As New TdsSession(Listener.AcceptTcpClient(), Args(1))
                Dim Worker As New Thread(AddressOf Session.Run)
                Worker.IsBackground = True
                Worker.Start()
            Loop
        End Sub
    End Module
End Namespace
