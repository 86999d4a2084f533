Imports RenleTro.Logger

Namespace Library
    ''' <summary>
    ''' A logger that keeps what it receives, and fails on demand.
    ''' </summary>
    Public Class ListLogger
        Inherits Global.RenleTro.Logger.Logger

        ''' <summary>
        ''' Each entry is already formatted by the base class's FormatMessage, so tests can match on
        ''' its end.
        ''' </summary>
        Public Lines As New List(Of String)
        Public Fails As Boolean

        Public Sub New(ByVal Level As LogLevel)
            MyBase.New(Level)
        End Sub

        Protected Overrides Function LogMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
            ' The exception lets tests check that one logger's failure does not stop the others.
            If Fails Then Throw New IO.IOException("disk full")
            Lines.Add(FormatMessage(Timestamp, Level, Fmt, Params))
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Tests in the "AppLogger" collection run one at a time, because they add loggers to and
    ''' remove them from the same shared AppLogger.
    ''' </summary>
    <Collection("AppLogger")>
    Public Class LoggerTests
        <Fact>
        Public Sub MessageReachesEachLoggerAtOrAboveItsLevelAndFailingLoggerIsSkipped()
            Dim Failing As New ListLogger(LogLevel.ALL) With {.Fails = True}
            Dim Quiet As New ListLogger(LogLevel.Error)
            Dim Chatty As New ListLogger(LogLevel.Debug)
            AppLogger.Add(Failing)
            AppLogger.Add(Quiet)
            AppLogger.Add(Chatty)
            ' Chatty is added twice, yet it ends with two lines, not four, so a duplicate Add does
            ' not double its output.
            AppLogger.Add(Chatty)
            ' Try/Finally removes the loggers even when logging throws, so none leaks into other
            ' tests.
            Try
                ' Info reaches Chatty at Debug but stays under Quiet's Error threshold; the ERR
                ' message that follows reaches both.
                AppLogger.LogMsg(LogLevel.Info, "count {0}", 3)
                AppLogger.LogMsg(LogLevel.ERR, "bad {0}", "x")
            Finally
                ' Chatty is removed only once despite its two adds.
                AppLogger.Remove(Failing)
                AppLogger.Remove(Quiet)
                AppLogger.Remove(Chatty)
            End Try
            Assert.Equal(2, Chatty.Lines.Count)
            Assert.EndsWith("count 3", Chatty.Lines(0))
            Assert.Equal(1, Quiet.Lines.Count)
            Assert.EndsWith("bad x", Quiet.Lines(0))
        End Sub

        <Fact>
        Public Sub FileLoggerAppendsTimestampedLinesCreatingItsFolder()
            ' The logs folder sits under a new GUID folder that does not exist yet, so the logger
            ' has to create both.
            Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"), "logs")
            ' At Notify, the Info message below is dropped and the Warning and Fatal ones are
            ' written, which gives the two lines checked.
            Dim FileLog As New FileLogger(LogLevel.Notify, Folder, "debug.txt")
            AppLogger.Add(FileLog)
            Try
                AppLogger.LogMsg(LogLevel.Info, "not written")
                AppLogger.LogMsg(LogLevel.Warning, "reader {0} lost", "R1")
                ' With an empty format, the exception's message still reaches the line.
                AppLogger.LogMsg(LogLevel.Fatal, "", New InvalidOperationException("boom"))
            Finally
                AppLogger.Remove(FileLog)
            End Try
            Dim Lines() As String = IO.File.ReadAllLines(IO.Path.Combine(Folder, "debug.txt"))
            Assert.Equal(2, Lines.Length)
            ' The line is a millisecond timestamp, the level name padded with spaces, and then the
            ' formatted text.
            Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3} Warning +reader R1 lost$", Lines(0))
            Assert.Contains("boom", Lines(1))
        End Sub

        <Fact>
        Public Sub LogMsgUncondBypassesTheLevel()
            Dim Quiet As New ListLogger(LogLevel.Fatal)
            AppLogger.Add(Quiet)
            Try
                ' Debug is below Quiet's Fatal threshold, yet the line is still written once.
                AppLogger.LogMsgUncond(LogLevel.Debug, "always")
            Finally
                AppLogger.Remove(Quiet)
            End Try
            Assert.Single(Quiet.Lines)
        End Sub
    End Class
End Namespace
