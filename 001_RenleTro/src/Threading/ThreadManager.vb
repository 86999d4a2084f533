Imports System.Threading

Namespace Threading

    ''' <summary>
    ''' Runs ThreadMain on a thread of its own. The thread is a background thread, so it never keeps
    ''' the process alive; ThreadMain is expected to poll ShutdownEvent and return once it is set.
    ''' </summary>
    Public MustInherit Class ThreadManager
        Private mThread As Thread
        Private mShutdownEvent As New ManualResetEvent(False)

        ''' <summary>
        ''' The thread's name.
        ''' </summary>
        Public Overridable ReadOnly Property Name() As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        ''' <summary>
        ''' Set by ShutdownWithWait and left set.
        ''' </summary>
        Protected ReadOnly Property ShutdownEvent() As ManualResetEvent
            Get
                Return mShutdownEvent
            End Get
        End Property

        Public Sub Start()
            mThread = New Thread(AddressOf ThreadMain)
            mThread.Name = Name
            mThread.IsBackground = True
            mThread.Start()
        End Sub

        ''' <summary>
        ''' Sets ShutdownEvent and waits up to Timeout_ms for ThreadMain to return. True when it has
        ''' returned (or was never started); False when it is still running, and then it goes on.
        ''' </summary>
        Public Function ShutdownWithWait(ByVal Timeout_ms As Integer) As Boolean
            mShutdownEvent.Set()
            If mThread Is Nothing Then Return True
            Return mThread.Join(Timeout_ms)
        End Function

        Protected MustOverride Sub ThreadMain()

    End Class

End Namespace
