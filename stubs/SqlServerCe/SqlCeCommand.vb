' Stand-in for SQL Server Compact's command, parameters and reader (System.Data.SqlServerCe):
' statements run on SQLite through Mono.Data.Sqlite; the T-SQL that SQLite lacks and the
' library sends is carried out as the same statement in SQLite's words.
Imports System.Text.RegularExpressions

Namespace System.Data.SqlServerCe

    Public Class SqlCeCommand
        Inherits DbCommand

        Private mConnection As SqlCeConnection
        Private mTransaction As DbTransaction
        Private mParameters As New SqlCeParameterCollection()

        Public Sub New(ByVal CommandText As String, ByVal Connection As SqlCeConnection)
            Me.CommandText = CommandText
            mConnection = Connection
        End Sub

        Public Overrides Property CommandText As String
        Public Overrides Property CommandTimeout As Integer
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return mParameters
            End Get
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return mConnection
            End Get
            Set(ByVal value As DbConnection)
                mConnection = CType(value, SqlCeConnection)
            End Set
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return mTransaction
            End Get
            Set(ByVal value As DbTransaction)
                mTransaction = value
            End Set
        End Property

        ''' <summary>
        ''' SQLite's words for the T-SQL that it lacks: TRUNCATE TABLE deletes every row, and
        ''' @@IDENTITY is the row id of the last insert on the connection.
        ''' </summary>
        Friend Shared Function Translate(ByVal Text As String) As String
            ' Only a TRUNCATE TABLE at the start of the text and @@IDENTITY are rewritten; any
            ' other T-SQL that SQL Server Compact accepts and SQLite does not reaches SQLite
            ' unchanged and fails.
            Text = Regex.Replace(Text, "^\s*TRUNCATE\s+TABLE\s+", "DELETE FROM ", RegexOptions.IgnoreCase)
            Return Regex.Replace(Text, "@@IDENTITY", "last_insert_rowid()", RegexOptions.IgnoreCase)
        End Function

        Private Function BuildInner() As SqliteCommand
            If mConnection Is Nothing OrElse mConnection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("The connection is not open.")
            End If
            Dim Inner As SqliteCommand = mConnection.Inner.CreateCommand()
            ' CommandType is never consulted, so TableDirect text is run as a statement, while SQL
            ' Server Compact opens the named table for it.
            Inner.CommandText = Translate(CommandText)
            Inner.Transaction = TryCast(mTransaction, SqliteTransaction)
            For Each p As SqlCeParameter In mParameters
                Dim InnerParam As New SqliteParameter(p.ParameterName, p.DbType)
                InnerParam.Value = If(p.Value, DBNull.Value)
                Inner.Parameters.Add(InnerParam)
            Next
            Return Inner
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Try
                Return BuildInner().ExecuteNonQuery()
            Catch ex As SqliteException
                Throw SqlCeException.FromSqlite(ex)
            End Try
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Try
                Return BuildInner().ExecuteScalar()
            Catch ex As SqliteException
                Throw SqlCeException.FromSqlite(ex)
            End Try
        End Function

        Public Shadows Function ExecuteReader() As SqlCeDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        Public Shadows Function ExecuteReader(ByVal behavior As CommandBehavior) As SqlCeDataReader
            Try
                Return New SqlCeDataReader(BuildInner().ExecuteReader(behavior))
            Catch ex As SqliteException
                Throw SqlCeException.FromSqlite(ex)
            End Try
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return ExecuteReader(behavior)
        End Function

        Public Shadows Function CreateParameter() As SqlCeParameter
            Return New SqlCeParameter()
        End Function

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return CreateParameter()
        End Function

        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub
    End Class

    Public Class SqlCeParameter
        Inherits DbParameter

        Public Sub New()
        End Sub

        Public Overrides Property DbType As DbType = DbType.Object
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property Value As Object

        ''' <summary>
        ''' Setting the SQL type also sets the matching DbType.
        ''' </summary>
        Public WriteOnly Property SqlDbType As SqlDbType
            Set(ByVal value As SqlDbType)
                ' Only DateTime changes DbType here and other values are ignored, while SQL Server
                ' Compact's parameter sets the matching DbType for every SqlDbType and lets the
                ' property be read.
                If value = Global.System.Data.SqlDbType.DateTime Then DbType = DbType.DateTime
            End Set
        End Property

        Public Overrides Sub ResetDbType()
            DbType = DbType.Object
        End Sub
    End Class

    Public Class SqlCeParameterCollection
        Inherits DbParameterCollection

        Private mList As New List(Of SqlCeParameter)

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return mList
            End Get
        End Property

        Public Overrides Function Add(ByVal value As Object) As Integer
            mList.Add(CType(value, SqlCeParameter))
            Return mList.Count - 1
        End Function

        Public Overrides Sub AddRange(ByVal values As Array)
            For Each v As Object In values
                Add(v)
            Next
        End Sub

        Public Overrides Sub Clear()
            mList.Clear()
        End Sub

        Public Overrides Function Contains(ByVal value As Object) As Boolean
            Return mList.Contains(TryCast(value, SqlCeParameter))
        End Function

        Public Overrides Function Contains(ByVal value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(ByVal array As Array, ByVal index As Integer)
            CType(mList, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return mList.GetEnumerator()
        End Function

        Public Overrides Function IndexOf(ByVal value As Object) As Integer
            Return mList.IndexOf(TryCast(value, SqlCeParameter))
        End Function

        Public Overrides Function IndexOf(ByVal parameterName As String) As Integer
            Return mList.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            mList.Insert(index, CType(value, SqlCeParameter))
        End Sub

        Public Overrides Sub Remove(ByVal value As Object)
            mList.Remove(CType(value, SqlCeParameter))
        End Sub

        Public Overrides Sub RemoveAt(ByVal index As Integer)
            mList.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(ByVal parameterName As String)
            mList.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Function GetParameter(ByVal index As Integer) As DbParameter
            Return mList(index)
        End Function

        Protected Overrides Function GetParameter(ByVal parameterName As String) As DbParameter
            Return mList(IndexOf(parameterName))
        End Function

        Protected Overrides Sub SetParameter(ByVal index As Integer, ByVal value As DbParameter)
            mList(index) = CType(value, SqlCeParameter)
        End Sub

        Protected Overrides Sub SetParameter(ByVal parameterName As String, ByVal value As DbParameter)
            mList(IndexOf(parameterName)) = CType(value, SqlCeParameter)
        End Sub
    End Class

End Namespace
