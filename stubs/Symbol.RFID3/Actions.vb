' Stand-in for the handheld's RFID API (Symbol.RFID3), which can't be had here: the reader's
' actions. Locating a tag runs LLRP inventory rounds through RenleTro's LLRPComm and keeps the
' reads of that one tag, each with a relative distance worked out from its peak RSSI.
Namespace Symbol.RFID3

    Public Enum OPERATION_QUALIFER
        [DEFAULT]
    End Enum

    ''' <summary>
    ''' The antennas an operation runs on.
    ''' </summary>
    Public Class AntennaInfo
        Private mAntennaID As UShort()

        ''' <summary>
        ''' Every antenna does a plain inventory, so the qualifiers are not kept.
        ''' </summary>
        Public Sub New(ByVal AntennaID As UShort(), ByVal OperationQualifier As OPERATION_QUALIFER())
            mAntennaID = AntennaID
        End Sub

        Friend ReadOnly Property AntennaID As UShort()
            Get
                Return mAntennaID
            End Get
        End Property
    End Class

    Public Class LocationInfo
        Private mRelativeDistance As Short

        Friend Sub New(ByVal RelativeDistance As Short)
            mRelativeDistance = RelativeDistance
        End Sub

        ''' <summary>
        ''' 0 (far) to 100 (touching the antenna).
        ''' </summary>
        Public ReadOnly Property RelativeDistance As Short
            Get
                Return mRelativeDistance
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One read of a tag.
    ''' </summary>
    Public Class TagData
        Private mLocationInfo As LocationInfo

        Friend Sub New(ByVal LocationInfo As LocationInfo)
            mLocationInfo = LocationInfo
        End Sub

        Public ReadOnly Property ContainsLocationInfo As Boolean
            Get
                Return mLocationInfo IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property LocationInfo As LocationInfo
            Get
                Return mLocationInfo
            End Get
        End Property
    End Class

    Public Class Actions
        Private mTagLocationing As TagLocationing
        Private mReadTags As New Queue(Of TagData)

        Friend Sub New(ByVal Reader As RFIDReader)
            mTagLocationing = New TagLocationing(Reader, Me)
        End Sub

        Public ReadOnly Property TagLocationing As TagLocationing
            Get
                Return mTagLocationing
            End Get
        End Property

        ''' <summary>
        ''' Takes up to MaxTags reads from the buffer, oldest first; an empty array when none wait.
        ''' </summary>
        Public Function GetReadTags(ByVal MaxTags As Integer) As TagData()
            SyncLock mReadTags
                Dim Tags(Math.Min(MaxTags, mReadTags.Count) - 1) As TagData
                For I As Integer = 0 To Tags.Length - 1
                    Tags(I) = mReadTags.Dequeue()
                Next I
                Return Tags
            End SyncLock
        End Function

        Friend Sub AddReadTag(ByVal Tag As TagData)
            SyncLock mReadTags
                mReadTags.Enqueue(Tag)
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' Locates one tag: inventory rounds run one after another on the given antennas until Stop.
    ''' </summary>
    Public Class TagLocationing
        Private Const ROSPEC_ID As UInt32 = 1
        ''' <summary>
        ''' Length of one inventory round; the reader reports each round's reads at its end.
        ''' </summary>
        Private Const ROUND_MS As UInt32 = 200

        Private mReader As RFIDReader
        Private mActions As Actions
        Private mEPC As Byte()
        Private mThread As Thread
        Private mStop As New ManualResetEvent(False)
        Private mRoundDone As New AutoResetEvent(False)

        Friend Sub New(ByVal Reader As RFIDReader, ByVal Actions As Actions)
            mReader = Reader
            mActions = Actions
        End Sub

        ''' <summary>
        ''' Starts locating the tag whose EPC is TagID, its bytes in hex (separators such as ","
        ''' between them are skipped). Raises OperationFailureException when the reader is not
        ''' connected or refuses the inventory.
        ''' </summary>
        Public Sub Perform(ByVal TagID As String, ByVal AntennaInfo As AntennaInfo)
            If Not mReader.IsConnected Then Throw New OperationFailureException("Not connected to a reader")
            Me.Stop()
            mReader.Comm.DeleteROSpec(0)
            If Not (mReader.Comm.AddROSpec(BuildROSpec(AntennaInfo.AntennaID)) AndAlso mReader.Comm.EnableROSpec(ROSPEC_ID)) Then
                Throw New OperationFailureException("The reader refused the inventory")
            End If
            mEPC = HexToBytes(TagID)
            mStop.Reset()
            mThread = New Thread(AddressOf RunRounds)
            mThread.IsBackground = True
            mThread.Start()
            If mReader.Events.NotifyInventoryStartEvent Then
                mReader.Events.RaiseStatusNotify(mReader, Events.STATUS_EVENT_TYPE.INVENTORY_START_EVENT)
            End If
        End Sub

        ''' <summary>
        ''' Ends the rounds and removes the inventory from the reader.
        ''' </summary>
        Public Sub [Stop]()
            If mThread Is Nothing Then Return
            mEPC = Nothing
            mStop.Set()
            mThread.Join()
            mThread = Nothing
            mReader.Comm.DeleteROSpec(ROSPEC_ID)
            If mReader.Events.NotifyInventoryStopEvent Then
                mReader.Events.RaiseStatusNotify(mReader, Events.STATUS_EVENT_TYPE.INVENTORY_STOP_EVENT)
            End If
        End Sub

        ''' <summary>
        ''' Starts each round once the last one has reported (or a second past its length), until
        ''' Stop or the reader refuses.
        ''' </summary>
        Private Sub RunRounds()
            While Not mStop.WaitOne(0)
                mRoundDone.Reset()
                If Not mReader.Comm.StartROSpec(ROSPEC_ID) Then Exit While
                WaitHandle.WaitAny(New WaitHandle() {mStop, mRoundDone}, CInt(ROUND_MS) + 1000)
            End While
        End Sub

        ''' <summary>
        ''' Keeps each read of the located tag and raises ReadNotify for it.
        ''' </summary>
        Friend Sub ReportReceived(ByVal sender As LLRPComm, ByVal ROAccessReport As RO_ACCESS_REPORT)
            Dim EPC As Byte() = mEPC
            If EPC IsNot Nothing Then
                For Each Report As TagReportData In ROAccessReport.TagReportData
                    Dim Words As UInt16() = Nothing
                    Dim RSSI As SByte = 0
                    For Each Param As Parameter In Report.SubParameters
                        Select Case Param.Type
                            Case ParameterType.EPC_96
                                Words = DirectCast(Param, EPC96).EPCAsWords
                            Case ParameterType.EPCData
                                Words = DirectCast(Param, EPCData).EPCAsWords
                            Case ParameterType.PeakRSSI
                                RSSI = DirectCast(Param, PeakRSSI).PeakRSSI
                        End Select
                    Next Param
                    If Words IsNot Nothing AndAlso SameEPC(Words, EPC) Then
                        mActions.AddReadTag(New TagData(New LocationInfo(RelativeDistance(RSSI))))
                        mReader.Events.RaiseReadNotify(mReader)
                    End If
                Next Report
            End If
            mRoundDone.Set()
        End Sub

        ''' <summary>
        ''' One step a dBm: -100 dBm or weaker gives 0, 0 dBm or stronger gives 100.
        ''' </summary>
        Private Shared Function RelativeDistance(ByVal PeakRSSI As SByte) As Short
            Return CShort(Math.Max(0, Math.Min(100, 100 + PeakRSSI)))
        End Function

        Private Shared Function SameEPC(ByVal Words As UInt16(), ByVal EPC As Byte()) As Boolean
            If Words.Length * 2 <> EPC.Length Then Return False
            For I As Integer = 0 To Words.Length - 1
                If (Words(I) >> 8) <> EPC(2 * I) OrElse (Words(I) And &HFFUS) <> EPC(2 * I + 1) Then Return False
            Next I
            Return True
        End Function

        Private Shared Function HexToBytes(ByVal Hex As String) As Byte()
            Dim Digits As New Text.StringBuilder
            For Each C As Char In Hex
                If Uri.IsHexDigit(C) Then Digits.Append(C)
            Next C
            Dim Bytes(Digits.Length \ 2 - 1) As Byte
            For I As Integer = 0 To Bytes.Length - 1
                Bytes(I) = Convert.ToByte(Digits.ToString(2 * I, 2), 16)
            Next I
            Return Bytes
        End Function

        ''' <summary>
        ''' One round: an inventory of ROUND_MS on the antennas, started by START_ROSPEC, reporting
        ''' every tag with its peak RSSI at its end.
        ''' </summary>
        Private Shared Function BuildROSpec(ByVal AntennaIDs As UShort()) As ROSpec
            Dim Boundary As New ROBoundarySpec()
            Boundary.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Null)
            Boundary.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Null, 0)

            Dim Ai As New AISpec()
            Ai.AntennaIDs.AddRange(AntennaIDs)
            Ai.SubParameters.Add(New AISpecStopTrigger(AISpecStopTriggerType.Duration, ROUND_MS))
            Ai.SubParameters.Add(New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2))

            Dim Content As New TagReportContentSelector()
            Content.EnablePeakRSSI = True
            Content.SubParameters.Add(New C1G2EPCMemorySelector(False, False))
            Dim Report As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_AISpec, 0)
            Report.SubParameters.Add(Content)

            Dim Spec As New ROSpec(ROSPEC_ID, 1, ROSpecState.Disabled)
            Spec.SubParameters.Add(Boundary)
            Spec.SubParameters.Add(Ai)
            Spec.SubParameters.Add(Report)
            Return Spec
        End Function
    End Class

End Namespace
