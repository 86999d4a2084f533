Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A caller of the RenleTro library: logging, sockets, strings and both database managers.
''' Usage: LibraryExample [SQL Server connection string]
''' </summary>
Module Program

    Private Class CeStore
        Inherits SqlCeConnectionManager
    End Class

    Private Class ServerStore
        Inherits SqlConnectionManager
    End Class

    Sub Main(ByVal Args() As String)
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "LibraryExample")
        AppLogger.Add(New FileLogger(LogLevel.Info, Folder, "example.log"))
        AppLogger.LogMsg(LogLevel.Info, "Example started")
        Console.WriteLine("Log file: {0}", IO.Path.Combine(Folder, "example.log"))

        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim Client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Console.WriteLine("SocketConnect to 127.0.0.1:{0}: {1}", Port, SocketConnect(Client, "127.0.0.1", Port))
        SetKeepAlive(Client, 30000, 1000)
        Console.WriteLine("Keep-alive: {0}", Client.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive))
        Client.Close()
        Listener.Stop()

        Console.WriteLine("StringSplit: {0}", String.Join(" | ", StringSplit("north;;south;", ";")))
        Dim Ports() As String = {"COM12", "COM3", "COM1"}
        Array.Sort(Ports, New PortSorter())
        Console.WriteLine("Ports: {0}", String.Join(", ", Ports))

        Dim SourceFile As String = IO.Path.Combine(Folder, "source.sdf")
        Dim CopyFile As String = IO.Path.Combine(Folder, "copy.sdf")
        Dim Ce As New CeStore()
        For Each FileName As String In {SourceFile, CopyFile}
            IO.File.Delete(FileName)
            Using Engine As New SqlCeEngine("Data Source=" & FileName)
                Engine.CreateDatabase()
            End Using
            Ce.OpenDatabase("Data Source=" & FileName)
            Ce.ExecuteNonQuery("CREATE TABLE Tag (Id int, Epc nvarchar(24), Seen datetime)")
        Next
        Ce.OpenDatabase("Data Source=" & SourceFile)
        Console.WriteLine("SQL Server Compact database: {0}", SourceFile)
        RunStatements(AddressOf Ce.ExecuteNonQuery, AddressOf Ce.ExecuteCountQuery)
        Ce.CloseDatabase()
        Console.WriteLine("CopyTable: {0}", RenleTro.Data.Misc.CopyTable(New SqlCeConnection("Data Source=" & SourceFile), New SqlCeConnection("Data Source=" & CopyFile), "Tag"))
        Ce.OpenDatabase("Data Source=" & CopyFile)
        Console.WriteLine("Rows in the copy: {0}", Ce.ExecuteCountQuery("SELECT COUNT(*) FROM Tag"))
        Ce.CloseDatabase()

        If Args.Length > 0 Then
            Dim Server As New ServerStore()
            Server.OpenDatabase(Args(0))
            Console.WriteLine("SQL Server open: {0}", Server.IsOpen)
            If Server.IsOpen Then
                Server.ExecuteNonQuery("CREATE TABLE Tag (Id int, Epc nvarchar(24), Seen datetime)")
                RunStatements(AddressOf Server.ExecuteNonQuery, AddressOf Server.ExecuteCountQuery)
                Server.CloseDatabase()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The same statements on either manager.
    ''' </summary>
    Private Sub RunStatements(ByVal NonQuery As Func(Of String, Integer), ByVal CountQuery As Func(Of String, Integer))
        Dim Inserted As Integer = 0
        For Id As Integer = 1 To 3
            Inserted += NonQuery(String.Format("INSERT INTO Tag (Id, Epc, Seen) VALUES ({0}, {1}, {2})", Id, _
                                              SqlCeConnectionManager.AsValueString("3000" & Id.ToString("X20"), 24, False), _
                                              SqlCeConnectionManager.AsValueString(New DateTime(2026, 12, Id))))
        Next
        Console.WriteLine("Inserted rows: {0}", Inserted)
        Console.WriteLine("Updated rows: {0}", NonQuery("UPDATE Tag SET Epc = 'moved' WHERE Id > 1"))
        Console.WriteLine("Count of moved: {0}", CountQuery("SELECT COUNT(*) FROM Tag WHERE Epc = 'moved'"))
    End Sub

End Module
