' Drives a handheld RFID locate screen that guides the user to one tag by sound and a signal bar.
' The load step connects the reader and audio, and a Locate/Stop button toggles tag locationing
' for the typed ID. Location reads set the bar and the beep interval of a threading timer that
' plays a wave file. A 500 ms forms timer falls back to a slow beep when reads stop. Closing
' disposes the timer first, then the reader and the audio.
Imports Symbol.RFID3
Namespace Galaxy_Track
Public Class frmLocate

    Private _device As Symbol.Audio.Device
    Private _controller As Symbol.Audio.Controller

    Private _reader As Symbol.RFID3.RFIDReader
    ''' <summary>
    ''' Tracks whether a locate run is active, so the button click alternates between starting and
    ''' stopping.
    ''' </summary>
    Private _isLocatingTag As Boolean = False
    ''' <summary>
    ''' Fires TimerExpire on a thread-pool thread. Its period sets how often the sound plays.
    ''' </summary>
    Private _tagTimer As System.Threading.Timer
    ''' <summary>
    ''' Holds the last period given to _tagTimer, so it is only restarted when the period changes.
    ''' </summary>
    Private _beepPeriod As Integer = 0


    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        Dim conn As Boolean = InitReader()
        InitAudio()
        ' Locating needs the reader.
        LocateButton.Enabled = conn

        ' Starts with a 60 s beep until location data arrives.
        _tagTimer = New System.Threading.Timer(AddressOf TimerExpire, Nothing, 60000, 60000)
        SignalBar.Value = 75


        ' If no location read comes within 500 ms, TagTimeoutTimer_Tick restores the idle beep and
        ' bar.
        Me.TagTimeoutTimer.Interval = 500
    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)

        ' The beep timer is disposed before the audio controller, so no new expiry is scheduled
        ' against a closed controller.
        If _tagTimer IsNot Nothing Then _tagTimer.Dispose()
        CloseReader()
        CloseAudio()
    End Sub

#Region " Audio Methods "
    Private Function InitAudio() As Boolean
        Dim ret As Boolean = False
        Try
            If _device Is Nothing Then
                _device = New Symbol.Audio.Device("internal_speaker", "Speaker", Symbol.Audio.AudioType.SPEAKER)
            End If

            If (Not _device Is Nothing) Then
                _controller = New Symbol.Audio.Controller(_device)
                ret = True
            End If
        Catch ex As Exception
            RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Warning, "InitializeAudio Exception: {0}", ex.Message)
        End Try

        Return ret
    End Function

    Private Sub CloseAudio()
        If (Not _controller Is Nothing) Then _controller.Dispose()
    End Sub


#End Region

