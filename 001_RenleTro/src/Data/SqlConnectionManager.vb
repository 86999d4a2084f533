' Keeps one SqlConnection for derived classes and offers helpers that run commands on it, turn
' .NET values into SQL parameters or literal SQL text, and read reader fields back with a fallback
' for database NULL. OpenDatabase must succeed before any Execute method is called, because those
' methods use mSqlConnection directly. A failed open only logs and leaves the field Nothing.
' ExecuteNonQuery and ExecuteSingleItemQuery serialize on mLockObject, and ExecuteCountQuery works
' through ExecuteSingleItemQuery. In those paths errors go to LogException, which writes to
' AppLogger at FATAL level, and the caller gets a default value instead of an exception.
Imports RenleTro.Logger
Imports RenleTro.General
Imports System.Data.SqlClient


Namespace Data
	Public MustInherit Class SqlConnectionManager
		''' <summary>
		''' The T is not a format specifier, so it appears literally between date and time, and fff
		''' gives millisecond precision; the DateTime AsValueString overload uses this format by
		''' default.
		''' </summary>
		Public Const FULL_DATETIME_FORMAT As String = "yyyy-MM-ddTHH:mm:ss.fff"
		Public Const FULL_TIMESPAN_FORMAT As String = "HH\:mm\:ss\.fffffff"
		''' <summary>
		''' Serializes ExecuteNonQuery and ExecuteSingleItemQuery so that only one of them runs a
		''' command on this instance's connection at a time.
		''' </summary>
		Protected mLockObject As New Object
		''' <summary>
		''' Stays Nothing until OpenDatabase succeeds, and is reset to Nothing by CloseDatabase or
		''' by a failed open.
		''' </summary>
		Protected mSqlConnection As SqlConnection

        'Is the database connection good?
		Public ReadOnly Property IsOpen() As Boolean
			Get
				' Any state other than Open, such as Closed or Broken, counts as not usable.
				If mSqlConnection Is Nothing OrElse mSqlConnection.State <> ConnectionState.Open Then
					Return False
				End If
				Return True
			End Get
		End Property

        'Open the database connection
		Public Sub OpenDatabase(ByVal ConnectionString As String, Optional ByVal ConnectionTimeout As Integer = 5)
			' Any earlier connection is closed first, so reopening with a new string does not
			' leave the old one open.
			If Not mSqlConnection Is Nothing Then
				mSqlConnection.Close()
				mSqlConnection = Nothing
			End If

			' Misc.SetSqlConnectTimeout merges the timeout into the connection string before the
			' connection is built.
			ConnectionString = Misc.SetSqlConnectTimeout(ConnectionString, ConnectionTimeout)

			Try
				mSqlConnection = New SqlConnection(ConnectionString)
				mSqlConnection.Open()
			Catch ex As Exception
				' The failure is swallowed, so callers must check IsOpen afterwards. CmdText is
				' Nothing here, so no command line is logged.
				mSqlConnection = Nothing
				LogException(ex, Nothing)
			End Try
		End Sub

		'Close the database connection
		Public Sub CloseDatabase()
			If Not mSqlConnection Is Nothing Then
				mSqlConnection.Close()
				mSqlConnection = Nothing
			End If
		End Sub

		'Execute a query
		Public Function ExecuteQuery(ByVal CmdText As String) As SqlDataReader
			Dim sc As SqlCommand

			' The caller owns the returned reader and must close it. While it is open, other
			' commands on the same connection fail unless the connection string enables multiple
			' active result sets.
			sc = mSqlConnection.CreateCommand
			sc.CommandText = CmdText
			Return sc.ExecuteReader
		End Function

		'Execute a non-query statement
		Public Function ExecuteNonQuery(ByVal CmdText As String) As Integer
			' Stays 0 when the command throws, so a failure looks the same as a statement that
			' affected no rows.
			Dim rval As Integer = 0

			SyncLock mLockObject
				Dim Retry As Boolean = True

				Do
					Retry = False
					Try
						Dim sc As SqlCommand = mSqlConnection.CreateCommand
						sc.CommandText = CmdText
						' This is the affected-row count for INSERT, UPDATE and DELETE, and -1 for
						' other statements.
						rval = sc.ExecuteNonQuery
					Catch ex As SqlException
						LogException(ex, CmdText)
					Catch ex As Exception
						LogException(ex, CmdText)
					End Try
				Loop While Retry
			End SyncLock
			Return rval
		End Function

		'Execute a non-query statement
		Public Function ExecuteNonQuery(ByVal SqlCmd As SqlCommand, ByVal CmdText As String) As Integer
			Dim rval As Integer = 0

			SyncLock mLockObject
				Dim Retry As Boolean = True

				Do
					Retry = False
					Try
						' Overwrites any CommandText already set on SqlCmd.
						SqlCmd.CommandText = CmdText
						rval = SqlCmd.ExecuteNonQuery
					Catch ex As SqlException
						LogException(ex, CmdText)
					Catch ex As Exception
						LogException(ex, CmdText)
					End Try
				Loop While Retry
			End SyncLock
			Return rval
		End Function

		'Execute a query statement that returns a single item.
		Public Function ExecuteSingleItemQuery(ByVal CmdText As String) As Object
			' Stays Nothing when there is no row or an exception was logged. A database NULL in
			' the first column comes back as DBNull.Value, not Nothing.
			Dim rval As Object = Nothing

			SyncLock mLockObject
				Try
					Dim sc As SqlCommand
					sc = mSqlConnection.CreateCommand
					sc.CommandText = CmdText
					Dim sdr As SqlDataReader
					sdr = sc.ExecuteReader
					Try
						' Reads only the first column of the first row and ignores the rest.
						If sdr.Read Then
                            Try
                                rval = sdr.Item(0)
                            Catch ex As Exception
                                rval = Nothing
                                LogException(ex, CmdText)
                            End Try
						End If
					Catch ex As Exception
						LogException(ex, CmdText)
					Finally
						' Closing the reader in Finally frees the connection for the next command
						' even when reading fails.
						sdr.Close()
					End Try
				Catch ex As Exception
					LogException(ex, CmdText)
				End Try
			End SyncLock
			Return rval
		End Function

		'Execute a query statement that returns an integer value.
		Public Function ExecuteCountQuery(ByVal CmdText As String) As Integer
			' Result codes: the value on success, -1 only if the call below throws, -2 when the
			' value will not convert to Integer, and -3 when there was no value.
			Dim rval As Integer = -1

			Try
				Dim ResVal As Object = ExecuteSingleItemQuery(CmdText)
				If ResVal Is Nothing = False Then
					Try
						' CType on an Object uses VB conversion, so a Long of 42 from a bigint
						' column gives 42, and a numeric string also converts. DBNull or a value
						' out of range throws, which yields -2.
						rval = CType(ResVal, Integer)
					Catch ex As Exception
						rval = -2
					End Try
				Else
					rval = -3
				End If
			Catch ex As Exception
				LogException(ex, CmdText)
			End Try
			Return rval
		End Function

		''' <summary>
		''' Cuts strings longer than MaxLength, so with MaxLength 5, "abcdefg" is sent as "abcde".
		''' Nothing becomes DBNull.Value when AllowNulls is True and an empty string otherwise.
		''' </summary>
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal StrVal As String, ByVal MaxLength As Integer, ByVal AllowNulls As Boolean) As SqlParameter
			Dim rval As New SqlParameter

			rval.ParameterName = ParamName
			rval.Value = StrVal

			If StrVal Is Nothing = False Then
				If StrVal.Length > MaxLength Then
					rval.Value = StrVal.Substring(0, MaxLength)
				End If
			Else
                If AllowNulls = True Then
                    rval.Value = DBNull.Value
                Else
                    rval.Value = String.Empty
                End If
			End If

			Return rval
		End Function

		''' <summary>
		''' Typed as SqlDbType.Char. vbNullChar marks no value and maps to DBNull.Value or an empty
		''' string, as in the String overload.
		''' </summary>
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal CharVal As Char, ByVal AllowNulls As Boolean) As SqlParameter
			Dim rval As New SqlParameter(ParamName, SqlDbType.Char)

			rval.Value = CharVal

			If CharVal = vbNullChar Then
                If AllowNulls = True Then
                    rval.Value = DBNull.Value
                Else
                    rval.Value = String.Empty
                End If
			End If

			Return rval
		End Function

		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal BoolVal As Boolean) As SqlParameter
			Return New SqlParameter(ParamName, BoolVal)
		End Function

		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal IntVal As Integer) As SqlParameter
			Return New SqlParameter(ParamName, IntVal)
		End Function

		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal DblVal As Double) As SqlParameter
			Return New SqlParameter(ParamName, DblVal)
		End Function

		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal LongVal As Long) As SqlParameter
			Return New SqlParameter(ParamName, LongVal)
		End Function

		''' <summary>
		''' The value is sent as its decimal text, and SQL Server converts it to the column type.
		''' </summary>
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal UShortVal As UShort) As SqlParameter
			Return New SqlParameter(ParamName, UShortVal.ToString)
		End Function

		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal UIntVal As UInteger) As SqlParameter
			Return New SqlParameter(ParamName, UIntVal.ToString)
		End Function

		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal ULongVal As ULong) As SqlParameter
			Return New SqlParameter(ParamName, ULongVal.ToString)
		End Function

		''' <summary>
		''' With AllowNull, DateTime.MinValue stands for no date and is sent as DBNull.Value.
		''' Otherwise every value passes through unchanged.
		''' </summary>
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal DateTimeVal As DateTime, Optional ByVal AllowNull As Boolean = False) As SqlParameter
			If AllowNull Then
                If DateTimeVal.CompareTo(DateTime.MinValue) = 0 Then
					Return New SqlParameter(ParamName, DBNull.Value)
				End If
			End If
			Return New SqlParameter(ParamName, DateTimeVal)
		End Function

		''' <summary>
		''' With AllowNull, TimeSpan.MinValue is treated as no value and becomes DBNull.Value.
		''' </summary>
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal TimeSpanVal As TimeSpan, Optional ByVal AllowNull As Boolean = False) As SqlParameter
			If AllowNull Then
                If TimeSpanVal.CompareTo(TimeSpan.MinValue) = 0 Then
					Return New SqlParameter(ParamName, DBNull.Value)
				End If
			End If
			Return New SqlParameter(ParamName, TimeSpanVal)
		End Function

		''' <summary>
		''' Builds literal SQL text. Truncation happens before quotes are doubled, so O'Brien
		''' becomes 'O''Brien', and the quoted text can run longer than MaxLength. With AllowNulls
		''' False, Nothing yields the empty string literal ''.
		''' </summary>
		Public Shared Function AsValueString(ByVal StrVal As String, ByVal MaxLength As Integer, ByVal AllowNulls As Boolean) As String
			Dim rval As String = String.Empty
			If StrVal Is Nothing = False Then
				If StrVal.Length > MaxLength Then
					StrVal = StrVal.Substring(0, MaxLength)
				End If
				rval = "'" & StrVal.Replace("'", "''") & "'"
			Else
                If AllowNulls = True Then
                    rval = NullKeyword
                Else
                    rval = "''"
                End If
			End If
			Return rval
		End Function

		Public Shared Function AsValueString(ByVal CharVal As Char, ByVal AllowNulls As Boolean) As String
			Dim rval As String = String.Empty
            ' A single quote character comes out as four quotes, '''', which SQL reads as one
            ' quote inside a literal.
            If CharVal <> vbNullChar Then
                rval = "'" & CStr(CharVal).Replace("'", "''") & "'"
            Else
                If AllowNulls = True Then
                    rval = NullKeyword
                Else
                    rval = "''"
                End If
            End If
			Return rval
		End Function

		Public Shared Function AsValueString(ByVal BoolVal As Boolean) As String
			' Booleans become bit literals.
			Return If(BoolVal, "1", "0")
		End Function

		Public Shared Function AsValueString(ByVal IntVal As Integer) As String
			Return IntVal.ToString
		End Function

		Public Shared Function AsValueString(ByVal DblVal As Double) As String
			' InvariantCulture keeps a dot as the decimal separator, so 1.5 stays 1.5 even where
			' the current culture writes 1,5.
			Return DblVal.ToString(Globalization.CultureInfo.InvariantCulture)
		End Function

		Public Shared Function AsValueString(ByVal LongVal As Long) As String
			Return LongVal.ToString
		End Function

		Public Shared Function AsValueString(ByVal UShortVal As UShort) As String
			Return UShortVal.ToString
		End Function

		Public Shared Function AsValueString(ByVal UIntVal As UInteger) As String
			Return UIntVal.ToString
		End Function

		Public Shared Function AsValueString(ByVal ULongVal As ULong) As String
			Return ULongVal.ToString
		End Function

		''' <summary>
		''' With AllowNull, DateTime.MinValue becomes NullKeyword. Any other value is quoted in
		''' DateFmt, FULL_DATETIME_FORMAT by default.
		''' </summary>
		Public Shared Function AsValueString(ByVal DateTimeVal As DateTime, Optional ByVal DateFmt As String = FULL_DATETIME_FORMAT, Optional ByVal AllowNull As Boolean = False) As String
			If AllowNull Then
                If DateTime.Compare(DateTimeVal, DateTime.MinValue) = 0 Then
					Return NullKeyword
				End If
			End If
			Return "'" & DateTimeVal.ToString(DateFmt) & "'"
		End Function

		''' <summary>
		''' Reader-side helpers such as this one return NULLValue for DBNull and otherwise convert
		''' with CType, so a value that cannot convert throws instead of falling back.
		''' </summary>
		Public Shared Function GetStringValue(ByVal Item As Object, ByVal NULLValue As String, Optional ByVal TrimValue As Boolean = False) As String
			If Convert.IsDBNull(Item) Then
				Return NULLValue
			Else
				If TrimValue Then
					' Trimming is opt-in, for example for fixed-width char columns padded with
					' spaces.
					Return CType(Item, String).Trim
				Else
					Return CType(Item, String)
				End If
			End If
		End Function

		Public Shared Function GetIntegerValue(ByVal Item As Object, ByVal NULLValue As Integer) As Integer
			If Convert.IsDBNull(Item) Then
				Return NULLValue
			Else
				Return CType(Item, Integer)
			End If
		End Function

		Public Shared Function GetDoubleValue(ByVal Item As Object, ByVal NULLValue As Double) As Double
			If Convert.IsDBNull(Item) Then
				Return NULLValue
			Else
				Return CType(Item, Double)
			End If
		End Function

		Public Shared Function GetDecimalValue(ByVal Item As Object, ByVal NULLValue As Decimal) As Decimal
			If Convert.IsDBNull(Item) Then
				Return NULLValue
			Else
				Return CType(Item, Decimal)
			End If
		End Function

		Public Shared Function GetDateValue(ByVal Item As Object, ByVal NULLValue As DateTime) As DateTime
			If Convert.IsDBNull(Item) Then
				Return NULLValue
			Else
				Return CType(Item, DateTime)
			End If
		End Function

		Public Shared Function GetTimeSpanValue(ByVal Item As Object, ByVal NULLValue As TimeSpan) As TimeSpan
			If Convert.IsDBNull(Item) Then
				Return NULLValue
			Else
				Return CType(Item, TimeSpan)
			End If
		End Function

		Public Shared Function GetBooleanValue(ByVal Item As Object, ByVal NULLValue As Boolean) As Boolean
			If Convert.IsDBNull(Item) Then
				Return NULLValue
			Else
				Return CType(Item, Boolean)
			End If
		End Function

		''' <summary>
		''' For a SqlException, logs the error count, then each entry of e.Errors with its index,
		''' state, number and message, then CmdText when present. Any other exception logs the
		''' current thread's name instead.
		''' </summary>
		Public Sub LogException(ByVal Ex As Exception, ByVal CmdText As String)
			Dim e As SqlException
			e = TryCast(Ex, SqlException)
			If e Is Nothing = False Then
				AppLogger.LogMsg(LogLevel.FATAL, "SqlException Errors Count = {0}", e.Errors.Count)
				Dim i As Integer = 0

				For Each SqlErr As SqlError In e.Errors
					AppLogger.LogMsg(LogLevel.FATAL, "Index #{0}  State = {1}  Number = {2}  Message = {3}", i, SqlErr.State, SqlErr.Number, SqlErr.Message)
					i += 1
				Next

				If CmdText Is Nothing = False Then
					AppLogger.LogMsg(LogLevel.FATAL, "CommandText = {0}", CmdText)
				End If
			Else
				AppLogger.LogMsg(LogLevel.FATAL, "Unhandled exception on thread {0}", System.Threading.Thread.CurrentThread.Name, Ex)
			End If
		End Sub

	End Class
End Namespace
