Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports RenleTro.Data
Imports RenleTro.Logger

Namespace SqlServer
    ''' <summary>
    ''' Runs the SQL Server stand-in on a free loopback port over a new SQLite file.
    ''' </summary>
    Public Class SqlServerFixture
        Implements IDisposable

        ''' <summary>
        ''' Picked once per fixture and passed both to the server process and to every connection
        ''' string the tests build.
        ''' </summary>
        Public ReadOnly Port As Integer = FreePort()
        ''' <summary>
        ''' A fresh file name per fixture, so each run starts from an empty database. Dispose
        ''' deletes the file.
        ''' </summary>
        Private mDatabaseFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
        Private mServer As Process

        Public Sub New()
            Dim Exe As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(SqlServerFixture).Assembly.Location), "SqlServer.exe")
            ' Runs the server executable under mono with the port and the database file as
            ' arguments, and quotes both paths so spaces in them survive.
            Dim Start As New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}""", Exe, Port, mDatabaseFile))
            Start.UseShellExecute = False
            Start.RedirectStandardOutput = True
            mServer = Process.Start(Start)
            ' Reading the first output line blocks until the server prints it. The constructor
            ' therefore returns only after the server reports it is listening, so tests do not
            ' connect too early.
            mServer.StandardOutput.ReadLine() ' "Listening on ..."
        End Sub

        Public Shared Function FreePort() As Integer
            ' Binding to port 0 lets the OS pick an unused loopback port, which is read back and
            ' then released.
            Dim Probe As New TcpListener(IPAddress.Loopback, 0)
            Probe.Start()
            FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
            Probe.Stop()
        End Function

        Public Shared Function ConnectionString(ByVal Port As Integer) As String
            ' The address-comma-port form makes SqlClient connect over TCP to that port. The
            ' catalog and credentials are fixed values.
            Return "Data Source=127.0.0.1," & Port & ";Initial Catalog=x;User ID=u;Password=p"
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The process is killed and awaited before the file is deleted, because a running
            ' server may still hold the file open.
            mServer.Kill()
            mServer.WaitForExit()
            IO.File.Delete(mDatabaseFile)
        End Sub
    End Class

    Public Class TestDatabase
        Inherits SqlConnectionManager

        ''' <summary>
        ''' Exposes the inherited connection so tests can build commands with their own parameters.
        ''' </summary>
        Public Function NewCommand() As SqlCommand
            Return mSqlConnection.CreateCommand()
        End Function
    End Class

    ''' <summary>
    ''' Shares the collection name with other tests that use AppLogger, so xUnit does not run them
    ''' in parallel and each list gathers only its own test's lines.
    ''' </summary>
    <Collection("AppLogger")>
    Public Class SqlConnectionManagerTests
        Implements IClassFixture(Of SqlServerFixture), IDisposable

        ''' <summary>
        ''' xUnit builds a new instance per test, so each test gets its own open connection and its
        ''' own log list.
        ''' </summary>
        Private mDb As New TestDatabase
        Private mLog As New Library.ListLogger(LogLevel.ALL)

        ''' <summary>
        ''' The logger is added before OpenDatabase so that failures while opening are captured too.
        ''' </summary>
        Public Sub New(ByVal Server As SqlServerFixture)
            AppLogger.Add(mLog)
            mDb.OpenDatabase(SqlServerFixture.ConnectionString(Server.Port))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mDb.CloseDatabase()
            ' Removing the logger keeps this list from gathering lines from later tests.
            AppLogger.Remove(mLog)
        End Sub

        Private Shared Function Values(ByVal Reader As SqlDataReader) As Object()
            ' The array is sized to the reader's column count, and GetValues fills it in column
            ' order.
            Dim Row(Reader.FieldCount - 1) As Object
            Reader.GetValues(Row)
            Return Row
        End Function

        Private Function Execute(ByVal CmdText As String, ByVal ParamArray Parameters() As SqlParameter) As Integer
            Dim Cmd As SqlCommand = mDb.NewCommand()
            ' The parameters are attached before ExecuteNonQuery, which receives the SQL text
            ' separately.
            Cmd.Parameters.AddRange(Parameters)
            Return mDb.ExecuteNonQuery(Cmd, CmdText)
        End Function

        <Fact>
        Public Sub OpenDatabaseOpensAndLogsWhenTheServerIsDown()
            Assert.True(mDb.IsOpen)
            Dim Down As New TestDatabase
            ' The port comes from a fresh probe with nothing listening on it, and 1 is passed as
            ' the extra argument. The open fails, IsOpen stays False, and the SqlException is
            ' logged.
            Down.OpenDatabase(SqlServerFixture.ConnectionString(SqlServerFixture.FreePort()), 1)
            Assert.False(Down.IsOpen)
            Assert.Contains(mLog.Lines, Function(Line) Line.EndsWith("SqlException Errors Count = 1"))
        End Sub

        <Fact>
        Public Sub ExecuteNonQueryReturnsTheRowsChangedAndZeroOnError()
            mDb.ExecuteNonQuery("CREATE TABLE Counted (Id int)")
            ' One parameter is referenced three times, so one value inserts three rows.
            Execute("INSERT INTO Counted VALUES (@One), (@One), (@One)", SqlConnectionManager.AsSqlParameter("@One", 1))
            Assert.Equal(3, mDb.ExecuteNonQuery("DELETE FROM Counted"))
            ' An unknown table gives 0 instead of an exception, both for plain SQL text and for a
            ' built command. Each failing CommandText is logged.
            Assert.Equal(0, mDb.ExecuteNonQuery("DELETE FROM Missing"))
            Assert.Equal(0, Execute("DELETE FROM Gone"))
            Assert.Contains(mLog.Lines, Function(Line) Line.EndsWith("CommandText = DELETE FROM Missing"))
            Assert.Contains(mLog.Lines, Function(Line) Line.EndsWith("CommandText = DELETE FROM Gone"))
        End Sub

        <Fact>
        Public Sub ExecuteNonQuerySendsAsSqlParameterValues()
            mDb.ExecuteNonQuery("CREATE TABLE Params (Cut nvarchar(4), NoText nvarchar(4), Empty nvarchar(4), Code char(1), " &
                                "Flag bit, Qty int, Ratio float, Big bigint, Stamp datetime, NoStamp datetime, Span time, NoSpan time)")
            Dim Cmd As SqlCommand = mDb.NewCommand()
            ' Text longer than the size 4 is cut to "abcd". Nothing with True is stored as NULL,
            ' and Nothing with False as zero-length text, as the expected row shows.
            Cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Cut", "abcdef", 4, True))
            Cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@NoText", CStr(Nothing), 4, True))
            Cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Empty", CStr(Nothing), 4, False))
            Cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Code", "Y"c, False))
            Cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Flag", True))
            Cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Qty", 7))
            Cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Ratio", 2.5))
            Cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Big", 5000000000L))
            Cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Stamp", New DateTime(2024, 5, 6, 7, 8, 9, 120)))
            ' DateTime.MinValue and TimeSpan.MinValue with True are sent as NULL, which the
            ' NoStamp and NoSpan columns check.
            Cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@NoStamp", DateTime.MinValue, True))
            Cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Span", New TimeSpan(0, 10, 30, 15, 500)))
            Cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@NoSpan", TimeSpan.MinValue, True))
            Assert.Equal(1, mDb.ExecuteNonQuery(Cmd, "INSERT INTO Params VALUES (@Cut, @NoText, @Empty, @Code, @Flag, @Qty, @Ratio, @Big, @Stamp, @NoStamp, @Span, @NoSpan)"))
            Using Reader As SqlDataReader = mDb.ExecuteQuery("SELECT * FROM Params")
                Assert.True(Reader.Read())
                ' The expected values follow the column order of CREATE TABLE, which is the order
                ' SELECT * returns.
                Assert.Equal(New Object() {"abcd", DBNull.Value, "", "Y", True, 7, 2.5, 5000000000L,
                                           New DateTime(2024, 5, 6, 7, 8, 9, 120), DBNull.Value, New TimeSpan(0, 10, 30, 15, 500), DBNull.Value}, Values(Reader))
            End Using
        End Sub

        <Fact>
        Public Sub ExecuteSingleItemQueryGivesTheFirstColumnOfTheFirstRow()
            mDb.ExecuteNonQuery("CREATE TABLE Single (Name nvarchar(10), Id int)")
            Execute("INSERT INTO Single VALUES (@First, @One), (@Second, @Two)", SqlConnectionManager.AsSqlParameter("@First", "first", 10, False),
                    SqlConnectionManager.AsSqlParameter("@One", 1), SqlConnectionManager.AsSqlParameter("@Second", "second", 10, False), SqlConnectionManager.AsSqlParameter("@Two", 2))
            ' ORDER BY Id puts "first" in the first row. Only that row's first column is returned,
            ' and Id is ignored.
            Assert.Equal("first", mDb.ExecuteSingleItemQuery("SELECT Name, Id FROM Single ORDER BY Id"))
        End Sub

        <Fact>
        Public Sub ExecuteCountQueryGivesTheCountOrItsResultCodes()
            mDb.ExecuteNonQuery("CREATE TABLE Tally (Id int)")
            ' A query that returns no rows gives -3. A NULL first value gives -2. Otherwise the
            ' count itself is returned.
            Assert.Equal(-3, mDb.ExecuteCountQuery("SELECT Id FROM Tally"))
            ' One row with 1 and one with NULL make COUNT(*) return 2 and make the IS NULL query
            ' return a NULL first value.
            Execute("INSERT INTO Tally VALUES (@Id), (NULL)", SqlConnectionManager.AsSqlParameter("@Id", 1))
            Assert.Equal(2, mDb.ExecuteCountQuery("SELECT COUNT(*) FROM Tally"))
            Assert.Equal(-2, mDb.ExecuteCountQuery("SELECT Id FROM Tally WHERE Id IS NULL"))
        End Sub

        <Fact>
        Public Sub ExecuteQueryReadsEveryRow()
            mDb.ExecuteNonQuery("CREATE TABLE Readings (Id int, Value float, Label nvarchar(10), Taken datetime)")
            Execute("INSERT INTO Readings VALUES (@One, @Value, @Label, @Taken), (@Two, NULL, NULL, NULL)", SqlConnectionManager.AsSqlParameter("@One", 1),
                    SqlConnectionManager.AsSqlParameter("@Value", 0.25), SqlConnectionManager.AsSqlParameter("@Label", "low", 10, False),
                    SqlConnectionManager.AsSqlParameter("@Taken", New DateTime(2024, 1, 2, 3, 4, 5)), SqlConnectionManager.AsSqlParameter("@Two", 2))
            Using Reader As SqlDataReader = mDb.ExecuteQuery("SELECT * FROM Readings ORDER BY Id")
                Assert.True(Reader.Read())
                Assert.Equal(New Object() {1, 0.25, "low", New DateTime(2024, 1, 2, 3, 4, 5)}, Values(Reader))
                Assert.True(Reader.Read())
                ' Columns inserted as NULL come back as DBNull.Value, not Nothing.
                Assert.Equal(New Object() {2, DBNull.Value, DBNull.Value, DBNull.Value}, Values(Reader))
                Assert.False(Reader.Read())
            End Using
        End Sub

        <Fact>
        Public Sub CloseDatabaseClosesTheConnection()
            ' Dispose calls CloseDatabase again after this, so the test also runs through a second
            ' close.
            mDb.CloseDatabase()
            Assert.False(mDb.IsOpen)
        End Sub

        <Fact>
        Public Sub FailingStatementLogsTheServersError()
            ' A failed query gives Nothing. The log then carries the server's error number and
            ' message, and the SQL text.
            Assert.Null(mDb.ExecuteSingleItemQuery("SELECT * FROM Missing"))
            Assert.Contains(mLog.Lines, Function(Line) Line.EndsWith("Number = 1  Message = no such table: Missing"))
            Assert.Contains(mLog.Lines, Function(Line) Line.EndsWith("CommandText = SELECT * FROM Missing"))
        End Sub
    End Class
End Namespace