#Region " RFID Methods "
    Private Function InitReader() As Boolean
        If _reader Is Nothing Then
            ' Connects to a reader service on the local host at port 5084.
            _reader = New RFIDReader("127.0.0.1", 5084, 0)
        End If

        Try
            ' If Connect throws OperationFailureException, the catch skips all handler wiring and
            ' IsConnected reports False.
            _reader.Connect()

            ' Attach all events
            _reader.Events.AttachTagDataWithReadEvent = True
            AddHandler _reader.Events.ReadNotify, AddressOf ReadNotifyHandler
            AddHandler _reader.Events.StatusNotify, AddressOf Events_StatusNotify
            _reader.Events.NotifyBufferFullWarningEvent = True
            _reader.Events.NotifyBufferFullEvent = True
            _reader.Events.NotifyReaderDisconnectEvent = True
            _reader.Events.NotifyAccessStartEvent = True
            _reader.Events.NotifyAccessStopEvent = True
            _reader.Events.NotifyInventoryStartEvent = True
            _reader.Events.NotifyInventoryStopEvent = True
            _reader.Events.NotifyReaderExceptionEvent = True

        Catch e As OperationFailureException
        End Try

        Return _reader.IsConnected
    End Function


    Private Sub CloseReader()
        Try

            If _reader.IsConnected Then
                _reader.Disconnect()
            End If
            _reader.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub LocateButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LocateButton.Click
        If Not _isLocatingTag Then
            If String.IsNullOrEmpty(ContainerIdBox.Text) Then
                Exit Sub
            End If

            LocateButton.Text = "Stop"

            ' Locates on antenna 1 only.
            Dim antennaInfo As New AntennaInfo(New UShort() {1}, New OPERATION_QUALIFER() {OPERATION_QUALIFER.DEFAULT})

            ' Locationing is given the converted ID, not the raw text.
            Dim tagId As String = ConvertTagID(ContainerIdBox.Text)

            _reader.Actions.TagLocationing.Perform(tagId, antennaInfo)
            _isLocatingTag = True
        Else
            _reader.Actions.TagLocationing.Stop()
            LocateButton.Text = "Locate"
            _isLocatingTag = False

            SignalBar.Value = 0
            ' Restores the 60 s idle beep after stopping.
            _tagTimer.Change(60000, 60000)
        End If

    End Sub

    Private Function ConvertTagID(ByVal id As String) As String

        ' For IDs longer than 8 characters, keeps the 8 characters starting at index 2.
        If id.Length > 8 Then
            id = id.Substring(2, 8)
        End If

        Dim numChars As Integer = 2
        ' Left-pads to 16 characters. For example, "1234" becomes "0000000000001234", and the next
        ' step gives "1100000000001234".
        Dim ret As String = id.PadLeft(numChars * 8, "0"c).Substring(0, numChars * 8)

        'Add G2 flag from part manifest (11) as the first character
        ret = "11" & ret.Substring(2, ret.Length - 2)

        ' Each character's UTF-8 byte is passed to ArrayEx.AsString with a "," separator.
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(ret)

        Return RenleTro.Utility.ArrayEx.AsString(byteArray, ",", "")
    End Function


    Private Sub ReadNotifyHandler(ByVal sender As Object, ByVal args As Symbol.RFID3.Events.ReadEventArgs)
        ' Reader events arrive off the UI thread, so the handler re-posts itself with BeginInvoke
        ' before touching controls or timers.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Symbol.RFID3.Events.ReadNotifyHandler(AddressOf ReadNotifyHandler), sender, args)
        Else
            Dim tags As TagData() = _reader.Actions.GetReadTags(100)
            For Each tag As TagData In tags

                If tag.ContainsLocationInfo Then
                    ' Disabling and re-enabling around each read restarts the 500 ms timeout.
                    Me.TagTimeoutTimer.Enabled = False
                    Dim currentDistance As Int16 = tag.LocationInfo.RelativeDistance
                    Dim period As Integer = 0

                    SignalBar.Value = currentDistance
                    ' Integer division in steps of 200. A distance of 50 gives 20000 ms, 1800
                    ' gives 2000 ms, and 2000 or more gives 0 or less, which is raised to 1000 ms.
                    period = 20000 - ((currentDistance \ 200) * (20000 \ 10))

                    If currentDistance = 0 Then
                        ' -1 (infinite) for both values halts the beep timer entirely at distance
                        ' 0.
                        _tagTimer.Change(-1, -1)
                    Else
                        If period < 1000 Then period = 1000

                        ' Change is called only when the period differs from the last one.
                        If _beepPeriod <> period Then
                            _beepPeriod = period
                            _tagTimer.Change(period, period)
                        End If
                    End If

                    Me.TagTimeoutTimer.Enabled = True
                End If
            Next
        End If
    End Sub


    Public Sub Events_StatusNotify(ByVal sender As Object, ByVal args As Symbol.RFID3.Events.StatusEventArgs)

        ' Like ReadNotifyHandler, this marshals to the UI thread before matching the event type.
        If (Me.InvokeRequired) Then
            Me.BeginInvoke(New Symbol.RFID3.Events.StatusNotifyHandler(AddressOf Events_StatusNotify), sender, args)
        Else
            Select Case args.StatusEventData.StatusEventType
                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.ACCESS_START_EVENT
                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.ACCESS_STOP_EVENT
                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.ANTENNA_EVENT
                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.BUFFER_FULL_EVENT
                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.BUFFER_FULL_WARNING_EVENT
                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.DISCONNECTION_EVENT
                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.GPI_EVENT
                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.HANDHELD_TRIGGER_EVENT
                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.INVENTORY_START_EVENT
                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.INVENTORY_STOP_EVENT
            End Select
        End If
    End Sub

#End Region


    Private Sub TimerExpire(ByVal state As Object)
        ' Exits when InitAudio failed to create a controller.
        If _controller Is Nothing Then Exit Sub
        _controller.PlayWaveFile("\Resource\success.wav")
    End Sub

    Private Sub TagTimeoutTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TagTimeoutTimer.Tick
        Me.TagTimeoutTimer.Enabled = False

        ' Runs after 500 ms without location data. It reverts to the 60 s beep and a bar value of
        ' 75, the same state as after load.
        _tagTimer.Change(60000, 60000)
        Me.SignalBar.Value = 75
    End Sub


End Class
End Namespace
