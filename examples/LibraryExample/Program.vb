Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A caller of the RenleTro library: logging, sockets, strings and both database managers.
''' Usage: LibraryExample [SQL Server connection string]
''' </summary>
Module Program

    ''' <summary>
    ''' Gives the SQL Server Compact manager an Execute whose signature fits the Func that
    ''' RunStatements takes, so both managers run the same statements through one routine.
    ''' </summary>
    Private Class CeStore
        Inherits SqlCeConnectionManager

        ''' <summary>
        ''' Runs CmdText with @Id, @Epc and @Seen as parameters, on a command of this connection.
        ''' </summary>
        Public Function Execute(ByVal CmdText As String, ByVal Id As Integer, ByVal Epc As String, ByVal Seen As DateTime) As Integer
            ' The command comes from the manager's current connection, which Main opens before
            ' each RunStatements call; the parameters declare no type, so each takes its type from
            ' the value it is given.
            Dim SqlCmd As SqlCeCommand = mSqlConnection.CreateCommand()
            SqlCmd.Parameters.Add(New SqlCeParameter() With {.ParameterName = "@Id", .Value = Id})
            SqlCmd.Parameters.Add(New SqlCeParameter() With {.ParameterName = "@Epc", .Value = Epc})
            SqlCmd.Parameters.Add(New SqlCeParameter() With {.ParameterName = "@Seen", .Value = Seen})
            Return ExecuteNonQuery(SqlCmd, CmdText)
        End Function
    End Class

    Private Class ServerStore
        Inherits SqlConnectionManager

        ''' <summary>
        ''' Runs CmdText with @Id, @Epc and @Seen as parameters, on a command of this connection.
        ''' </summary>
        Public Function Execute(ByVal CmdText As String, ByVal Id As Integer, ByVal Epc As String, ByVal Seen As DateTime) As Integer
            Dim SqlCmd As SqlCommand = mSqlConnection.CreateCommand()
            SqlCmd.Parameters.Add(AsSqlParameter("@Id", Id))
            ' 24 matches the nvarchar(24) Epc column that Main creates, and the ids built in
            ' RunStatements are exactly 24 characters long.
            SqlCmd.Parameters.Add(AsSqlParameter("@Epc", Epc, 24, False))
            SqlCmd.Parameters.Add(AsSqlParameter("@Seen", Seen))
            Return ExecuteNonQuery(SqlCmd, CmdText)
        End Function
    End Class

    Sub Main(ByVal Args() As String)
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "LibraryExample")
        AppLogger.Add(New FileLogger(LogLevel.Info, Folder, "example.log"))
        AppLogger.LogMsg(LogLevel.Info, "Example started")
        Console.WriteLine("Log file: {0}", IO.Path.Combine(Folder, "example.log"))

        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint so the
        ' client knows where to connect; the listener never accepts, and the socket serves only
        ' SocketConnect, SetKeepAlive and the option read back.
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
        ' Default string order would give COM1, COM12, COM3; the printed line shows the order
        ' PortSorter gives instead.
        Array.Sort(Ports, New PortSorter())
        Console.WriteLine("Ports: {0}", String.Join(", ", Ports))

        Dim SourceFile As String = IO.Path.Combine(Folder, "source.sdf")
        Dim CopyFile As String = IO.Path.Combine(Folder, "copy.sdf")
        Dim Ce As New CeStore()
        ' Each file is deleted first because SqlCeEngine.CreateDatabase fails on a file that
        ' already exists; both files get the same empty Tag table, so CopyTable has a matching
        ' target.
        For Each FileName As String In {SourceFile, CopyFile}
            IO.File.Delete(FileName)
            Using Engine As New SqlCeEngine("Data Source=" & FileName)
                Engine.CreateDatabase()
            End Using
            Ce.OpenDatabase("Data Source=" & FileName)
            Ce.ExecuteNonQuery("CREATE TABLE Tag (Id int, Epc nvarchar(24), Seen datetime)")
        Next
        ' The loop leaves the manager on the copy file, so the source is opened again before the
        ' rows are written.
        Ce.OpenDatabase("Data Source=" & SourceFile)
        Console.WriteLine("SQL Server Compact database: {0}", SourceFile)
        RunStatements(AddressOf Ce.Execute, AddressOf Ce.ExecuteCountQuery)
        ' Closed before CopyTable is handed its own connections to both files.
        Ce.CloseDatabase()
        Console.WriteLine("CopyTable: {0}", RenleTro.Data.Misc.CopyTable(New SqlCeConnection("Data Source=" & SourceFile), New SqlCeConnection("Data Source=" & CopyFile), "Tag"))
        Ce.OpenDatabase("Data Source=" & CopyFile)
        Console.WriteLine("Rows in the copy: {0}", Ce.ExecuteCountQuery("SELECT COUNT(*) FROM Tag"))
        Ce.CloseDatabase()

        ' The SQL Server part runs only when a connection string is given as the first argument,
        ' and its statements run only when that connection opened.
        If Args.Length > 0 Then
            Dim Server As New ServerStore()
            Server.OpenDatabase(Args(0))
            Console.WriteLine("SQL Server open: {0}", Server.IsOpen)
            If Server.IsOpen Then
                Server.ExecuteNonQuery("CREATE TABLE Tag (Id int, Epc nvarchar(24), Seen datetime)")
                RunStatements(AddressOf Server.Execute, AddressOf Server.ExecuteCountQuery)
                Server.CloseDatabase()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The same statements on either manager; every value goes in as a parameter.
    ''' </summary>
    Private Sub RunStatements(ByVal Execute As Func(Of String, Integer, String, DateTime, Integer), ByVal CountQuery As Func(Of String, Integer))
        Dim Inserted As Integer = 0
        ' Each Epc is 3000 followed by the id as 20 hex digits, so id 1 gives
        ' 300000000000000000000001, 24 characters; Inserted adds up the counts Execute returns.
        For Id As Integer = 1 To 3
            Inserted += Execute("INSERT INTO Tag (Id, Epc, Seen) VALUES (@Id, @Epc, @Seen)", Id, "3000" & Id.ToString("X20"), New DateTime(2026, 12, Id))
        Next
        Console.WriteLine("Inserted rows: {0}", Inserted)
        ' With @Id = 1, WHERE Id > @Id matches ids 2 and 3, so two rows are expected, and the
        ' count that follows is still three.
        Console.WriteLine("Updated rows: {0}", Execute("UPDATE Tag SET Epc = @Epc, Seen = @Seen WHERE Id > @Id", 1, "moved", New DateTime(2026, 12, 15)))
        Console.WriteLine("Rows in the table: {0}", CountQuery("SELECT COUNT(*) FROM Tag"))
    End Sub

End Module
