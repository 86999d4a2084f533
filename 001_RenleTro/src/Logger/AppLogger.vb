' Sends each log message to every Logger in a shared, lock-guarded list. The list starts with one
' DebugLogger accepting every level, and callers can add or remove loggers at runtime.
Namespace Logger

	Public NotInheritable Class AppLogger
		Private Shared LoggerList As New List(Of Logger)

		Shared Sub New()
			LoggerList.Add(New DebugLogger(LogLevel.ALL))
		End Sub

		Public Shared Sub Clear()
			SyncLock LoggerList
				LoggerList.Clear()
			End SyncLock
		End Sub

		Public Shared Sub Add(ByVal Logger As Logger)
			SyncLock LoggerList
				' A duplicate add is ignored, so each logger receives each message once.
				If LoggerList.Contains(Logger) = False Then
                    LoggerList.Add(Logger)
				End If
			End SyncLock
		End Sub

		Public Shared Sub Remove(ByVal Logger As Logger)
			SyncLock LoggerList
				If LoggerList.Contains(Logger) Then
                    LoggerList.Remove(Logger)
				End If
			End SyncLock
		End Sub

		Public Shared Sub LogMsg(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
			SyncLock LoggerList
				For Each l As Logger In LoggerList
					' A failing logger is skipped so the rest still get the message. LogMsgUncond
					' has no such catch and stops at the first exception.
					Try
						l.LogMsg(Level, Fmt, Params)
					Catch ex As Exception
					End Try
				Next
			End SyncLock
		End Sub

		Public Shared Sub LogMsgUncond(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
			SyncLock LoggerList
				For Each l As Logger In LoggerList
					l.LogMsgUncond(Level, Fmt, Params)
				Next
			End SyncLock
		End Sub

    End Class

	Public Class DebugLogger
		Inherits Logger

		Public Sub New()

        End Sub

		Public Sub New(ByVal LogLevel As LogLevel)
			MyBase.New(LogLevel)
		End Sub

		Protected Friend Overrides Function LogMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
			Try
				' Writes to the debug output listeners. The method returns False only when
				' formatting or writing throws.
				System.Diagnostics.Debug.WriteLine(FormatMessage(Timestamp, Level, Fmt, Params))
				Return True
			Catch ex As Exception
			End Try
			Return False
		End Function

	End Class

End Namespace
