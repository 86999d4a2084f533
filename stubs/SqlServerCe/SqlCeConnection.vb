' Stand-in for SQL Server Compact's ADO.NET provider (System.Data.SqlServerCe), which can't be
' had here. It keeps the database in the SQLite file named by the connection string's Data
' Source and hands the work on to Mono.Data.Sqlite.
Namespace System.Data.SqlServerCe

    Public Class SqlCeConnection
        Inherits DbConnection

        Private mConnectionString As String
        Private mInner As SqliteConnection

        Public Sub New(ByVal ConnectionString As String)
            mConnectionString = ConnectionString
        End Sub

        ''' <summary>
        ''' The database file: the connection string's Data Source.
        ''' </summary>
        Public Overrides ReadOnly Property DataSource As String
            Get
                Return FileOf(mConnectionString)
            End Get
        End Property

        Friend Shared Function FileOf(ByVal ConnectionString As String) As String
            Dim Builder As New DbConnectionStringBuilder()
            Builder.ConnectionString = ConnectionString
            Dim Value As Object = Nothing
            If Builder.TryGetValue("Data Source", Value) Then Return CStr(Value)
            Return String.Empty
        End Function

        Friend ReadOnly Property Inner As SqliteConnection
            Get
                Return mInner
            End Get
        End Property

        Public Overrides Property ConnectionString As String
            Get
                Return mConnectionString
            End Get
            Set(ByVal value As String)
                mConnectionString = value
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return "3.5"
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                If mInner Is Nothing Then Return ConnectionState.Closed
                Return mInner.State
            End Get
        End Property

        ''' <summary>
        ''' As SQL Server Compact does, the database file must exist (SqlCeEngine.CreateDatabase).
        ''' A lock held elsewhere is waited for one second, then the statement fails as busy.
        ''' </summary>
        Public Overrides Sub Open()
            Dim FileName As String = DataSource
            If Not IO.File.Exists(FileName) Then
                Throw New SqlCeException(25046, "The database file cannot be found. Check the path to the database. [ Data Source = " & FileName & " ]")
            End If
            mInner = New SqliteConnection("Data Source=" & FileName & ";Version=3;Default Timeout=1;")
            Try
                mInner.Open()
            Catch ex As SqliteException
                mInner = Nothing
                Throw SqlCeException.FromSqlite(ex)
            End Try
        End Sub

        Public Overrides Sub Close()
            If mInner IsNot Nothing Then
                mInner.Close()
                mInner = Nothing
            End If
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Public Shadows Function CreateCommand() As SqlCeCommand
            Return New SqlCeCommand(String.Empty, Me)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return CreateCommand()
        End Function

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Return mInner.BeginTransaction()
        End Function
    End Class

    ''' <summary>
    ''' Creates the database file that a connection string names.
    ''' </summary>
    Public Class SqlCeEngine
        Implements IDisposable

        Private mConnectionString As String

        Public Sub New(ByVal ConnectionString As String)
            mConnectionString = ConnectionString
        End Sub

        Public Sub CreateDatabase()
            Dim FileName As String = SqlCeConnection.FileOf(mConnectionString)
            If IO.File.Exists(FileName) Then
                Throw New SqlCeException(25114, "File already exists. Try using a different database name. [ File name = " & FileName & " ]")
            End If
            SqliteConnection.CreateFile(FileName)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
