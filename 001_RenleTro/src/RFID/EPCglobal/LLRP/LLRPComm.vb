Imports System.Net.Sockets
Imports System.Threading
Imports RenleTro.Logger

Namespace RFID.EPCglobal.LLRP

    ''' <summary>
    ''' An LLRP 1.0.1 client connection to one reader, over TCP or a serial port's stream. A
    ''' background thread receives: it matches responses to requests by message ID, answers
    ''' KEEPALIVE with KEEPALIVE_ACK, and raises the events below on itself, so handlers must not
    ''' wait for a response.
    ''' </summary>
    Public Class LLRPComm
        ''' <summary>
        ''' ConnectAndWait uses this port when no Port is passed and Address carries no ":port"
        ''' suffix.
        ''' </summary>
        Public Const DEFAULT_PORT As Integer = 5084

        ''' <summary>
        ''' All three events are raised on the receive thread, each before the next frame is read.
        ''' </summary>
        Public Event OnRoAccessReportReceived(ByVal sender As LLRPComm, ByVal ROAccessReport As RO_ACCESS_REPORT)
        Public Event OnReaderEventNotification(ByVal sender As LLRPComm, ByVal ReaderEventNtfData As ReaderEventNotificationData)
        Public Event OnKeepAlive(ByVal sender As LLRPComm)

        ''' <summary>
        ''' Each instance is one waiting SendMessage call. Dispatch stores the response and then
        ''' sets Done. ReleasePending sets Done and leaves Response as Nothing, which SendMessage
        ''' turns into False.
        ''' </summary>
        Private Class PendingRequest
            Public Done As New ManualResetEvent(False)
            Public Response As Message
        End Class

        ''' <summary>
        ''' mLock guards mStream, mConnected, the connect status reset and mPending. mSendLock only
        ''' serialises writes, so that two threads' frames never interleave on the stream. Send
        ''' takes mSendLock alone.
        ''' </summary>
        Private mLock As New Object
        Private mSendLock As New Object
        Private mClient As TcpClient
        Private mSerialPort As IO.Ports.SerialPort
        Private mStream As IO.Stream
        Private mConnected As Boolean
        Private mConnectEvent As New ManualResetEvent(False)
        ''' <summary>
        ''' Dispatch writes this before it sets mConnectEvent, and Start reads it after waking.
        ''' </summary>
        Private mConnectStatus As ConnectionAttemptStatusType
        ''' <summary>
        ''' Entries are keyed by MessageID. They exist only while SendMessage waits, and its Finally
        ''' removes them.
        ''' </summary>
        Private mPending As New Dictionary(Of UInt32, PendingRequest)
        Private mNextMessageID As Integer = 0

        ''' <summary>
        ''' How long a request waits for its response, and a connect for the reader's greeting.
        ''' </summary>
        Public Property Timeout_ms As Integer = 5000

        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return mConnected
            End Get
        End Property

#Region " Connection "

        ''' <summary>
        ''' Connects over TCP to Address (a host name or IP, optionally "host:port") and waits for
        ''' the reader's READER_EVENT_NOTIFICATION with a successful ConnectionAttemptEvent.
        ''' </summary>
        Public Function ConnectAndWait(ByVal Address As String, Optional ByVal Port As Integer = DEFAULT_PORT) As Boolean
            ' Host starts as the whole Address, so the failure log names something even when
            ' parsing fails.
            Dim Host As String = Address
            ' Closes any earlier link first, sending CLOSE_CONNECTION if it was still connected.
            Disconnect()
            Try
                ' The suffix is split off only when there is exactly one colon and it is not
                ' first. "host:5085" gives Host "host" and Port 5085. An IPv6 address has several
                ' colons, so it is used whole together with Port. A non-numeric suffix throws
                ' FormatException, which the Catch turns into False.
                Dim Colon As Integer = Address.LastIndexOf(":"c)
                If Colon > 0 AndAlso Address.IndexOf(":"c) = Colon Then
                    Host = Address.Substring(0, Colon)
                    Port = Integer.Parse(Address.Substring(Colon + 1))
                End If
                mClient = New TcpClient()
                mClient.Connect(Host, Port)
                ' LLRP messages are small, so Nagle's delay is turned off and each request goes
                ' out at once.
                mClient.NoDelay = True
                Return Start(mClient.GetStream())
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "LLRPComm: connect to {0}:{1} failed ""{2}""", Host, Port, ex.Message)
                ' Releases a client that was created before Connect, parsing or Start failed.
                CloseTransport()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The same as ConnectAndWait, over a serial port's stream.
        ''' </summary>
        Public Function ConnectSerialAndWait(ByVal PortName As String, ByVal BaudRate As Integer) As Boolean
            Disconnect()
            Try
                mSerialPort = New IO.Ports.SerialPort(PortName, BaudRate)
                mSerialPort.Open()
                Return Start(mSerialPort.BaseStream)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "LLRPComm: open of {0} failed ""{1}""", PortName, ex.Message)
                CloseTransport()
                Return False
            End Try
        End Function

        Private Function Start(ByVal Stream As IO.Stream) As Boolean
            ' The state is set before the receive thread starts, so the thread's Finally can
            ' recognise this stream as current. Resetting the event keeps a signal left from an
            ' earlier link from passing the wait below.
            SyncLock mLock
                mStream = Stream
                mConnected = True
                mConnectStatus = ConnectionAttemptStatusType.Failed_Reason_Other_Than_A_Connection_Already_Exists
                mConnectEvent.Reset()
            End SyncLock

            ' As a background thread it does not keep the process alive after the application's
            ' other threads end.
            Dim Receiver As New Thread(AddressOf ReceiveLoop)
            Receiver.IsBackground = True
            Receiver.Name = "LLRP receive"
            ' The stream is passed as the thread's own state, so the loop keeps reading it even
            ' after CloseTransport clears mStream.
            Receiver.Start(Stream)

            ' Success needs all three: the greeting arrived within Timeout_ms, the link did not
            ' drop meanwhile (ReceiveLoop's Finally sets the event but clears mConnected), and the
            ' reader reported Success.
            If mConnectEvent.WaitOne(Timeout_ms, False) AndAlso mConnected AndAlso mConnectStatus = ConnectionAttemptStatusType.Success Then
                Return True
            End If
            AppLogger.LogMsg(LogLevel.Error, "LLRPComm: reader refused the connection ""{0}""", mConnectStatus)
            CloseTransport()
            Return False
        End Function

        ''' <summary>
        ''' Sends CLOSE_CONNECTION (when connected), then closes the link.
        ''' </summary>
        Public Sub Disconnect()
            ' The CLOSE_CONNECTION answer is awaited for up to Timeout_ms, but its result is
            ' ignored. The transport is closed either way.
            If mConnected Then
                Dim Response As Message = Nothing
                Dim ErrorMessage As ERROR_MESSAGE = Nothing
                ' Asking for a plain Message accepts a reply of any message class.
                SendMessage(Of Message)(New Message(MessageType.CLOSE_CONNECTION), Response, ErrorMessage)
            End If
            CloseTransport()
        End Sub

        Private Sub CloseTransport()
            SyncLock mLock
                ' Clearing mStream makes ReceiveLoop's Finally see a different stream and leave
                ' the state alone. Closing the client or port makes its blocked Read fail or
                ' return 0, which ends the loop.
                mConnected = False
                If mClient IsNot Nothing Then mClient.Close()
                If mSerialPort IsNot Nothing Then mSerialPort.Close()
                mClient = Nothing
                mSerialPort = Nothing
                mStream = Nothing
                ' Waiting requests wake with no response and return False. Their entries are
                ' removed by SendMessage, not here.
                ReleasePending()
            End SyncLock
        End Sub

#End Region

#Region " Receiving "

        Private Sub ReceiveLoop(ByVal State As Object)
            Dim Stream As IO.Stream = DirectCast(State, IO.Stream)
            Try
                Do
                    ' The loop ends when the stream ends (Nothing). It also ends on any exception,
                    ' including a bad header length, because the framing can no longer be trusted
                    ' after that.
                    Dim Frame As Byte() = ReadFrame(Stream)
                    If Frame Is Nothing Then Exit Do
                    Dim Msg As Message
                    Try
                        ' The frame was already read whole by its length, so dropping a frame that
                        ' fails to decode leaves the next read at the next header.
                        Msg = Message.Decode(Frame)
                    Catch ex As IO.InvalidDataException
                        AppLogger.LogMsg(LogLevel.Warning, "LLRPComm: dropped a malformed message ""{0}""", ex.Message)
                        Continue Do
                    End Try
                    Dispatch(Msg)
                Loop
            Catch ex As Exception
                ' The link was closed or broke.
            Finally
                ' Only a link that broke by itself is marked here; CloseTransport marks its own.
                SyncLock mLock
                    If mStream Is Stream Then
                        mConnected = False
                        ReleasePending()
                        ' Setting the event wakes a Start that is still waiting, so a connect
                        ' whose link drops fails at once instead of after Timeout_ms.
                        mConnectEvent.Set()
                    End If
                End SyncLock
            End Try
        End Sub

        ''' <summary>
        ''' Wakes every request still waiting, without a response. Called with mLock held.
        ''' </summary>
        Private Sub ReleasePending()
            ' Entries are not removed here, because each SendMessage removes its own in its
            ' Finally.
            For Each Request As PendingRequest In mPending.Values
                Request.Done.Set()
            Next
        End Sub

        ''' <summary>
        ''' One whole message as framed by its header's length, or Nothing at the end of the stream.
        ''' </summary>
        Private Shared Function ReadFrame(ByVal Stream As IO.Stream) As Byte()
            Dim Header As Byte() = New Byte(9) {}
            If Not ReadFully(Stream, Header, 0, 10) Then Return Nothing
            ' Header bytes 2 to 5 hold the big-endian length of the whole message, header
            ' included. For example, 00 00 00 2A gives 42, so 32 more bytes are read. Below 10
            ' cannot hold a header, and the 16 MiB cap (16777216) bounds the allocation.
            Dim Length As Long = (CLng(Header(2)) << 24) Or (CLng(Header(3)) << 16) Or (CLng(Header(4)) << 8) Or Header(5)
            If Length < 10 OrElse Length > 16 * 1024 * 1024 Then
                Throw New IO.InvalidDataException("Bad LLRP message length " & Length)
            End If
            Dim Frame As Byte() = New Byte(CInt(Length) - 1) {}
            Array.Copy(Header, Frame, 10)
            ' A stream that ends mid-body loses the partial frame and ends the loop.
            If Not ReadFully(Stream, Frame, 10, CInt(Length) - 10) Then Return Nothing
            Return Frame
        End Function

        Private Shared Function ReadFully(ByVal Stream As IO.Stream, ByVal Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer) As Boolean
            Do While Count > 0
                ' Read may return fewer bytes than asked, so this loops until Count is filled. A
                ' return of 0 means the stream ended.
                Dim n As Integer = Stream.Read(Buffer, Offset, Count)
                If n <= 0 Then Return False
                Offset += n
                Count -= n
            Loop
            Return True
        End Function

        Private Sub Dispatch(ByVal Msg As Message)
            Select Case Msg.Type
                Case MessageType.KEEPALIVE
                    Dim Ack As New Message(MessageType.KEEPALIVE_ACK)
                    ' The ack echoes the keepalive's message ID. It is sent before the event is
                    ' raised, so a slow handler does not delay it.
                    Ack.MessageID = Msg.MessageID
                    Send(Ack)
                    RaiseEvent OnKeepAlive(Me)

                Case MessageType.RO_ACCESS_REPORT
                    RaiseEvent OnRoAccessReportReceived(Me, DirectCast(Msg, RO_ACCESS_REPORT))

                Case MessageType.READER_EVENT_NOTIFICATION
                    Dim Data As ReaderEventNotificationData = DirectCast(Msg, READER_EVENT_NOTIFICATION).ReaderEventNotificationData
                    If Data IsNot Nothing Then
                        ' The status is stored before the event is set, so Start reads the new
                        ' value after waking. The event is still raised below when Data is
                        ' Nothing.
                        Dim Attempt As ConnectionAttemptEvent = Parameter.Find(Of ConnectionAttemptEvent)(Data.SubParameters)
                        If Attempt IsNot Nothing Then
                            mConnectStatus = Attempt.Status
                            mConnectEvent.Set()
                        End If
                    End If
                    RaiseEvent OnReaderEventNotification(Me, Data)

                Case Else
                    ' Every other message is taken as a response and matched by ID. A late reply
                    ' to a timed-out request, or an unsolicited message, finds no entry and is
                    ' dropped.
                    Dim Request As PendingRequest = Nothing
                    SyncLock mLock
                        mPending.TryGetValue(Msg.MessageID, Request)
                    End SyncLock
                    If Request IsNot Nothing Then
                        ' Response is stored before Done is set, so the woken SendMessage always
                        ' sees it.
                        Request.Response = Msg
                        Request.Done.Set()
                    End If
            End Select
        End Sub

#End Region

#Region " Requests "

        ''' <summary>
        ''' Sends Request and waits up to Timeout_ms for the message with its ID. True when that is
        ''' a T, returned in Response; an ERROR_MESSAGE comes back in ErrorMessage instead. A request
        ''' with MessageID 0 gets a fresh ID.
        ''' </summary>
        Public Function SendMessage(Of T As Message)(ByVal Request As Message, ByRef Response As T, ByRef ErrorMessage As ERROR_MESSAGE) As Boolean
            Dim Pending As New PendingRequest

            Response = Nothing
            ErrorMessage = Nothing
            If Not mConnected Then Return False
            If Request.MessageID = 0UI Then
                Request.MessageID = NextMessageID()
            End If

            SyncLock mLock
                ' The request is registered before it is sent, so a reply that arrives quickly
                ' still finds its entry.
                mPending(Request.MessageID) = Pending
            End SyncLock
            Try
                If Not Send(Request) Then Return False
                ' WaitOne returns True both for a response and for ReleasePending on disconnect.
                ' The second case ends with Response still Nothing and the call returning False.
                If Not Pending.Done.WaitOne(Timeout_ms, False) Then
                    AppLogger.LogMsg(LogLevel.Warning, "LLRPComm: no answer to {0} #{1}", Request.Type, Request.MessageID)
                    Return False
                End If
            Finally
                SyncLock mLock
                    ' Runs on every path: a failed send, a timeout or a wake.
                    mPending.Remove(Request.MessageID)
                End SyncLock
            End Try

            ' The error is checked before T, so even when T is Message an ERROR_MESSAGE reply
            ' yields False.
            ErrorMessage = TryCast(Pending.Response, ERROR_MESSAGE)
            If ErrorMessage IsNot Nothing Then Return False
            ' A reply of some other class leaves Response as Nothing and returns False.
            Response = TryCast(Pending.Response, T)
            Return Response IsNot Nothing
        End Function

        Private Function NextMessageID() As UInt32
            ' IDs run 1, 2, 3 and so on. After 2147483647, Increment wraps to Integer.MinValue,
            ' and masking with Integer.MaxValue turns that into 0.
            Return CUInt(Interlocked.Increment(mNextMessageID) And Integer.MaxValue)
        End Function

        Private Function Send(ByVal Msg As Message) As Boolean
            ' Encoding happens outside the lock, so only the write itself holds mSendLock.
            Dim Data As Byte() = Msg.Encode()
            Try
                SyncLock mSendLock
                    ' mStream is read inside the lock. After CloseTransport it is Nothing, and the
                    ' method returns False without logging.
                    Dim Stream As IO.Stream = mStream
                    If Stream Is Nothing Then Return False
                    Stream.Write(Data, 0, Data.Length)
                    Stream.Flush()
                End SyncLock
                Return True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "LLRPComm: send of {0} failed ""{1}""", Msg.Type, ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Sends Request; the response (a StatusMessage) comes back in Response. True when its
        ''' LLRPStatus is M_Success.
        ''' </summary>
        Private Function SendAndCheck(ByVal Request As Message, Optional ByRef Response As StatusMessage = Nothing) As Boolean
            Dim ErrorMessage As ERROR_MESSAGE = Nothing
            ' False covers no connection, a timeout, an ERROR_MESSAGE and a reply that is not a
            ' StatusMessage. Only the ERROR_MESSAGE case is logged here.
            If Not SendMessage(Of StatusMessage)(Request, Response, ErrorMessage) Then
                If ErrorMessage IsNot Nothing Then
                    AppLogger.LogMsg(LogLevel.Error, "LLRPComm: {0} answered by ERROR_MESSAGE ""{1}""", Request.Type, ErrorMessage.LLRPStatus)
                End If
                Return False
            End If
            ' A response without an LLRPStatus counts as a failure.
            If Response.LLRPStatus Is Nothing OrElse Response.LLRPStatus.StatusCode <> LLRPStatusCode.M_Success Then
                AppLogger.LogMsg(LogLevel.Error, "LLRPComm: {0} failed ""{1}""", Request.Type, Response.LLRPStatus)
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' The response's parameters other than its LLRPStatus.
        ''' </summary>
        Private Shared Function Payload(ByVal Response As Message) As List(Of Parameter)
            Dim Params As New List(Of Parameter)
            ' The reader's parameter order is kept.
            For Each p As Parameter In Response.SubParameters
                If p.Type <> ParameterType.LLRPStatus Then Params.Add(p)
            Next
            Return Params
        End Function

        Public Function ResetToFactoryDefaults() As Boolean
            Return SendAndCheck(New SET_READER_CONFIG(0, True))
        End Function

        ''' <summary>
        ''' GET_READER_CONFIG; Params gets the response's parameters (Identification and so on).
        ''' </summary>
        Public Function GetReaderConfig(ByVal RequestedData As GetReaderConfigRequestedData, ByRef Params As List(Of Parameter),
                                        ByVal AntennaID As UInt16, ByVal GPIPortNum As UInt16, ByVal GPOPortNum As UInt16) As Boolean
            Dim Request As New GET_READER_CONFIG()
            Dim Response As StatusMessage = Nothing
            Request.RequestedData = RequestedData
            Request.AntennaID = AntennaID
            Request.GPIPortNum = GPIPortNum
            Request.GPOPortNum = GPOPortNum
            ' Params stays Nothing whenever the call fails.
            Params = Nothing
            If Not SendAndCheck(Request, Response) Then Return False
            Params = Payload(Response)
            Return True
        End Function

        ''' <summary>
        ''' GET_READER_CAPABILITIES; Caps gets the capability parameters.
        ''' </summary>
        Public Function GetReaderCapabilities(ByVal RequestedData As GetReaderCapabilitiesRequestedData, ByRef Caps As List(Of Parameter)) As Boolean
            Dim Response As StatusMessage = Nothing
            Caps = Nothing
            If Not SendAndCheck(New GET_READER_CAPABILITIES(RequestedData), Response) Then Return False
            Caps = Payload(Response)
            Return True
        End Function

        ''' <summary>
        ''' ENABLE_EVENTS_AND_REPORTS has no response: True when it was sent.
        ''' </summary>
        Public Function EnableEventsAndReports() As Boolean
            Dim Request As New Message(MessageType.ENABLE_EVENTS_AND_REPORTS)
            ' The ID is assigned here because SendMessage, which would otherwise assign it, is not
            ' used.
            Request.MessageID = NextMessageID()
            ' Send also returns False if the stream was cleared after the mConnected check.
            Return mConnected AndAlso Send(Request)
        End Function

        ''' <summary>
        ''' GET_SUPPORTED_VERSION (LLRP 1.1); also a check that the reader still answers. True on
        ''' M_Success, with the reader's current and highest versions.
        ''' </summary>
        Public Function GetSupportedVersion(ByRef CurrentVersion As Byte, ByRef SupportedVersion As Byte) As Boolean
            Dim Response As StatusMessage = Nothing
            If Not SendAndCheck(New Message(MessageType.GET_SUPPORTED_VERSION), Response) Then Return False
            ' If the reply decoded as a plain StatusMessage, the method still returns True and
            ' leaves both ByRef bytes as they were.
            Dim Versions As GET_SUPPORTED_VERSION_RESPONSE = TryCast(Response, GET_SUPPORTED_VERSION_RESPONSE)
            If Versions IsNot Nothing Then
                CurrentVersion = Versions.CurrentVersion
                SupportedVersion = Versions.SupportedVersion
            End If
            Return True
        End Function

        Public Function AddROSpec(ByVal Spec As ROSpec) As Boolean
            Dim Request As New Message(MessageType.ADD_ROSPEC)
            ' The ROSpec is the request's only parameter, and it is encoded when Send calls
            ' Encode.
            Request.SubParameters.Add(Spec)
            Return SendAndCheck(Request)
        End Function

        Public Function EnableROSpec(ByVal ROSpecID As UInt32) As Boolean
            Return SendAndCheck(New SpecIDMessage(MessageType.ENABLE_ROSPEC, ROSpecID))
        End Function

        Public Function StartROSpec(ByVal ROSpecID As UInt32) As Boolean
            ' The reader expects the ROSpec to be added and enabled first. If it refuses, the
            ' status is not M_Success and this returns False.
            Return SendAndCheck(New SpecIDMessage(MessageType.START_ROSPEC, ROSpecID))
        End Function

        ''' <summary>
        ''' ID 0 deletes every ROSpec.
        ''' </summary>
        Public Function DeleteROSpec(ByVal ROSpecID As UInt32) As Boolean
            Return SendAndCheck(New SpecIDMessage(MessageType.DELETE_ROSPEC, ROSpecID))
        End Function

        Public Function AddAccessSpec(ByVal Spec As AccessSpec) As Boolean
            Dim Request As New Message(MessageType.ADD_ACCESSSPEC)
            ' The AccessSpec is the request's only parameter, and its SubParameters go out in the
            ' order they were added.
            Request.SubParameters.Add(Spec)
            Return SendAndCheck(Request)
        End Function

        ''' <summary>
        ''' ID 0 enables every AccessSpec.
        ''' </summary>
        Public Function EnableAccessSpec(ByVal AccessSpecID As UInt32) As Boolean
            Return SendAndCheck(New SpecIDMessage(MessageType.ENABLE_ACCESSSPEC, AccessSpecID))
        End Function

        ''' <summary>
        ''' ID 0 deletes every AccessSpec.
        ''' </summary>
        Public Function DeleteAccessSpec(ByVal AccessSpecID As UInt32) As Boolean
            Return SendAndCheck(New SpecIDMessage(MessageType.DELETE_ACCESSSPEC, AccessSpecID))
        End Function

#End Region

    End Class

End Namespace
