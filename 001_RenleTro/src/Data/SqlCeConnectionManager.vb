' Owns one SQL Server Compact connection, runs SQL text against it, and provides shared helpers
' that turn .NET values into SQL literal text and read column values that may be null. Callers
' call OpenDatabase before any Execute method. The non-query and single-value methods serialize on
' one lock, retry when the native error is -1, and send other failures to LogException instead of
' throwing. The integer helpers build on ExecuteSingleItemQuery, so a failed or empty query yields
' 0 rather than an exception.
Imports System.Data.SqlServerCe

Imports RenleTro.Logger
Imports RenleTro.General

Namespace Data
Public MustInherit Class SqlCeConnectionManager
    ''' <summary>
    ''' Default format for the DateTime AsValueString overload: a literal T between date and time,
    ''' and three-digit milliseconds.
    ''' </summary>
    Public Const FULL_DATETIME_FORMAT As String = "yyyy-MM-ddTHH:mm:ss.fff"

    ''' <summary>
    ''' Shared by both ExecuteNonQuery overloads and ExecuteSingleItemQuery, so only one of them
    ''' uses mSqlConnection at a time; ExecuteQuery does not take it.
    ''' </summary>
    Protected mLockObject As New Object
    ''' <summary>
    ''' Nothing until OpenDatabase succeeds, and Nothing again after CloseDatabase or a failed open.
    ''' </summary>
    Protected mSqlConnection As SqlCeConnection

    Public ReadOnly Property IsOpen As Boolean
        Get
            ' True only when a connection exists and its state is Open.
            If mSqlConnection Is Nothing OrElse mSqlConnection.State <> ConnectionState.Open Then
                Return False
            End If
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Reopening first closes any current connection. A failed open leaves mSqlConnection as
    ''' Nothing and is only logged, so callers must check IsOpen.
    ''' </summary>
    Public Sub OpenDatabase(ConnectionString As String)
        If mSqlConnection IsNot Nothing Then
            mSqlConnection.Close()
            mSqlConnection = Nothing
        End If
        Try
            mSqlConnection = New SqlCeConnection(ConnectionString)
            mSqlConnection.Open()
        Catch ex As Exception
            mSqlConnection = Nothing
            LogException(ex, Nothing)
        End Try
    End Sub

    Public Sub CloseDatabase()
        If mSqlConnection IsNot Nothing Then
            mSqlConnection.Close()
            mSqlConnection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Takes no lock and catches nothing. If the database is not open, mSqlConnection is Nothing
    ''' and this throws. The caller must close the returned reader.
    ''' </summary>
    Public Function ExecuteQuery(CmdText As String) As SqlCeDataReader
        Dim SqlCmd As SqlCeCommand = mSqlConnection.CreateCommand()
        SqlCmd.CommandText = CmdText
        Return SqlCmd.ExecuteReader()
    End Function

    ''' <summary>
    ''' Returns the number of affected rows, or 0 when every attempt fails.
    ''' </summary>
    Public Function ExecuteNonQuery(CmdText As String) As Integer
        Dim NonQueryItems As Integer = 0

        SyncLock mLockObject
            Dim CanRetry As Boolean = True
            Dim AttemptCount As Integer = 0
            Do
                CanRetry = False
                Try
                    AttemptCount += 1
                    Dim SqlCmd As SqlCeCommand
                    SqlCmd = mSqlConnection.CreateCommand()
                    SqlCmd.CommandText = CmdText
                    NonQueryItems = SqlCmd.ExecuteNonQuery()
                Catch ex As SqlCeException
                    ' A native error of -1 on attempts 1 to 4 sleeps 1000 to 3999 ms and retries,
                    ' so there are at most five attempts. The fifth failure, or any other error,
                    ' is logged. The sleep holds the lock, so other callers wait.
                    If ex.NativeError = -1 And AttemptCount < 5 Then
                        Dim Rnd As New Random
                        Dim SleepTime As Integer = Rnd.Next(1000, 4000)
                        System.Threading.Thread.Sleep(SleepTime)
                        CanRetry = True
                    Else
                        Me.LogException(ex, CmdText)
                    End If
                Catch ex As Exception
                    Me.LogException(ex, CmdText)
                End Try
            Loop While CanRetry
        End SyncLock

        Return NonQueryItems
    End Function

    ''' <summary>
    ''' Runs the caller's command, with whatever connection and parameters it carries. CmdText is
    ''' set again on each attempt.
    ''' </summary>
    Public Function ExecuteNonQuery(SqlCmd As SqlCeCommand, CmdText As String) As Integer
        Dim NonQueryItems As Integer = 0
        SyncLock mLockObject
            Dim CanRetry As Boolean = True
            Dim AttemptCount As Integer = 0
            Do
                CanRetry = False
                Try
                    AttemptCount += 1
                    SqlCmd.CommandText = CmdText
                    NonQueryItems = SqlCmd.ExecuteNonQuery()
                Catch ex As SqlCeException
                    If ex.NativeError = -1 And AttemptCount < 5 Then
                        Dim Rnd As New Random
                        Dim SleepTime As Integer = Rnd.Next(1000, 4000)
                        System.Threading.Thread.Sleep(SleepTime)
                        CanRetry = True
                    Else
                        Me.LogException(ex, CmdText)
                    End If
                Catch ex As Exception
                    Me.LogException(ex, CmdText)
                End Try
            Loop While CanRetry
        End SyncLock

        Return NonQueryItems
    End Function

    ''' <summary>
    ''' Returns column 0 of the first row. It returns Nothing when there are no rows or on any
    ''' error. A null column comes back as DBNull.Value, not Nothing.
    ''' </summary>
    Public Function ExecuteSingleItemQuery(CmdText As String) As Object
        Dim SingleItemResponse As Object = Nothing
        SyncLock mLockObject
            Try
                Dim SqlCmd As SqlCeCommand = mSqlConnection.CreateCommand()
                SqlCmd.CommandText = CmdText
                Dim DR As SqlCeDataReader = SqlCmd.ExecuteReader()
                Try
                    If DR.Read() Then
                        Try
                            SingleItemResponse = DR(0)
                        Catch ex As Exception
                            SingleItemResponse = Nothing
                            Me.LogException(ex, CmdText)
                        End Try
                    End If
                Catch ex As Exception
                    Me.LogException(ex, CmdText)
                Finally
                    ' Closes the reader whether Read succeeded or threw.
                    DR.Close()
                End Try
            Catch ex As Exception
                Me.LogException(ex, CmdText)
            End Try
        End SyncLock

        Return SingleItemResponse
    End Function

    Public Function ExecuteCountQuery(CmdText As String) As Integer
        Return ExecuteSingleIntegerQuery(CmdText)
    End Function

    ''' <summary>
    ''' A Nothing result or a failure gives 0. A value CInt cannot convert, such as DBNull or "abc",
    ''' gives -1. For example "12" gives 12.
    ''' </summary>
    Public Function ExecuteSingleIntegerQuery(CmdText As String) As Integer
        Dim ReturnValue As Integer = 0
        Try
            Dim SingleItem As Object = ExecuteSingleItemQuery(CmdText)
            If SingleItem IsNot Nothing Then
                Try
                    ReturnValue = CInt(SingleItem)
                Catch ex As Exception
                    ReturnValue = -1
                End Try
            Else
                ReturnValue = 0
            End If
        Catch ex As Exception
            Me.LogException(ex, CmdText)
        End Try
        Return ReturnValue
    End Function

    Public Function GetLastIdentity() As Integer
        ' Reads the last identity value generated on this connection, so it must follow the insert
        ' on the same manager.
        Return Me.ExecuteSingleIntegerQuery("SELECT @@IDENTITY;")
    End Function

    ''' <summary>
    ''' Truncates before escaping quotes. With MaxLength 3, "O'Brien" becomes "O'B", then 'O''B'.
    ''' The stored text keeps MaxLength characters, but the literal can be longer. Nothing gives
    ''' NullKeyword when AllowNulls is set, otherwise an empty literal.
    ''' </summary>
    Public Shared Function AsValueString(StrVal As String, MaxLength As Integer, AllowNulls As Boolean) As String
        Dim ReturnValue As String = "''"
        If StrVal IsNot Nothing Then
            If StrVal.Length > MaxLength Then
                StrVal = StrVal.Substring(0, MaxLength)
            End If

            ReturnValue = "'" & StrVal.Replace("'", "''") & "'"
        Else
            If AllowNulls Then
                ReturnValue = NullKeyword
            Else
                ReturnValue = "''"
            End If
        End If
        Return ReturnValue
    End Function
    Public Shared Function AsValueString(CharVal As Char, AllowNulls As Boolean) As String
        Dim ReturnValue As String = "''"
        ' The line-feed character Chr(10) stands for "no value" here.
        If CharVal <> Chr(10) Then
            ReturnValue = "'" & CStr(CharVal).Replace("'", "''") & "'"
        Else
            If AllowNulls Then
                ReturnValue = NullKeyword
            Else
                ReturnValue = "''"
            End If
        End If

        Return ReturnValue
    End Function
    Public Shared Function AsValueString(BoolVal As Boolean) As String
        ' Booleans are written as 1 or 0.
        Return If(BoolVal, "1", "0")
    End Function

    Public Shared Function AsValueString(IntVal As Integer) As String
        Return IntVal.ToString()
    End Function

    Public Shared Function AsValueString(DblVal As Double) As String
        ' Invariant culture keeps '.' as the decimal separator whatever the machine locale is.
        Return DblVal.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function AsValueString(LongVal As Long) As String
        Return LongVal.ToString()
    End Function

    Public Shared Function AsValueString(UIntVal As UInteger) As String
        Return UIntVal.ToString()
    End Function

    Public Shared Function AsValueString(ULongVal As ULong) As String
        Return ULongVal.ToString()
    End Function

    Public Shared Function AsValueString(DateTimeVal As DateTime, Optional DateFmt As String = FULL_DATETIME_FORMAT, Optional AllowNull As Boolean = False) As String
        ' DateTime.MinValue means null only when AllowNull is True; otherwise it is formatted like
        ' any other date.
        If AllowNull = True Then
            If DateTimeVal = DateTime.MinValue Then
                Return NullKeyword
            End If
        End If
        Return "'" & DateTimeVal.ToString(DateFmt) & "'"
    End Function

    ''' <summary>
    ''' DBNull gives the caller's default. Any other value goes through the VB conversion, which
    ''' throws if the value cannot be converted.
    ''' </summary>
    Public Shared Function GetStringValue(Item As Object, NULLValue As String) As String
        If Convert.IsDBNull(Item) Then
            Return NULLValue
        End If
        Return CStr(Item)
    End Function

    Public Shared Function GetIntegerValue(Item As Object, NULLValue As Integer) As Integer
        If Convert.IsDBNull(Item) Then
            Return NULLValue
        End If
        Return CInt(Item)
    End Function


    Public Shared Function GetDoubleValue(Item As Object, NULLValue As Double) As Double
        If Convert.IsDBNull(Item) Then
            Return NULLValue
        End If
        Return CDbl(Item)
    End Function


    Public Shared Function GetDateValue(Item As Object, NULLValue As DateTime) As DateTime
        If Convert.IsDBNull(Item) Then
            Return NULLValue
        End If

        Return CDate(Item)
    End Function


    Public Shared Function GetBooleanValue(Item As Object, NULLValue As Boolean) As Boolean
        If Convert.IsDBNull(Item) Then
            Return NULLValue
        End If
        Return CBool(Item)
    End Function


    ''' <summary>
    ''' For a SqlCeException, logs the error count, then each error's index, HResult, native error
    ''' and message, then the command text if given. Any other exception is logged with the current
    ''' thread's name and its message.
    ''' </summary>
    Public Sub LogException(Ex As Exception, CmdText As String)
        Dim SqlCEEx As SqlCeException = TryCast(Ex, SqlCeException)
        If SqlCEEx IsNot Nothing Then
            AppLogger.LogMsg(LogLevel.LOG_ERROR, LogMsg.DB_SqlCompactException, SqlCEEx.Errors.Count)
            Dim SqlError As SqlCeError
            Dim ErrorIndex As Integer = 0
            For Each SqlError In SqlCEEx.Errors
                AppLogger.LogMsg(LogLevel.LOG_ERROR, LogMsg.SqlCompactErrorDetail, ErrorIndex, SqlError.HResult, SqlError.NativeError, SqlError.Message)
                ErrorIndex += 1
            Next
            If CmdText IsNot Nothing Then
                AppLogger.LogMsg(LogLevel.LOG_ERROR, LogMsg.SqlCompactCmdText, CmdText)
            End If
        Else
            AppLogger.LogMsg(LogLevel.LOG_ERROR, LogMsg.Exception, System.Threading.Thread.CurrentThread.Name, Ex.Message)
        End If
    End Sub
End Class

End Namespace
