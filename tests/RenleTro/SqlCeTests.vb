Imports System.Data.SqlServerCe
Imports RenleTro.Data
Imports RenleTro.Logger

Namespace Library
    ''' <summary>
    ''' A caller's database class, as the program's DBManager is one.
    ''' </summary>
    Public Class CeDatabase
        Inherits SqlCeConnectionManager

        Public Shared Function CreateNew() As String
            Dim ConnectionString As String = "Data Source=" & IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".sdf")
            Using Engine As New SqlCeEngine(ConnectionString)
                Engine.CreateDatabase()
            End Using
            Return ConnectionString
        End Function

        Public ReadOnly Property Connection As SqlCeConnection
            Get
                Return mSqlConnection
            End Get
        End Property
    End Class

    <Collection("AppLogger")>
    Public Class SqlCeTests
        Implements IDisposable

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

        <Fact>
        Public Sub StatementsQueriesAndLastIdentity()
            Assert.True(mDb.IsOpen)
            Dim Sql As String = "INSERT INTO Item (Name, Seen) VALUES ({0}, {1})"
            Assert.Equal(1, mDb.ExecuteNonQuery(String.Format(Sql, SqlCeConnectionManager.AsValueString("O'Brien", 20, False), SqlCeConnectionManager.AsValueString(New DateTime(2020, 5, 6, 7, 8, 9)))))
            Assert.Equal(1, mDb.GetLastIdentity())
            Assert.Equal(1, mDb.ExecuteNonQuery(String.Format(Sql, SqlCeConnectionManager.AsValueString(Nothing, 20, True), SqlCeConnectionManager.AsValueString(DateTime.MinValue, , True))))
            Assert.Equal(2, mDb.GetLastIdentity())
            Assert.Equal(2, mDb.ExecuteCountQuery("SELECT COUNT(*) FROM Item"))
            Assert.Equal("O'Brien", mDb.ExecuteSingleItemQuery("SELECT Name FROM Item WHERE Id = 1"))
            Assert.Null(mDb.ExecuteSingleItemQuery("SELECT Name FROM Item WHERE Id = 9"))
            Assert.Equal(-1, mDb.ExecuteCountQuery("SELECT Name FROM Item WHERE Id = 1"))
            Using Rdr As SqlCeDataReader = mDb.ExecuteQuery("SELECT Name, Seen FROM Item ORDER BY Id")
                Assert.True(Rdr.Read())
                Assert.Equal(New DateTime(2020, 5, 6, 7, 8, 9), SqlCeConnectionManager.GetDateValue(Rdr("Seen"), Nothing))
                Assert.True(Rdr.Read())
                Assert.Equal("none", SqlCeConnectionManager.GetStringValue(Rdr("Name"), "none"))
                Assert.Equal(DateTime.MaxValue, SqlCeConnectionManager.GetDateValue(Rdr("Seen"), DateTime.MaxValue))
            End Using
        End Sub

        <Fact>
        Public Sub FailingStatementIsLoggedWithItsErrorAndText()
            Assert.Equal(0, mDb.ExecuteNonQuery("INSERT INTO Missing VALUES (1)"))
            Assert.Contains(mLog.Lines, Function(l) l.Contains("SqlCeException Errors Count = 1"))
            Assert.Contains(mLog.Lines, Function(l) l.Contains("no such table: Missing"))
            Assert.Contains(mLog.Lines, Function(l) l.EndsWith("CommandText = INSERT INTO Missing VALUES (1)"))
        End Sub

        <Fact>
        Public Sub OpeningAMissingFileLeavesTheManagerClosed()
            Dim Db As New CeDatabase()
            Db.OpenDatabase("Data Source=/nonexistent/none.sdf")
            Assert.False(Db.IsOpen)
            Assert.Contains(mLog.Lines, Function(l) l.Contains("cannot be found"))
        End Sub

        <Fact>
        Public Sub BusyDatabaseIsRetriedUntilTheLockIsFreed()
            Dim Other As New CeDatabase()
            Other.OpenDatabase(mDb.Connection.ConnectionString)
            Dim Lock As IDbTransaction = Other.Connection.BeginTransaction()
            Dim Cmd As SqlCeCommand = Other.Connection.CreateCommand()
            Cmd.Transaction = Lock
            Cmd.CommandText = "INSERT INTO Item (Name) VALUES ('held')"
            Cmd.ExecuteNonQuery()
            Dim Release As New Threading.Thread(Sub()
                                                    Threading.Thread.Sleep(1500)
                                                    Lock.Commit()
                                                End Sub)
            Release.Start()
            Assert.Equal(1, mDb.ExecuteNonQuery("INSERT INTO Item (Name) VALUES ('later')"))
            Release.Join()
            Other.CloseDatabase()
            Assert.Equal(2, mDb.ExecuteCountQuery("SELECT COUNT(*) FROM Item"))
        End Sub

        <Fact>
        Public Sub CopyTableReplacesRowsAndWritesOldDatesAsNull()
            mDb.ExecuteNonQuery("INSERT INTO Item (Name, Seen) VALUES ('new', '2021-01-02 03:04:05')")
            mDb.ExecuteNonQuery("INSERT INTO Item (Name, Seen) VALUES ('old', '1850-01-01 00:00:00')")
            Dim Target As New CeDatabase()
            Target.OpenDatabase(CeDatabase.CreateNew())
            Target.ExecuteNonQuery("CREATE TABLE Item (Id INTEGER PRIMARY KEY, Name nvarchar(20), Seen datetime)")
            Target.ExecuteNonQuery("INSERT INTO Item (Name) VALUES ('stale')")
            Dim TargetConnection As New SqlCeConnection(Target.Connection.ConnectionString)
            Target.CloseDatabase()
            Assert.True(Misc.CopyTable(New SqlCeConnection(mDb.Connection.ConnectionString), TargetConnection, "Item"))
            Target.OpenDatabase(TargetConnection.ConnectionString)
            Assert.Equal(2, Target.ExecuteCountQuery("SELECT COUNT(*) FROM Item"))
            Assert.Equal(New DateTime(2021, 1, 2, 3, 4, 5), Target.ExecuteSingleItemQuery("SELECT Seen FROM Item WHERE Name = 'new'"))
            Assert.Equal(DBNull.Value, Target.ExecuteSingleItemQuery("SELECT Seen FROM Item WHERE Name = 'old'"))
            Target.CloseDatabase()
        End Sub

        <Fact>
        Public Sub ConnectTimeoutIsReplacedOrAppended()
            Assert.Equal("Data Source=x;Connect Timeout=15", Misc.SetSqlConnectTimeout("Data Source=x;", 15))
            Assert.Equal("Data Source=x;connect timeout=7", Misc.SetSqlConnectTimeout("Data Source=x;connect timeout=30", 7))
        End Sub
    End Class
End Namespace
