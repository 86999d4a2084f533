' Stand-in for the handheld's RFID API (Symbol.RFID3), which can't be had here: the reader, which
' it reaches by LLRP at host and port through RenleTro's LLRPComm.
Namespace Symbol.RFID3

    ''' <summary>
    ''' Raised when the reader does not answer or refuses a request.
    ''' </summary>
    Public Class OperationFailureException
        Inherits Exception

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class RFIDReader
        Implements IDisposable

        Private mHostName As String
        Private mPort As UInteger
        Private mTimeout As UInteger
        Private mComm As LLRPComm
        Private mEvents As New Events
        Private mActions As Actions

        ''' <summary>
        ''' TimeoutMilliseconds is how long a request waits for the reader's answer; 0 keeps
        ''' LLRPComm's own.
        ''' </summary>
        Public Sub New(ByVal HostName As String, ByVal Port As UInteger, ByVal TimeoutMilliseconds As UInteger)
            mHostName = HostName
            mPort = Port
            mTimeout = TimeoutMilliseconds
            mActions = New Actions(Me)
        End Sub

        ''' <summary>
        ''' Raises OperationFailureException when no reader answers at host and port.
        ''' </summary>
        Public Sub Connect()
            Dim Comm As New LLRPComm
            If mTimeout > 0 Then Comm.Timeout_ms = CInt(mTimeout)
            If Not Comm.ConnectAndWait(mHostName, CInt(mPort)) Then
                Throw New OperationFailureException(String.Format("No reader answers at {0}:{1}", mHostName, mPort))
            End If
            AddHandler Comm.OnRoAccessReportReceived, AddressOf mActions.TagLocationing.ReportReceived
            mComm = Comm
        End Sub

        Public Sub Disconnect()
            mActions.TagLocationing.Stop()
            RemoveHandler mComm.OnRoAccessReportReceived, AddressOf mActions.TagLocationing.ReportReceived
            mComm.Disconnect()
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mComm IsNot Nothing AndAlso mComm.IsConnected
            End Get
        End Property

        Public ReadOnly Property Events As Events
            Get
                Return mEvents
            End Get
        End Property

        Public ReadOnly Property Actions As Actions
            Get
                Return mActions
            End Get
        End Property

        Friend ReadOnly Property Comm As LLRPComm
            Get
                Return mComm
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If IsConnected Then Disconnect()
        End Sub
    End Class

End Namespace
