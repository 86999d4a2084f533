' Stands for the handheld's RFID reader: an LLRP 1.0.1 reader with a number of antennas, whose
' tags come from the tag file. It keeps the ROSpecs and AccessSpecs a client adds, runs an
' ROSpec's AISpecs on START_ROSPEC (an inventory round on the AISpec's antennas, with the first
' enabled AccessSpec whose C1G2TagSpec selects a tag carried out on that tag), and reports the
' tags of each AISpec in one RO_ACCESS_REPORT once the AISpec's duration has passed.

Public Class Reader

    Private Class ROSpecEntry
        Public Id As UInteger
        Public Spec As Param
        Public Enabled As Boolean
        ''' <summary>
        ''' Set to stop the current run; Nothing while the ROSpec is not running.
        ''' </summary>
        Public Run As ManualResetEvent
    End Class

    Private Class AccessSpecEntry
        Public Id As UInteger
        Public AntennaId As Integer
        Public ROSpecId As UInteger
        Public Enabled As Boolean
        ''' <summary>
        ''' Runs left before the AccessSpec deletes itself; 0 when it has no operation count.
        ''' </summary>
        Public OperationsLeft As Integer
        Public Command As Param
    End Class

    ''' <summary>
    ''' Receive sensitivity table values, in dB above -80 dBm, as LLRPControl reads them.
    ''' </summary>
    Private Shared ReadOnly RX_SENSITIVITIES As Integer() = New Integer() {0, 10, 20, 30, 40, 50, 60}
    ''' <summary>
    ''' Transmit power table: 10.0 to 30.0 dBm in steps of 1 dB, in tenths of a dBm.
    ''' </summary>
    Private Const TX_POWER_MIN As Integer = 100
    Private Const TX_POWER_MAX As Integer = 300
    Private Const TX_POWER_STEP As Integer = 10
    Private Shared ReadOnly READER_ID As Byte() = New Byte() {2, 0, 0, 0, 0, 0, 0, 1}

    Private mLock As New Object()
    Private mSendLock As New Object()
    Private mStream As Stream
    Private mNextId As Integer
    Private mAntennas As Integer
    Private mTagPath As String
    Private mROSpecs As New List(Of ROSpecEntry)
    Private mAccessSpecs As New List(Of AccessSpecEntry)

    Public Sub New(ByVal Antennas As Integer, ByVal TagPath As String)
        mAntennas = Antennas
        mTagPath = TagPath
    End Sub

#Region " Connection "

    Public Sub Attach(ByVal Stream As Stream)
        SyncLock mSendLock
            mStream = Stream
        End SyncLock
    End Sub

    Public Sub Detach()
        SyncLock mSendLock
            mStream = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends to the connected client; without one the message is lost, as a report would be.
    ''' </summary>
    Public Sub Send(ByVal Data As Byte())
        SyncLock mSendLock
            If mStream IsNot Nothing Then
                Try
                    mStream.Write(Data, 0, Data.Length)
                Catch ex As IOException
                End Try
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' READER_EVENT_NOTIFICATION with a ConnectionAttemptEvent: 0 success, 2 refused because a
    ''' client connection exists.
    ''' </summary>
    Public Function ConnectionAttempt(ByVal Result As Integer) As Byte()
        Return Message(Msg.READER_EVENT_NOTIFICATION, NextId(), _
            Tlv(Par.ReaderEventNotificationData, Timestamp(), Tlv(Par.ConnectionAttemptEvent, U16(Result))))
    End Function

    Private Function NextId() As UInteger
        Return CUInt(Interlocked.Increment(mNextId))
    End Function

    Private Shared Function Timestamp() As Byte()
        Return Tlv(Par.UTCTimestamp, U64((DateTime.UtcNow - New DateTime(1970, 1, 1)).Ticks \ 10))
    End Function

#End Region

    ''' <summary>
    ''' Answers one received message and sends the answer before any report of a run it starts.
    ''' Returns False once the client closed the connection.
    ''' </summary>
    Public Function Handle(ByVal Data As Byte()) As Boolean
        Dim Request As Param = MessageOf(Data)
        Dim Version As Integer = (Data(0) >> 2) And 7
        Dim Id As UInteger = (CUInt(Data(6)) << 24) Or (CUInt(Data(7)) << 16) Or (CUInt(Data(8)) << 8) Or Data(9)
        Dim Answer As Byte()

        SyncLock mLock
            Try
                If Version <> 1 AndAlso Request.Type <> Msg.GET_SUPPORTED_VERSION Then
                    Answer = Message(Msg.ERROR_MESSAGE, Id, Status(StatusCode.M_UnsupportedVersion, "LLRP version " & Version & " is not supported"))
                Else
                    Answer = AnswerTo(Request, Id)
                End If
            Catch ex As Exception
                Answer = Message(Msg.ERROR_MESSAGE, Id, Status(StatusCode.M_ParameterError, ex.Message))
            End Try
            If Answer IsNot Nothing Then
                Send(Answer)
            End If
        End SyncLock

        Return Request.Type <> Msg.CLOSE_CONNECTION
    End Function

    Private Function AnswerTo(ByVal Request As Param, ByVal Id As UInteger) As Byte()
        Select Case Request.Type
            Case Msg.GET_READER_CAPABILITIES
                Return Message(Msg.GET_READER_CAPABILITIES_RESPONSE, Id, Status(StatusCode.M_Success), Capabilities(Request.U8(0)))
            Case Msg.GET_READER_CONFIG
                ' Fields: AntennaID, RequestedData, GPIPortNum, GPOPortNum.
                If Request.U8(2) > 1 Then
                    Return Message(Msg.GET_READER_CONFIG_RESPONSE, Id, Status(StatusCode.M_FieldError, _
                        "only the Identification can be read", FieldError(1, StatusCode.A_OutOfRange)))
                End If
                Return Message(Msg.GET_READER_CONFIG_RESPONSE, Id, Status(StatusCode.M_Success), _
                    Tlv(Par.Identification, U8(0), U16(READER_ID.Length), READER_ID))
            Case Msg.SET_READER_CONFIG
                Return Message(Msg.SET_READER_CONFIG_RESPONSE, Id, SetReaderConfig(Request))
            Case Msg.GET_SUPPORTED_VERSION
                Return Message(Msg.GET_SUPPORTED_VERSION_RESPONSE, Id, U8(1), U8(1), Status(StatusCode.M_Success))
            Case Msg.ADD_ROSPEC
                Return Message(Msg.ADD_ROSPEC_RESPONSE, Id, AddROSpec(Request.Child(Par.ROSpec)))
            Case Msg.ENABLE_ROSPEC
                Return Message(Msg.ENABLE_ROSPEC_RESPONSE, Id, EnableROSpec(Request.U32(0)))
            Case Msg.START_ROSPEC
                Return Message(Msg.START_ROSPEC_RESPONSE, Id, StartROSpec(Request.U32(0)))
            Case Msg.DELETE_ROSPEC
                Return Message(Msg.DELETE_ROSPEC_RESPONSE, Id, DeleteROSpec(Request.U32(0)))
            Case Msg.ADD_ACCESSSPEC
                Return Message(Msg.ADD_ACCESSSPEC_RESPONSE, Id, AddAccessSpec(Request.Child(Par.AccessSpec)))
            Case Msg.ENABLE_ACCESSSPEC
                Return Message(Msg.ENABLE_ACCESSSPEC_RESPONSE, Id, EnableAccessSpec(Request.U32(0)))
            Case Msg.DELETE_ACCESSSPEC
                Return Message(Msg.DELETE_ACCESSSPEC_RESPONSE, Id, DeleteAccessSpec(Request.U32(0)))
            Case Msg.ENABLE_EVENTS_AND_REPORTS, Msg.KEEPALIVE_ACK
                ' Neither has a response. The reader holds no events or reports to release.
                Return Nothing
            Case Msg.CLOSE_CONNECTION
                Return Message(Msg.CLOSE_CONNECTION_RESPONSE, Id, Status(StatusCode.M_Success))
            Case Else
                Return Message(Msg.ERROR_MESSAGE, Id, Status(StatusCode.M_UnsupportedMessage, "message type " & Request.Type & " is not supported"))
        End Select
    End Function

#Region " Capabilities and configuration "

    ''' <summary>
    ''' RequestedData 0 gives all four, 1 the general device, 2 the LLRP, 3 the regulatory and 4
    ''' the air protocol capabilities.
    ''' </summary>
    Private Function Capabilities(ByVal Requested As Integer) As Byte()
        Dim General As New List(Of Byte())
        Dim Powers As New List(Of Byte())

        General.Add(U16(mAntennas))
        General.Add(U16(&H4000))        ' HasUTCClockCapability
        General.Add(U32(0))             ' DeviceManufacturerName
        General.Add(U32(0))             ' ModelName
        General.Add(Utf8v(GetType(Reader).Assembly.GetName().Version.ToString()))
        For i As Integer = 0 To RX_SENSITIVITIES.Length - 1
            General.Add(Tlv(Par.ReceiveSensitivityTableEntry, U16(i + 1), U16(RX_SENSITIVITIES(i))))
        Next i
        General.Add(Tlv(Par.GPIOCapabilities, U16(0), U16(0)))
        For Antenna As Integer = 1 To mAntennas
            General.Add(Tlv(Par.PerAntennaAirProtocol, U16(Antenna), U16(1), U8(1)))
        Next Antenna

        For Power As Integer = TX_POWER_MIN To TX_POWER_MAX Step TX_POWER_STEP
            Powers.Add(Tlv(Par.TransmitPowerLevelTableEntry, U16(Powers.Count + 1), U16(Power)))
        Next Power
        ' One fixed 915.25 MHz channel, and one Gen2 mode (DR 64/3, Miller 4, DSB-ASK).
        Powers.Add(Tlv(Par.FrequencyInformation, U8(0), Tlv(Par.FixedFrequencyTable, U16(1), U32(915250))))
        Powers.Add(Tlv(Par.UHFC1G2RFModeTable, Tlv(Par.UHFC1G2RFModeTableEntry, _
            U32(1), U8(&H80), U8(2), U8(2), U8(1), U32(250000), U32(1500), U32(12500), U32(25000), U32(6250))))

        Return Cat( _
            If(Requested = 0 OrElse Requested = 1, Tlv(Par.GeneralDeviceCapabilities, General.ToArray()), Nothing), _
            If(Requested = 0 OrElse Requested = 2, Tlv(Par.LLRPCapabilities, U8(0), U8(1), U16(0), U32(16), U32(16), U32(16), U32(16), U32(16)), Nothing), _
            If(Requested = 0 OrElse Requested = 3, Tlv(Par.RegulatoryCapabilities, U16(840), U16(1), Tlv(Par.UHFBandCapabilities, Powers.ToArray())), Nothing), _
            If(Requested = 0 OrElse Requested = 4, Tlv(Par.C1G2LLRPCapabilities, U8(0), U16(0)), Nothing))
    End Function

    ''' <summary>
    ''' ID 0 stands for all antennas.
    ''' </summary>
    Private Function HasAntenna(ByVal AntennaId As Integer) As Boolean
        Return AntennaId >= 0 AndAlso AntennaId <= mAntennas
    End Function

    Private Function SetReaderConfig(ByVal Request As Param) As Byte()
        If (Request.U8(0) And &H80) <> 0 Then
            ' ResetToFactoryDefault
            DeleteROSpec(0)
            DeleteAccessSpec(0)
        End If
        For Each p As Param In Request.Children()
            If (p.Type = Par.AntennaConfiguration AndAlso Not HasAntenna(p.U16(0))) OrElse _
               (p.Type = Par.AntennaProperties AndAlso Not HasAntenna(p.U16(1))) Then
                Return ParameterFieldError(CType(p.Type, Par), If(p.Type = Par.AntennaProperties, 1, 0), StatusCode.A_OutOfRange, "the reader has no such antenna")
            End If
        Next p

        Return Status(StatusCode.M_Success)
    End Function

#End Region

#Region " ROSpecs "

    Private Function AddROSpec(ByVal Spec As Param) As Byte()
        Dim Id As UInteger = Spec.U32(0)

        If mROSpecs.Exists(Function(r) r.Id = Id) Then
            Return ParameterFieldError(Par.ROSpec, 0, StatusCode.A_Invalid, "ROSpec " & Id & " exists already")
        End If
        For Each AI As Param In Spec.Children(Par.AISpec)
            For i As Integer = 0 To AI.U16(0) - 1
                If Not HasAntenna(AI.U16(2 + 2 * i)) Then
                    Return ParameterFieldError(Par.AISpec, 0, StatusCode.A_OutOfRange, "the reader has no antenna " & AI.U16(2 + 2 * i))
                End If
            Next i
            For Each IPS As Param In AI.Children(Par.InventoryParameterSpec)
                For Each Config As Param In IPS.Children(Par.AntennaConfiguration)
                    If Not HasAntenna(Config.U16(0)) Then
                        Return ParameterFieldError(Par.AntennaConfiguration, 0, StatusCode.A_OutOfRange, "the reader has no antenna " & Config.U16(0))
                    End If
                Next Config
            Next IPS
        Next AI
        mROSpecs.Add(New ROSpecEntry With {.Id = Id, .Spec = Spec})

        Return Status(StatusCode.M_Success)
    End Function

    Private Function UnknownId(ByVal What As String, ByVal Id As UInteger) As Byte()
        Return Status(StatusCode.M_FieldError, What & " " & Id & " is unknown", FieldError(0, StatusCode.A_Invalid))
    End Function

    ''' <summary>
    ''' ID 0 enables all ROSpecs.
    ''' </summary>
    Private Function EnableROSpec(ByVal Id As UInteger) As Byte()
        Dim Found As List(Of ROSpecEntry) = mROSpecs.FindAll(Function(r) Id = 0 OrElse r.Id = Id)

        If Id <> 0 AndAlso Found.Count = 0 Then
            Return UnknownId("ROSpec", Id)
        End If
        Found.ForEach(Sub(r) r.Enabled = True)

        Return Status(StatusCode.M_Success)
    End Function

    Private Function StartROSpec(ByVal Id As UInteger) As Byte()
        Dim Entry As ROSpecEntry = mROSpecs.Find(Function(r) r.Id = Id)

        If Entry Is Nothing Then
            Return UnknownId("ROSpec", Id)
        End If
        If Not Entry.Enabled OrElse Entry.Run IsNot Nothing Then
            Return Status(StatusCode.M_FieldError, "ROSpec " & Id & " is not enabled or runs already", FieldError(0, StatusCode.A_Invalid))
        End If
        Dim Stopped As New ManualResetEvent(False)
        Entry.Run = Stopped
        Dim Runner As New Thread(Sub() Run(Entry, Stopped))
        Runner.IsBackground = True
        Runner.Start()

        Return Status(StatusCode.M_Success)
    End Function

    ''' <summary>
    ''' ID 0 deletes all ROSpecs. A running ROSpec stops without a report.
    ''' </summary>
    Private Function DeleteROSpec(ByVal Id As UInteger) As Byte()
        Dim Found As List(Of ROSpecEntry) = mROSpecs.FindAll(Function(r) Id = 0 OrElse r.Id = Id)

        If Id <> 0 AndAlso Found.Count = 0 Then
            Return UnknownId("ROSpec", Id)
        End If
        For Each Entry As ROSpecEntry In Found
            If Entry.Run IsNot Nothing Then
                Entry.Run.Set()
                Entry.Run = Nothing
            End If
            mROSpecs.Remove(Entry)
        Next Entry

        Return Status(StatusCode.M_Success)
    End Function

    ''' <summary>
    ''' Runs the AISpecs in turn: an inventory round at once, then the report when the AISpec's
    ''' duration (or the ROSpec's, if shorter) has passed. A Null trigger waits for the ROSpec to
    ''' be deleted.
    ''' </summary>
    Private Sub Run(ByVal Entry As ROSpecEntry, ByVal Stopped As ManualResetEvent)
        Try
            Dim StopTrigger As Param = Entry.Spec.Child(Par.ROBoundarySpec).Child(Par.ROSpecStopTrigger)
            Dim Deadline As DateTime = DateTime.MaxValue
            If StopTrigger.U8(0) = 1 Then
                Deadline = DateTime.Now.AddMilliseconds(StopTrigger.U32(1))
            End If

            For Each AI As Param In Entry.Spec.Children(Par.AISpec)
                Dim Report As Byte()
                SyncLock mLock
                    If Stopped.WaitOne(0, False) OrElse DateTime.Now >= Deadline Then
                        Exit For
                    End If
                    Report = Inventory(Entry.Id, Entry.Spec, AI)
                End SyncLock

                Dim AITrigger As Param = AI.Child(Par.AISpecStopTrigger)
                Dim Wait As Double = If(AITrigger.U8(0) = 1, AITrigger.U32(1), Double.MaxValue)
                Wait = Math.Min(Wait, (Deadline - DateTime.Now).TotalMilliseconds)
                If Stopped.WaitOne(If(Wait > Integer.MaxValue, Timeout.Infinite, CInt(Math.Max(0, Wait))), False) Then
                    Return
                End If
                Send(Report)
            Next AI
        Catch ex As Exception
            Console.Error.WriteLine("ROSpec {0} failed: {1}", Entry.Id, ex.Message)
        End Try

        SyncLock mLock
            If Entry.Run Is Stopped Then
                Entry.Run = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' One inventory round: reads the tag file, reports every tag on the AISpec's antennas with
    ''' what the ROSpec's TagReportContentSelector enables, carries out the AccessSpec that
    ''' selects it, and writes the file back.
    ''' </summary>
    Private Function Inventory(ByVal ROSpecId As UInteger, ByVal Spec As Param, ByVal AI As Param) As Byte()
        Dim Antennas As New List(Of Integer)
        Dim Selector As Param = Spec.Child(Par.ROReportSpec)?.Child(Par.TagReportContentSelector)
        Dim Memory As Param = Selector?.Child(Par.C1G2EPCMemorySelector)
        Dim Flags As Integer = If(Selector Is Nothing, 0, Selector.U16(0))
        Dim MemoryFlags As Integer = If(Memory Is Nothing, 0, Memory.U8(0))
        Dim Tags As New TagFile(mTagPath)
        Dim Reports As New List(Of Byte())

        For i As Integer = 0 To AI.U16(0) - 1
            Antennas.Add(AI.U16(2 + 2 * i))
        Next i

        For Each Item As Tag In Tags.Tags
            If Item.Antenna < 1 OrElse Item.Antenna > mAntennas OrElse _
               Not (Antennas.Contains(0) OrElse Antennas.Contains(Item.Antenna)) Then
                Continue For
            End If
            Dim Seen As New List(Of Byte())
            Seen.Add(EpcParameter(Item.EpcWords))
            If (Flags And &H1000) <> 0 Then
                Seen.Add(Tv(Par.AntennaID, U16(Item.Antenna)))
            End If
            If (Flags And &H400) <> 0 Then
                Seen.Add(Tv(Par.PeakRSSI, U8(Math.Max(-128, Math.Min(127, Item.Rssi)))))
            End If
            If (MemoryFlags And &H40) <> 0 Then
                Seen.Add(Tv(Par.C1G2PC, U16(Item.EpcBank(1))))
            End If
            If (MemoryFlags And &H80) <> 0 Then
                Seen.Add(Tv(Par.C1G2CRC, U16(Item.EpcBank(0))))
            End If

            Dim Access As AccessSpecEntry = mAccessSpecs.Find(Function(a) a.Enabled AndAlso _
                (a.ROSpecId = 0 OrElse a.ROSpecId = ROSpecId) AndAlso _
                (a.AntennaId = 0 OrElse a.AntennaId = Item.Antenna) AndAlso _
                Selects(a.Command.Child(Par.C1G2TagSpec), Item))
            If Access IsNot Nothing Then
                Seen.Add(Tv(Par.AccessSpecID, U32(Access.Id)))
                Seen.AddRange(Execute(Access.Command, Item))
                If Access.OperationsLeft > 0 Then
                    Access.OperationsLeft -= 1
                    If Access.OperationsLeft = 0 Then
                        mAccessSpecs.Remove(Access)
                    End If
                End If
            End If
            Reports.Add(Tlv(Par.TagReportData, Seen.ToArray()))
        Next Item
        Tags.Save()

        Return Message(Msg.RO_ACCESS_REPORT, NextId(), Reports.ToArray())
    End Function

    ''' <summary>
    ''' EPC-96 for a 96-bit EPC, EPCData for any other length.
    ''' </summary>
    Private Shared Function EpcParameter(ByVal Epc As UShort()) As Byte()
        Dim Data As Byte() = Words(Epc)
        If Epc.Length = 6 Then
            Return Tv(Par.EPC96, Data)
        End If
        Return Tlv(Par.EPCData, U16(Epc.Length * 16), Data)
    End Function

#End Region

#Region " AccessSpecs "

    Private Function AddAccessSpec(ByVal Spec As Param) As Byte()
        ' Fields: AccessSpecID, AntennaID, ProtocolID, CurrentState, ROSpecID.
        Dim Id As UInteger = Spec.U32(0)
        Dim StopTrigger As Param = Spec.Child(Par.AccessSpecStopTrigger)

        If mAccessSpecs.Exists(Function(a) a.Id = Id) Then
            Return ParameterFieldError(Par.AccessSpec, 0, StatusCode.A_Invalid, "AccessSpec " & Id & " exists already")
        End If
        If Not HasAntenna(Spec.U16(4)) Then
            Return ParameterFieldError(Par.AccessSpec, 1, StatusCode.A_OutOfRange, "the reader has no antenna " & Spec.U16(4))
        End If
        mAccessSpecs.Add(New AccessSpecEntry With { _
            .Id = Id, _
            .AntennaId = Spec.U16(4), _
            .Enabled = (Spec.U8(7) And &H80) <> 0, _
            .ROSpecId = Spec.U32(8), _
            .OperationsLeft = If(StopTrigger.U8(0) = 1, StopTrigger.U16(1), 0), _
            .Command = Spec.Child(Par.AccessCommand)})

        Return Status(StatusCode.M_Success)
    End Function

    ''' <summary>
    ''' ID 0 enables all AccessSpecs.
    ''' </summary>
    Private Function EnableAccessSpec(ByVal Id As UInteger) As Byte()
        Dim Found As List(Of AccessSpecEntry) = mAccessSpecs.FindAll(Function(a) Id = 0 OrElse a.Id = Id)

        If Id <> 0 AndAlso Found.Count = 0 Then
            Return UnknownId("AccessSpec", Id)
        End If
        Found.ForEach(Sub(a) a.Enabled = True)

        Return Status(StatusCode.M_Success)
    End Function

    ''' <summary>
    ''' ID 0 deletes all AccessSpecs.
    ''' </summary>
    Private Function DeleteAccessSpec(ByVal Id As UInteger) As Byte()
        If Id <> 0 AndAlso Not mAccessSpecs.Exists(Function(a) a.Id = Id) Then
            Return UnknownId("AccessSpec", Id)
        End If
        mAccessSpecs.RemoveAll(Function(a) Id = 0 OrElse a.Id = Id)

        Return Status(StatusCode.M_Success)
    End Function

    ''' <summary>
    ''' True when the tag passes every C1G2TargetTag: its memory matches the target (Match bit 1)
    ''' or does not (Match bit 0).
    ''' </summary>
    Private Shared Function Selects(ByVal TagSpec As Param, ByVal Item As Tag) As Boolean
        For Each Target As Param In TagSpec.Children(Par.C1G2TargetTag)
            ' Fields: MB (2 bits) and Match (1 bit), Pointer, TagMask and TagData (bit count, bits).
            Dim MaskBits As Integer = Target.U16(3)
            Dim MaskBytes As Integer = (MaskBits + 7) \ 8
            Dim DataBits As Integer = Target.U16(5 + MaskBytes)
            Dim Matched As Boolean = Item.Matches(Target.U8(0) >> 6, Target.U16(1), _
                MaskBits, Target.Bytes(5, MaskBytes), DataBits, Target.Bytes(7 + MaskBytes, (DataBits + 7) \ 8))
            If Matched <> ((Target.U8(0) And &H20) <> 0) Then
                Return False
            End If
        Next Target
        Return True
    End Function

    ''' <summary>
    ''' Carries out the OpSpecs in order and returns their results; an OpSpec that fails ends the
    ''' AccessSpec on this tag. A write with a nonzero access password other than the tag's, and a
    ''' kill with a kill password other than the tag's, get no answer from the tag; Gen2 tags are
    ''' never killed with a zero kill password.
    ''' </summary>
    Private Shared Function Execute(ByVal Command As Param, ByVal Item As Tag) As List(Of Byte())
        Dim Results As New List(Of Byte())
        Dim Result As Integer

        For Each Op As Param In Command.Children()
            Select Case Op.Type
                Case Par.C1G2Write
                    ' Fields: OpSpecID, AccessPassword, MB (2 bits), WordPointer, WriteData.
                    Dim Written As Integer = 0
                    Dim Data(Op.U16(9) - 1) As UShort
                    For i As Integer = 0 To Data.Length - 1
                        Data(i) = CUShort(Op.U16(11 + 2 * i))
                    Next i
                    If Op.U32(2) <> 0 AndAlso Op.U32(2) <> Item.Password(2) Then
                        Result = 5      ' No_Response_From_Tag
                    Else
                        Written = Item.Write(Op.U8(6) >> 6, Op.U16(7), Data)
                        Result = If(Written < Data.Length, 1, 0)    ' Tag_Memory_Overrun_Error
                    End If
                    Results.Add(Tlv(Par.C1G2WriteOpSpecResult, U8(Result), U16(Op.U16(0)), U16(Written)))

                Case Par.C1G2Kill
                    ' Fields: OpSpecID, KillPassword.
                    If Op.U32(2) = 0 Then
                        Result = 1      ' Zero_Kill_Password_Error
                    ElseIf Op.U32(2) <> Item.Password(0) Then
                        Result = 4      ' No_Response_From_Tag
                    Else
                        Result = 0
                        Item.Killed = True
                    End If
                    Results.Add(Tlv(Par.C1G2KillOpSpecResult, U8(Result), U16(Op.U16(0))))

                Case Else
                    Continue For
            End Select
            If Result <> 0 OrElse Item.Killed Then
                Exit For
            End If
        Next Op

        Return Results
    End Function

#End Region

End Class
