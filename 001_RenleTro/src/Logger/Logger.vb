Namespace Logger

    ''' <summary>
    ''' Message levels, ordered from ALL (everything) up to Fatal. Several names share one value
    ''' where the callers use more than one spelling for the same level.
    ''' </summary>
    Public Enum LogLevel As Integer
        ALL = 0
        Debug = 1
        Info = 2
        Information = Info
        Status = 3
        Notify = 4
        Warning = 5
        [Error] = 6
        ERR = [Error]
        LOG_ERROR = [Error]
        Critical = 7
        Fatal = 8
    End Enum

    ''' <summary>
    ''' Base of every logger that AppLogger hands messages to.
    ''' </summary>
    Public MustInherit Class Logger
        Private mLevel As LogLevel = LogLevel.ALL

        Public Sub New()
        End Sub

        Public Sub New(ByVal Level As LogLevel)
            mLevel = Level
        End Sub

        ''' <summary>
        ''' Hands the message to LogMessage, with the current time, when it is at or above Level.
        ''' </summary>
        Public Function LogMsg(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
            If Level < mLevel Then Return False
            Return LogMessage(DateTime.Now, Level, Fmt, Params)
        End Function

        ''' <summary>
        ''' Hands the message to LogMessage whatever its level.
        ''' </summary>
        Public Function LogMsgUncond(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
            Return LogMessage(DateTime.Now, Level, Fmt, Params)
        End Function

        ''' <summary>
        ''' One line: the time, the level and the message formatted with its arguments. Arguments
        ''' that the format does not name are appended, so an exception passed with "" still shows.
        ''' </summary>
        Public Shared Function FormatMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As String
            Dim Text As String = If(Fmt, String.Empty)
            If Params IsNot Nothing AndAlso Params.Length > 0 Then
                Try
                    Text = String.Format(Text, Params)
                Catch ex As FormatException
                End Try
                Dim Used As Integer = 0
                For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(If(Fmt, String.Empty), "(?<!\{)\{(\d+)")
                    Used = Math.Max(Used, CInt(m.Groups(1).Value) + 1)
                Next
                For i As Integer = Used To Params.Length - 1
                    Text &= " " & Convert.ToString(Params(i))
                Next
            End If
            Return String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1,-8} {2}", Timestamp, Level, Text.Trim())
        End Function

        Protected Friend MustOverride Function LogMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
    End Class

    ''' <summary>
    ''' Appends one formatted line per message to a file, creating its folder when needed.
    ''' </summary>
    Public Class FileLogger
        Inherits Logger

        Private mFilePath As String

        Public Sub New(ByVal Level As LogLevel, ByVal Directory As String, ByVal FileName As String)
            MyBase.New(Level)
            mFilePath = IO.Path.Combine(Directory, FileName)
        End Sub

        Protected Friend Overrides Function LogMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
            Dim Line As String = FormatMessage(Timestamp, Level, Fmt, Params)
            SyncLock Me
                Dim Folder As String = IO.Path.GetDirectoryName(mFilePath)
                If Folder <> String.Empty Then IO.Directory.CreateDirectory(Folder)
                IO.File.AppendAllText(mFilePath, Line & Environment.NewLine)
            End SyncLock
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Format strings that the library logs with.
    ''' </summary>
    Public NotInheritable Class LogMsg
        Public Const DB_SqlCompactException As String = "SqlCeException Errors Count = {0}"
        Public Const SqlCompactErrorDetail As String = "Index #{0}  HResult = {1}  NativeError = {2}  Message = {3}"
        Public Const SqlCompactCmdText As String = "CommandText = {0}"
        Public Const Exception As String = "Unhandled exception on thread {0}: {1}"
    End Class

End Namespace
