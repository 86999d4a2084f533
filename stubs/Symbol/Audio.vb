' Stand-in for the handheld's audio API (Symbol.Audio), which can't be had here. The speaker is
' standard output: each sound played writes one line, the time and the wave file.
Namespace Symbol.Audio

    Public Enum AudioType
        SPEAKER
    End Enum

    Public Class Device
        Private mName As String

        ''' <summary>
        ''' Every device is standard output, so only the name is kept for the lines written.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal FriendlyName As String, ByVal Type As AudioType)
            mName = Name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property
    End Class

    Public Class Controller
        Implements IDisposable

        Private mDevice As Device

        Public Sub New(ByVal Device As Device)
            mDevice = Device
        End Sub

        ''' <summary>
        ''' Plays the wave file: writes "HH:mm:ss.fff play {device} {file}" to standard output.
        ''' </summary>
        Public Sub PlayWaveFile(ByVal FileName As String)
            Console.Out.WriteLine("{0:HH:mm:ss.fff} play {1} {2}", DateTime.Now, mDevice.Name, FileName)
            Console.Out.Flush()
        End Sub

        ''' <summary>
        ''' Standard output stays the process's own; nothing is held to release.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
