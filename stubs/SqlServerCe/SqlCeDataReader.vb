' Stand-in for SQL Server Compact's data reader and errors (System.Data.SqlServerCe): it reads
' the rows of a SQLite statement, and turns SQLite's errors into SqlCeException.
Namespace System.Data.SqlServerCe

    Public Class SqlCeDataReader
        Inherits DbDataReader

        Private mInner As SqliteDataReader

        Friend Sub New(ByVal Inner As SqliteDataReader)
            mInner = Inner
        End Sub

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return mInner.Depth
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return mInner.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return mInner.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return mInner.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return mInner.RecordsAffected
            End Get
        End Property

        Default Public Overloads Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return mInner(ordinal)
            End Get
        End Property

        Default Public Overloads Overrides ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return mInner(name)
            End Get
        End Property

        Public Overrides Function Read() As Boolean
            Try
                Return mInner.Read()
            Catch ex As SqliteException
                Throw SqlCeException.FromSqlite(ex)
            End Try
        End Function

        Public Overrides Function NextResult() As Boolean
            Return mInner.NextResult()
        End Function

        Public Overrides Sub Close()
            mInner.Close()
        End Sub

        Public Overrides Function GetSchemaTable() As DataTable
            Return mInner.GetSchemaTable()
        End Function

        Public Overrides Function GetBoolean(ByVal ordinal As Integer) As Boolean
            Return mInner.GetBoolean(ordinal)
        End Function

        Public Overrides Function GetByte(ByVal ordinal As Integer) As Byte
            Return mInner.GetByte(ordinal)
        End Function

        Public Overrides Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Return mInner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetChar(ByVal ordinal As Integer) As Char
            Return mInner.GetChar(ordinal)
        End Function

        Public Overrides Function GetChars(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Return mInner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetDataTypeName(ByVal ordinal As Integer) As String
            Return mInner.GetDataTypeName(ordinal)
        End Function

        Public Overrides Function GetDateTime(ByVal ordinal As Integer) As DateTime
            Return mInner.GetDateTime(ordinal)
        End Function

        Public Overrides Function GetDecimal(ByVal ordinal As Integer) As Decimal
            Return mInner.GetDecimal(ordinal)
        End Function

        Public Overrides Function GetDouble(ByVal ordinal As Integer) As Double
            Return mInner.GetDouble(ordinal)
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return mInner.GetEnumerator()
        End Function

        Public Overrides Function GetFieldType(ByVal ordinal As Integer) As Type
            Return mInner.GetFieldType(ordinal)
        End Function

        Public Overrides Function GetFloat(ByVal ordinal As Integer) As Single
            Return mInner.GetFloat(ordinal)
        End Function

        Public Overrides Function GetGuid(ByVal ordinal As Integer) As Guid
            Return mInner.GetGuid(ordinal)
        End Function

        Public Overrides Function GetInt16(ByVal ordinal As Integer) As Short
            Return mInner.GetInt16(ordinal)
        End Function

        Public Overrides Function GetInt32(ByVal ordinal As Integer) As Integer
            Return mInner.GetInt32(ordinal)
        End Function

        Public Overrides Function GetInt64(ByVal ordinal As Integer) As Long
            Return mInner.GetInt64(ordinal)
        End Function

        Public Overrides Function GetName(ByVal ordinal As Integer) As String
            Return mInner.GetName(ordinal)
        End Function

        Public Overrides Function GetOrdinal(ByVal name As String) As Integer
            Return mInner.GetOrdinal(name)
        End Function

        Public Overrides Function GetString(ByVal ordinal As Integer) As String
            Return mInner.GetString(ordinal)
        End Function

        Public Overrides Function GetValue(ByVal ordinal As Integer) As Object
            Return mInner.GetValue(ordinal)
        End Function

        Public Overrides Function GetValues(ByVal values() As Object) As Integer
            Return mInner.GetValues(values)
        End Function

        Public Overrides Function IsDBNull(ByVal ordinal As Integer) As Boolean
            Return mInner.IsDBNull(ordinal)
        End Function
    End Class

    ''' <summary>
    ''' NativeError -1 marks a locked or busy database, the case that callers retry.
    ''' </summary>
    Public Class SqlCeException
        Inherits DbException

        Private mNativeError As Integer
        Private mErrors As New SqlCeErrorCollection()

        Public Sub New(ByVal NativeError As Integer, ByVal Message As String)
            MyBase.New(Message)
            mNativeError = NativeError
            mErrors.Add(New SqlCeError(Message, NativeError, Me.HResult))
        End Sub

        Friend Shared Function FromSqlite(ByVal ex As SqliteException) As SqlCeException
            Dim Code As SQLiteErrorCode = ex.ErrorCode
            If Code = SQLiteErrorCode.Busy OrElse Code = SQLiteErrorCode.Locked Then
                Return New SqlCeException(-1, ex.Message)
            End If
            ' Any failure other than busy or locked keeps SQLite's own result code as NativeError,
            ' so this stub reports SQLite's numbers where SQL Server Compact reports its own
            ' native error numbers.
            Return New SqlCeException(CInt(Code), ex.Message)
        End Function

        Public ReadOnly Property NativeError As Integer
            Get
                Return mNativeError
            End Get
        End Property

        Public ReadOnly Property Errors As SqlCeErrorCollection
            Get
                Return mErrors
            End Get
        End Property
    End Class

    Public Class SqlCeErrorCollection
        Inherits ObjectModel.Collection(Of SqlCeError)
    End Class

    Public Class SqlCeError
        Private mMessage As String
        Private mNativeError As Integer
        Private mHResult As Integer

        Friend Sub New(ByVal Message As String, ByVal NativeError As Integer, ByVal HResult As Integer)
            mMessage = Message
            mNativeError = NativeError
            mHResult = HResult
        End Sub

        Public ReadOnly Property Message As String
            Get
                Return mMessage
            End Get
        End Property

        Public ReadOnly Property NativeError As Integer
            Get
                Return mNativeError
            End Get
        End Property

        Public ReadOnly Property HResult As Integer
            Get
                Return mHResult
            End Get
        End Property
    End Class

End Namespace
