Imports System.Data.SqlServerCe
Imports RenleTro.Data
Imports RenleTro.Logger

Namespace Library
    ''' <summary>
    ''' A caller's database class, as the program's DBManager is one.
    ''' </summary>
    Public Class CeDatabase
        Inherits SqlCeConnectionManager

        ''' <summary>
        ''' Each call creates a fresh .sdf file under a new GUID name and returns the connection
        ''' string that opens it.
        ''' </summary>
        Public Shared Function CreateNew() As String
            Dim ConnectionString As String = "Data Source=" & IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".sdf")
            Using Engine As New SqlCeEngine(ConnectionString)
                Engine.CreateDatabase()
            End Using
            Return ConnectionString
        End Function

        Public ReadOnly Property Connection As SqlCeConnection
            Get
                ' Exposes the base class's connection, so tests can build commands on it and reuse
                ' its connection string.
                Return mSqlConnection
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Shares the collection because each test instance adds a logger to AppLogger.
    ''' </summary>
    <Collection("AppLogger")>
    Public Class SqlCeTests
        Implements IDisposable

        ''' <summary>
        ''' xUnit builds a new instance for each test, so every test gets its own log and a new,
        ''' empty database.
        ''' </summary>
        Private mLog As New ListLogger(LogLevel.ALL)
        Private mDb As New CeDatabase()

        Public Sub New()
            AppLogger.Add(mLog)
            mDb.OpenDatabase(CeDatabase.CreateNew())
            mDb.ExecuteNonQuery("CREATE TABLE Item (Id INTEGER PRIMARY KEY, Name nvarchar(20), Seen datetime)")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mDb.CloseDatabase()
            AppLogger.Remove(mLog)
        End Sub

        Private Function Insert(ByVal Name As Object, ByVal Seen As Object) As Integer
            Dim SqlCmd As SqlCeCommand = mDb.Connection.CreateCommand()
            SqlCmd.Parameters.Add(New SqlCeParameter() With {.ParameterName = "@Name", .Value = Name})
            SqlCmd.Parameters.Add(New SqlCeParameter() With {.ParameterName = "@Seen", .Value = Seen})
            ' Runs the text on the prepared command and returns the number of rows affected, 1 for
            ' a single insert.
            Return mDb.ExecuteNonQuery(SqlCmd, "INSERT INTO Item (Name, Seen) VALUES (@Name, @Seen)")
        End Function

        <Fact>
        Public Sub StatementsQueriesAndLastIdentity()
            Assert.True(mDb.IsOpen)
            ' The apostrophe travels as a parameter value, so it needs no escaping.
            Assert.Equal(1, Insert("O'Brien", New DateTime(2020, 5, 6, 7, 8, 9)))
            Assert.Equal(1, mDb.GetLastIdentity())
            ' Nulls go through as DBNull, and the identity still advances to 2.
            Assert.Equal(1, Insert(DBNull.Value, DBNull.Value))
            Assert.Equal(2, mDb.GetLastIdentity())
            Assert.Equal(2, mDb.ExecuteCountQuery("SELECT COUNT(*) FROM Item"))
            ' Only the first row's first column is returned.
            Assert.Equal("O'Brien", mDb.ExecuteSingleItemQuery("SELECT Name FROM Item ORDER BY Id"))
            ' No row matches, so the result is Nothing.
            Assert.Null(mDb.ExecuteSingleItemQuery("SELECT Name FROM Item WHERE Id IS NULL"))
            ' The query's value is a name, not a number, so the count comes back as -1.
            Assert.Equal(-1, mDb.ExecuteCountQuery("SELECT Name FROM Item ORDER BY Id"))
            Using Rdr As SqlCeDataReader = mDb.ExecuteQuery("SELECT Name, Seen FROM Item ORDER BY Id")
                Assert.True(Rdr.Read())
                Assert.Equal(New DateTime(2020, 5, 6, 7, 8, 9), SqlCeConnectionManager.GetDateValue(Rdr("Seen"), Nothing))
                Assert.True(Rdr.Read())
                ' GetStringValue and GetDateValue return the given default when the column holds
                ' DBNull.
                Assert.Equal("none", SqlCeConnectionManager.GetStringValue(Rdr("Name"), "none"))
                Assert.Equal(DateTime.MaxValue, SqlCeConnectionManager.GetDateValue(Rdr("Seen"), DateTime.MaxValue))
            End Using
        End Sub

        <Fact>
        Public Sub AsValueStringQuotesCutsAndWritesNull()
            ' The text is first cut to 3 characters, "a'b", and then its apostrophe is doubled.
            ' Escaping first would have cut "a''bc" to "a''".
            Assert.Equal("'a''b'", SqlCeConnectionManager.AsValueString("a'bc", 3, False))
            ' Nothing becomes NULL when the flag is True and an empty quoted string when it is
            ' False.
            Assert.Equal("NULL", SqlCeConnectionManager.AsValueString(CStr(Nothing), 20, True))
            Assert.Equal("''", SqlCeConnectionManager.AsValueString(CStr(Nothing), 20, False))
            ' Dates are written as quoted ISO-style text with milliseconds, with no dependence on
            ' the culture.
            Assert.Equal("'2020-05-06T07:08:09.000'", SqlCeConnectionManager.AsValueString(New DateTime(2020, 5, 6, 7, 8, 9)))
            ' DateTime.MinValue becomes NULL when the flag is True.
            Assert.Equal("NULL", SqlCeConnectionManager.AsValueString(DateTime.MinValue, , True))
            ' Both managers' literals read the same under a culture that writes a decimal comma.
            Dim Previous As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            ' de-DE writes 2.5 as "2,5", so the expected "2.5" shows that both managers format
            ' numbers without the current culture.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Try
                Assert.Equal("2.5", SqlCeConnectionManager.AsValueString(2.5))
                Assert.Equal("2.5", SqlConnectionManager.AsValueString(2.5))
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = Previous
            End Try
        End Sub

        <Fact>
        Public Sub FailingStatementIsLoggedWithItsErrorAndText()
            ' A failing statement returns 0 instead of throwing and logs the error count, the
            ' message and the command text.
            Assert.Equal(0, mDb.ExecuteNonQuery("DELETE FROM Missing"))
            Assert.Contains(mLog.Lines, Function(l) l.Contains("SqlCeException Errors Count = 1"))
            Assert.Contains(mLog.Lines, Function(l) l.Contains("no such table: Missing"))
            Assert.Contains(mLog.Lines, Function(l) l.EndsWith("CommandText = DELETE FROM Missing"))
        End Sub

        <Fact>
        Public Sub OpeningAMissingFileLeavesTheManagerClosed()
            Dim Db As New CeDatabase()
            ' The missing file is logged and leaves IsOpen False; no exception reaches the test.
            Db.OpenDatabase("Data Source=/nonexistent/none.sdf")
            Assert.False(Db.IsOpen)
            Assert.Contains(mLog.Lines, Function(l) l.Contains("cannot be found"))
        End Sub

        <Fact>
        Public Sub BusyDatabaseIsRetriedUntilTheLockIsFreed()
            Dim Other As New CeDatabase()
            Other.OpenDatabase(mDb.Connection.ConnectionString)
            ' An uncommitted insert on a second connection locks the table against mDb.
            Dim Lock As IDbTransaction = Other.Connection.BeginTransaction()
            Dim Cmd As SqlCeCommand = Other.Connection.CreateCommand()
            Cmd.Transaction = Lock
            Cmd.CommandText = "INSERT INTO Item DEFAULT VALUES"
            Cmd.ExecuteNonQuery()
            Dim Release As New Threading.Thread(Sub()
                                                    Threading.Thread.Sleep(1500)
                                                    Lock.Commit()
                                                End Sub)
            Release.Start()
            ' The insert returns 1 only after the commit 1.5 s later, so ExecuteNonQuery kept
            ' retrying while the table was locked.
            Assert.Equal(1, mDb.ExecuteNonQuery("INSERT INTO Item DEFAULT VALUES"))
            Release.Join()
            Other.CloseDatabase()
            ' Both the committed row and the retried one are present.
            Assert.Equal(2, mDb.ExecuteCountQuery("SELECT COUNT(*) FROM Item"))
        End Sub

        <Fact>
        Public Sub CopyTableReplacesRowsAndWritesOldDatesAsNull()
            Insert("new", New DateTime(2021, 1, 2, 3, 4, 5))
            ' This old date is the one expected to arrive as NULL in the copy.
            Insert("old", New DateTime(1850, 1, 1))
            Dim Target As New CeDatabase()
            Target.OpenDatabase(CeDatabase.CreateNew())
            Target.ExecuteNonQuery("CREATE TABLE Item (Id INTEGER PRIMARY KEY, Name nvarchar(20), Seen datetime)")
            ' The target's own row is expected to be gone after the copy, leaving 2 rows, not 3.
            Target.ExecuteNonQuery("INSERT INTO Item DEFAULT VALUES")
            ' The connection string is taken before CloseDatabase, and CopyTable is handed
            ' connections of its own.
            Dim TargetConnection As New SqlCeConnection(Target.Connection.ConnectionString)
            Target.CloseDatabase()
            Assert.True(Misc.CopyTable(New SqlCeConnection(mDb.Connection.ConnectionString), TargetConnection, "Item"))
            Target.OpenDatabase(TargetConnection.ConnectionString)
            Assert.Equal(2, Target.ExecuteCountQuery("SELECT COUNT(*) FROM Item"))
            Using Rdr As SqlCeDataReader = Target.ExecuteQuery("SELECT Name, Seen FROM Item ORDER BY Id")
                Assert.True(Rdr.Read())
                Assert.Equal(New Object() {"new", New DateTime(2021, 1, 2, 3, 4, 5)}, New Object() {Rdr("Name"), Rdr("Seen")})
                Assert.True(Rdr.Read())
                ' The very old date is written to the target as DBNull, while the recent date
                ' keeps its value.
                Assert.Equal(New Object() {"old", DBNull.Value}, New Object() {Rdr("Name"), Rdr("Seen")})
            End Using
            Target.CloseDatabase()
        End Sub

        <Fact>
        Public Sub ConnectTimeoutIsReplacedOrAppended()
            ' With no timeout present, the setting is appended after the trailing semicolon under
            ' the name "Connect Timeout".
            Assert.Equal("Data Source=x;Connect Timeout=15", Misc.SetSqlConnectTimeout("Data Source=x;", 15))
            ' An existing key is found regardless of case, and only its value is replaced, so the
            ' lowercase name stays.
            Assert.Equal("Data Source=x;connect timeout=7", Misc.SetSqlConnectTimeout("Data Source=x;connect timeout=30", 7))
        End Sub
    End Class
End Namespace
