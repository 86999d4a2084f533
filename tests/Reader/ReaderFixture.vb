Imports System.Net.Sockets

Namespace Reader
    ''' <summary>
    ''' Runs the reader stand-in on 127.0.0.1:5084, where the program's screens look for the
    ''' handheld's reader, over a tag file of the test's own.
    ''' </summary>
    Public Class ReaderFixture
        Implements IDisposable

        Public ReadOnly TagFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
        Private mReader As Process

        Public Sub New()
            SetTags()
            Start()
        End Sub

        ''' <summary>
        ''' Replaces the tags in the reader's field: one line each, "antenna rssi epc [kill=...]".
        ''' </summary>
        Public Sub SetTags(ByVal ParamArray Lines() As String)
            IO.File.WriteAllLines(TagFile, Lines)
        End Sub

        Public Function Tags() As String()
            Return IO.File.ReadAllLines(TagFile).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#")).ToArray()
        End Function

        Public Sub Start()
            Dim Exe As String = IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ReaderFixture).Assembly.Location), "../../../../stubs/LLRPReader/bin/Debug/net48/LLRPReader.exe"))
            Dim Info As New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}""", Exe, TagFile))
            Info.UseShellExecute = False
            Info.RedirectStandardOutput = True
            mReader = Process.Start(Info)
            mReader.StandardOutput.ReadLine() ' "LLRP reader listening on ..."
        End Sub

        Public Sub [Stop]()
            mReader.Kill()
            mReader.WaitForExit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
            IO.File.Delete(TagFile)
        End Sub
    End Class

    ''' <summary>
    ''' Tests that use the reader on its fixed port run one at a time.
    ''' </summary>
    <CollectionDefinition("Reader")>
    Public Class ReaderCollection
        Implements ICollectionFixture(Of ReaderFixture)
    End Class
End Namespace
