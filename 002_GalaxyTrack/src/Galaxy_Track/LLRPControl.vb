' Drives one LLRP RFID reader from a single control thread. Public calls such as ReadTag,
' StartWriteTag and StartKillTag only enqueue CtrlEvent objects, and ThreadMain connects,
' initializes the reader and then drains that queue through HandleEvent. Reader reports come in
' through LLRPComm callbacks and are queued as TagRead events. HandleTagReport then parses them
' according to mCurrentState, which decides whether tags are collected, written or killed. Each
' operation deletes all reader specs, builds a ROSpec with the fixed ROSPEC_ID and, if needed, an
' AccessSpec, then enables and starts them. Results reach callers as public events, and stop
' requests are acknowledged through AutoResetEvents that the WithWait methods block on.
Imports RenleTro.RFID.EPCglobal.LLRP
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility
Imports RenleTro.Logger
Imports System.Threading
Imports RenleTro.Threading

Namespace Galaxy_Track
''' <summary>
''' The loop runs in ThreadMain, which overrides ThreadManager's entry point; the ShutdownEvent it
''' polls comes from that base class.
''' </summary>
Public Class LLRPControl
    Inherits ThreadManager

#Region " Types "

    ''' <summary>
    ''' Covers both requests queued by the public methods and results queued by the handlers.
    ''' HandleEvent dispatches on this value with a Select that has no Case Else, so a value does
    ''' nothing until a Case for it exists there.
    ''' </summary>
    Public Enum CtrlEventId
        ReadTag
        CancelReadTag
        TagRead
        FinishRecodeStart
        FinishRecodeStop
        RecodeTagStart
        RecodeTagStop
        TagRecoded
        KillTag
        CancelKillTag
        TagKilled
        TagKillFailed
        ReadTagStart
        ReadTagStop
        TagsRead
        InventoryStart
        InventoryStop
        WriteTagStart
        WriteTagStop
        ReWriteTagStart
        ReWriteTagStop
        TagWritten
        TagWriteFailed
        ProcessTimeout
        GetReaderStatus
    End Enum

    ''' <summary>
    ''' mCurrentState holds one of these values. HandleTagReport branches on it to decide what an
    ''' incoming report means, and SetState raises StatusChange whenever it changes.
    ''' </summary>
    Public Enum CtrlState As Integer
        Idle
        Initializing
        ReadingTag
        FinishRecodingTag
        RecodingTag
        KillingTag
        WritingTag
        RewritingTag
        Inventory
        GetReaderStatus
        Stopped
        Faulted
    End Enum

    ''' <summary>
    ''' Data is untyped, and each handler casts it to the type its event carries. For example,
    ''' ReadTag carries a ReadTagRequest, TagRead a List(Of TagReportData), TagsRead a List(Of
    ''' TagActivity), and the failure events a reason string.
    ''' </summary>
    Public Class CtrlEvent
        Public EventId As CtrlEventId
        Public Data As Object

        Public Sub New(ByVal EventId As CtrlEventId)
            Me.New(EventId, Nothing)
        End Sub
        Public Sub New(ByVal EventId As CtrlEventId, ByVal Data As Object)
            Me.EventId = EventId
            Me.Data = Data
        End Sub
        ''' <summary>
        ''' Yields the event name, followed by " - " and Data's text when Data is set, e.g.
        ''' "TagWriteFailed - No tag found".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim str As String = EventId.ToString()

            If (Me.Data IsNot Nothing) Then
                str &= " - " & Me.Data.ToString()

            End If

            Return str

        End Function

    End Class

    ''' <summary>
    ''' Per-antenna settings kept in mAntennaConfig. The values are not applied as stored:
    ''' BuildAntennaConfiguration snaps both to the nearest entries of the reader's tables each time
    ''' a ROSpec is built.
    ''' </summary>
    Public Class AntennaConfig
        Public TxPower_dBm As Double
        Public RxSensitivity_dBm As Integer
        Public Sub New(ByVal TxPower_dBm As Double, ByVal RxSens_dBm As Integer)
            Me.TxPower_dBm = TxPower_dBm
            RxSensitivity_dBm = RxSens_dBm
        End Sub
    End Class

    ''' <summary>
    ''' Snapshot handed out by GetAntennaStatus. All fields are value types, so the copy constructor
    ''' and Clone give an independent copy.
    ''' </summary>
    Public Class AntennaStatus
        Public Available As Boolean
        Public Active As Boolean
        Public TxPower_dBm As Double
        Public Sub New(ByVal Available As Boolean, ByVal Active As Boolean, ByVal TxPower_dBm As Double)
            Me.Available = Available
            Me.Active = Active
            Me.TxPower_dBm = TxPower_dBm
        End Sub
        Public Sub New(ByVal AntennaStatus As AntennaStatus)
            With Me
                .Available = AntennaStatus.Available
                .Active = AntennaStatus.Active
                .TxPower_dBm = AntennaStatus.TxPower_dBm

            End With

        End Sub
        Public Function Clone() As AntennaStatus
            Return New AntennaStatus(Me)

        End Function

    End Class

    ''' <summary>
    ''' One tag sighting as passed to RFIDTagsRead subscribers. It holds the EPC, antenna number and
    ''' peak RSSI, and for write activity it can also hold the write result and a TID word list.
    ''' </summary>
    Public Class TagActivity
        Public EPCTag As EPCEncoding
        Public Antenna As Integer
        Public RSSI As SByte
        Public SerializedTID As List(Of UInt16)
        Public IsWriteSuccess As Boolean = False
        Public WriteResult As C1G2WriteOpSpecResult

        Public Sub New( _
           ByVal Tag As EPCEncoding, _
           ByVal Ant As Integer, _
           ByVal RSSI As SByte)

            ' The tag is passed through EPCEncodingFactory.Create rather than stored as given, and
            ' the EPCMemory overloads build their encoding the same way.
            EPCTag = EPCEncodingFactory.Create(Tag)
            Antenna = Ant
            Me.RSSI = RSSI

        End Sub
        Public Sub New( _
           ByVal Tag As EPCMemory, _
           ByVal Ant As Integer, _
           ByVal RSSI As SByte)

            Me.New(EPCEncodingFactory.Create(Tag), Ant, RSSI)

        End Sub
        Public Sub New( _
           ByVal Tag As EPCMemory, _
           ByVal Ant As Integer, _
           ByVal RSSI As SByte, _
           ByVal SerializedTID As List(Of UInt16))

            Me.New(Tag, Ant, RSSI)

            ' A Nothing list leaves SerializedTID as Nothing. Otherwise a new list receives the
            ' elements, so later changes to the caller's list don't show up here.
            If (SerializedTID IsNot Nothing) Then
                Me.SerializedTID = New List(Of UInt16)
                Me.SerializedTID.AddRange(SerializedTID)

            End If

        End Sub
        Public Sub New( _
           ByVal Tag As EPCMemory, _
           ByVal Ant As Integer, _
           ByVal RSSI As SByte, _
           ByVal SerializedTID As List(Of UInt16), _
           ByVal WriteResult As C1G2WriteOpSpecResult)

            Me.New(Tag, Ant, RSSI, SerializedTID)
            Me.WriteResult = WriteResult

        End Sub
        Public ReadOnly Property SerializedTIDString() As String
            Get
                ' A missing list and an empty list both give Nothing rather than an empty string,
                ' so a caller only has to test for Nothing.
                If (Me.SerializedTID Is Nothing) OrElse (Me.SerializedTID.Count = 0) Then
                    Return Nothing
                Else
                    Return ArrayEx.AsString(Of UInt16)(Me.SerializedTID.ToArray(), "", "")
                End If

            End Get
        End Property

        Public Overrides Function ToString() As String
            Dim str As String = ""
            ' Any exception while formatting is swallowed and the same text as a missing tag is
            ' returned, so ToString never throws into a logger or UI.
            Try
                If Me.EPCTag IsNot Nothing Then
                    str = String.Format( _
                        "{0}" & vbCrLf & "Antenna:  {1}" & vbCrLf & "RSSI:  {2}", _
                        Me.EPCTag.ToString(), _
                        Me.Antenna, _
                        Me.RSSI _
                    )
                    If (Me.SerializedTID IsNot Nothing) Then
                        str &= (vbCrLf + "TID = " & ArrayEx.AsString(Of UInt16)(Me.SerializedTID.ToArray(), "", "") + vbCrLf)

                    End If
                    If Me.WriteResult IsNot Nothing Then
                        str &= (vbCrLf + "Write Status: " & Me.WriteResult.Result.ToString() + vbCrLf)
                    End If

                Else
                    str = "Tag is Nothing" & vbCrLf
                End If

            Catch ex As Exception
                str = "Tag is Nothing" & vbCrLf
            End Try

            Return str

        End Function
    End Class

    ''' <summary>
    ''' Tracks one antenna's single-tag read. Enable arms it with a ReadTagRequest, and the first
    ''' SetTagData while it is armed fills and completes that request. The index and dBm values are
    ''' kept alongside for GetAntennaStatus.
    ''' </summary>
    Protected Class AntennaControl
        Protected mAntennaId As Integer
        Protected mTxPowerIndex As Integer
        Protected mTxPower_dBm As Double
        Protected mAccessSpec As AccessSpec
        ''' <summary>
        ''' Manual-reset event, so IsEnabled stays true from Enable until Disable or the first
        ''' SetTagData.
        ''' </summary>
        Protected mEnabledEvent As ManualResetEvent

        Protected mReadTagRequest As ReadTagRequest
        Protected mStartReadTime As DateTime


        Public Sub New(ByVal AntennaId As Integer, ByVal TxPowerIndex As Integer, ByVal TxPower_dBm As Double)
            Me.mAntennaId = AntennaId
            Me.mTxPowerIndex = TxPowerIndex
            Me.mTxPower_dBm = TxPower_dBm
            Me.mAccessSpec = Nothing
            Me.mEnabledEvent = New ManualResetEvent(False)
            Me.mReadTagRequest = Nothing
        End Sub
        Public ReadOnly Property AntennaId() As Integer
            Get
                Return mAntennaId
            End Get
        End Property

        Public ReadOnly Property TxPowerIndex() As Integer
            Get
                Return mTxPowerIndex
            End Get
        End Property

        Public ReadOnly Property TxPower_dBm() As Double
            Get
                Return mTxPower_dBm
            End Get
        End Property

        Public ReadOnly Property IsValid() As Boolean
            Get
                Return AccessSpec Is Nothing
            End Get

        End Property

        Public Property AccessSpec() As AccessSpec
            Get
                Return mAccessSpec
            End Get
            Set(ByVal Value As AccessSpec)
                mAccessSpec = Value
            End Set
        End Property

        Public ReadOnly Property IsEnabled() As Boolean
            Get
                ' A zero timeout turns WaitOne into a non-blocking check of the event's current
                ' state.
                Return mEnabledEvent.WaitOne(0, False)

            End Get
        End Property

        ''' <summary>
        ''' The request and start time are stored before the event is set, so any caller that sees
        ''' IsEnabled true already finds a request to fill.
        ''' </summary>
        Public Sub Enable(ByVal ReadTagReq As ReadTagRequest)
            mReadTagRequest = ReadTagReq
            mStartReadTime = System.DateTime.Now
            mEnabledEvent.Set()

        End Sub

        Public Sub Disable()
            mEnabledEvent.Reset()

        End Sub

        Public Sub SetTagData(ByVal TagData As EPCMemory)

            ' Disable runs before the request is touched, so a tag arriving right after this one
            ' sees IsEnabled false and is ignored. The request is completed after its list gets
            ' exactly one entry.
            If Me.IsEnabled Then
                Me.Disable()
                ' add tag data to list
                Me.mReadTagRequest.TagDataList.Add(TagData)
                ' since we are only interested in the first tag read
                Me.mReadTagRequest.SetComplete()

            End If
        End Sub

        Protected mTotalElapsedTimes As Double = 0.0
        Protected mNumReads As Integer = 0

    End Class

    ''' <summary>
    ''' The reader's receive-sensitivity table, keyed by sensitivity value, with the reader's table
    ''' index as the stored value. The SortedList keeps keys ascending, which the nearest-match
    ''' search depends on. A key converts to dBm by adding ABSOLUTE_SENSITIVITY; for example, 20
    ''' becomes -60 dBm.
    ''' </summary>
    Protected Class RxSensitivityList
        Protected mRxSensitivityAndIndex As New SortedList(Of UInt16, UInt16)
        Protected Const ABSOLUTE_SENSITIVITY As Integer = -80

        Public ReadOnly Property Count() As Integer
            Get
                Return mRxSensitivityAndIndex.Count
            End Get

        End Property
        ''' <summary>
        ''' Looks up by index, which is the stored value, using a linear search. It returns the
        ''' first key carrying that index, or 0 when the index isn't present.
        ''' </summary>
        Default Public ReadOnly Property RxSensitivity(ByVal Index As UInt16) As UInt16
            Get
                If (mRxSensitivityAndIndex.ContainsValue(Index)) Then
                    Return mRxSensitivityAndIndex.Keys(mRxSensitivityAndIndex.IndexOfValue(Index))
                Else
                    Return 0
                End If
            End Get

        End Property
        Public ReadOnly Property RxSensitivity_dBm(ByVal Index As UInt16) As Integer
            Get
                Return ABSOLUTE_SENSITIVITY + Me.RxSensitivity(Index)
            End Get
        End Property
        Public Function FindClosestRxSensitivity(ByVal LookupRxSensitivity_dBm As Integer) As Integer
            Dim LookupRxSensitivity As UInt16
            Dim RxSensitivity As UInt16
            Dim RxSensitivity_dBm As Integer

            ' LookupRxSensitivity_dBm must be at or above ABSOLUTE_SENSITIVITY so the difference
            ' fits CUShort's 0 to 65535 range; for example, -60 dBm becomes 20 before the search
            ' and the result is shifted back by -80.
            LookupRxSensitivity = CUShort(LookupRxSensitivity_dBm - ABSOLUTE_SENSITIVITY)
            RxSensitivity = Me.FindClosestRxSensitivity(LookupRxSensitivity)
            RxSensitivity_dBm = ABSOLUTE_SENSITIVITY + RxSensitivity

            Return RxSensitivity_dBm

        End Function
        ''' <summary>
        ''' Walks keys in ascending order, and Prev always holds the largest key not above the
        ''' lookup (0 before any). Both differences below are therefore non-negative and cannot wrap
        ''' as UInt16. At the first key above the lookup, the nearer side wins and a tie goes to the
        ''' higher key. With keys 10, 20, 30 and lookup 25, 25-20 equals 30-25, so 30 is returned. A
        ''' table of one entry or none returns 0, and a lookup above every key returns the largest
        ''' key.
        ''' </summary>
        Public Function FindClosestRxSensitivity(ByVal LookupRxSensitivity As UInt16) As UInt16
            Dim PrevTxSensitivity As UInt16 = 0

            If (Me.Count <= 1) Then   ' nothing to search
                Return 0
            End If

            For Each RxSensitivity As UInt16 In mRxSensitivityAndIndex.Keys
                If (RxSensitivity > LookupRxSensitivity) Then
                    If (LookupRxSensitivity - PrevTxSensitivity) < (RxSensitivity - LookupRxSensitivity) Then
                        Return PrevTxSensitivity
                    Else
                        Return RxSensitivity
                    End If
                Else
                    PrevTxSensitivity = RxSensitivity
                End If
            Next RxSensitivity

            Return PrevTxSensitivity

        End Function
        Public Sub FindClosestRxSensitivity(ByVal LookupRxSensitivity_dBm As Integer, ByRef RxSensitivityIndex As Integer, ByRef RxSensitivity_dBm As Integer)
            Dim LookupRxSensitivity As UInt16
            Dim RxSensitivity As UInt16

            LookupRxSensitivity = CUShort(LookupRxSensitivity_dBm - ABSOLUTE_SENSITIVITY)
            RxSensitivity = 0

            Me.FindClosestRxSensitivity(LookupRxSensitivity, RxSensitivityIndex, RxSensitivity)
            RxSensitivity_dBm = ABSOLUTE_SENSITIVITY + RxSensitivity

        End Sub
        ''' <summary>
        ''' Same search as the function overload, but it also reports the matched key's reader index
        ''' through RxSensitivityIndex. Both outputs are set to 0 first and are assigned only when
        ''' the loop reaches a key above the lookup.
        ''' </summary>
        Public Sub FindClosestRxSensitivity(ByVal LookupRxSensitivity As UInt16, ByRef RxSensitivityIndex As Integer, ByRef RxSensitivity As UInt16)
            Dim RxSensIndex As UInt16
            Dim PrevRxSensIndex As UInt16
            Dim PrevRxSens, RxSens As UInt16

            RxSensitivityIndex = 0
            RxSensitivity = 0

            If (Me.Count <= 1) Then   ' nothing to search
                Return
            End If

            PrevRxSensIndex = 0
            PrevRxSens = 0
            For Each kvp As KeyValuePair(Of UInt16, UInt16) In mRxSensitivityAndIndex
                RxSensIndex = kvp.Value
                RxSens = kvp.Key
                If RxSens > LookupRxSensitivity Then
                    If (LookupRxSensitivity - PrevRxSens) < (RxSens - LookupRxSensitivity) Then
                        RxSensitivityIndex = PrevRxSensIndex
                        RxSensitivity = PrevRxSens
                    Else
                        RxSensitivityIndex = RxSensIndex
                        RxSensitivity = RxSens
                    End If
                    Exit For
                Else
                    PrevRxSensIndex = RxSensIndex
                    PrevRxSens = RxSens
                End If
            Next kvp

        End Sub
        ''' <summary>
        ''' Converts dBm to table units, snaps to the nearest key, then maps that key to the
        ''' reader's index. For example, -60 dBm becomes 20, then the nearest key, then that key's
        ''' index. A key that isn't found gives index 0.
        ''' </summary>
        Public Function GetRxSensitivityIndex(ByVal RxSensitivity_dBm As Integer) As UInt16
            Return Me.GetRxSensitivityIndex(Me.FindClosestRxSensitivity(CUShort(RxSensitivity_dBm - ABSOLUTE_SENSITIVITY)))
        End Function
        Public Function GetRxSensitivityIndex(ByVal RxSensitivity As UInt16) As UInt16
            If mRxSensitivityAndIndex.ContainsKey(RxSensitivity) Then
                Return mRxSensitivityAndIndex(RxSensitivity)
            Else
                Return 0
            End If
        End Function
        ''' <summary>
        ''' Sensitivity is the key, so SortedList.Add throws ArgumentException if the same
        ''' sensitivity appears twice. GetReaderCapabilities clears the list first so that a repeat
        ''' initialization doesn't hit keys from the last one.
        ''' </summary>
        Public Sub Add(ByVal Index As UInt16, ByVal RxSensitivity As UInt16)
            mRxSensitivityAndIndex.Add(RxSensitivity, Index)
        End Sub
        Public Sub Clear()
            mRxSensitivityAndIndex.Clear()
        End Sub

        Public Sub DebugPrint()
            Dim x As Integer
            Dim RxSensitivity As UInt16
            Dim RxSensitivity_dBm As Integer

            For Each RxSensitivity In mRxSensitivityAndIndex.Keys
                x = mRxSensitivityAndIndex(RxSensitivity)
                RxSensitivity_dBm = Me.RxSensitivity_dBm(RxSensitivity)
            Next RxSensitivity

        End Sub
    End Class

    ''' <summary>
    ''' The reader's transmit-power table, keyed by power in tenths of a dBm (300 means 30.0 dBm),
    ''' with the reader's table index as the stored value. It follows the same lookup and
    ''' nearest-match rules as RxSensitivityList.
    ''' </summary>
    Protected Class TxPowerList
        Protected mTxPowerAndIndex As New SortedList(Of UInt16, UInt16)

        Public ReadOnly Property Count() As Integer
            Get
                Return mTxPowerAndIndex.Count
            End Get

        End Property
        Default Public ReadOnly Property TxPower(ByVal Index As UInt16) As UInt16
            Get
                If (mTxPowerAndIndex.ContainsValue(Index)) Then
                    Return mTxPowerAndIndex.Keys(mTxPowerAndIndex.IndexOfValue(Index))
                Else
                    Return 0
                End If
            End Get

        End Property
        Public ReadOnly Property TxPower_dBm(ByVal Index As UInt16) As Double
            Get
                ' Divides the tenth-of-dBm key by 10.0, so a key of 305 reads as 30.5 dBm.
                Return CDbl(Me.TxPower(Index)) / 10.0
            End Get
        End Property
        ''' <summary>
        ''' Worked example: 30 dBm becomes 300. With keys 290, 295, 305 and 310, the search stops at
        ''' 305; 300-295 equals 305-300, the tie goes up, and 30.5 dBm is returned. Inputs must
        ''' round into 0 to 6553.5 dBm for CUShort.
        ''' </summary>
        Public Function FindClosestTxPower(ByVal LookupTxPower_dBm As Double) As Double
            Dim LookupTxPower As UInt16
            Dim TxPower As UInt16
            Dim TxPower_dBm As Double

            LookupTxPower = CUShort(Math.Round(LookupTxPower_dBm * 10.0, 0))  ' round here to mimic Moto range
            TxPower = Me.FindClosestTxPower(LookupTxPower)
            TxPower_dBm = CDbl(TxPower) / 10.0

            Return TxPower_dBm

        End Function
        ''' <summary>
        ''' Same invariant as the sensitivity search: PrevTxPower is never above the lookup, so the
        ''' UInt16 subtractions stay non-negative. A table with fewer than two entries returns 0.
        ''' </summary>
        Public Function FindClosestTxPower(ByVal LookupTxPower As UInt16) As UInt16
            Dim PrevTxPower As UInt16 = 0

            If (Me.Count <= 1) Then   ' nothing to search
                Return 0
            End If

            For Each TxPower As UInt16 In mTxPowerAndIndex.Keys
                If TxPower > LookupTxPower Then
                    If (LookupTxPower - PrevTxPower) < (TxPower - LookupTxPower) Then
                        Return PrevTxPower
                    Else
                        Return TxPower
                    End If
                Else
                    PrevTxPower = TxPower
                End If
            Next TxPower

            Return PrevTxPower

        End Function
        Public Sub FindClosestTxPower(ByVal LookupTxPower_dBm As Double, ByRef TxPowerIndex As Integer, ByRef TxPower_dBm As Double)
            Dim LookupTxPower As UInt16
            Dim TxPower As UInt16

            LookupTxPower = CUShort(Math.Round(LookupTxPower_dBm * 10.0, 0))  ' round here to mimic Moto range
            TxPower = 0

            Me.FindClosestTxPower(LookupTxPower, TxPowerIndex, TxPower)
            TxPower_dBm = CDbl(TxPower) / 10.0
        End Sub
        ''' <summary>
        ''' Both outputs start at 0. They take the chosen key and its reader index only when the
        ''' loop meets a key above the lookup, where Exit For ends the walk.
        ''' </summary>
        Public Sub FindClosestTxPower(ByVal LookupTxPower As UInt16, ByRef TxPowerIndex As Integer, ByRef TxPower As UInt16)
            Dim TxPwrIndex As UInt16
            Dim PrevTxPowerIndex As UInt16
            Dim PrevTxPower, TxPwr As UInt16

            TxPowerIndex = 0
            TxPower = 0

            If Me.Count <= 1 Then   ' nothing to search
                Return
            End If

            PrevTxPowerIndex = 0
            PrevTxPower = 0
            For Each kvp As KeyValuePair(Of UInt16, UInt16) In mTxPowerAndIndex
                TxPwrIndex = kvp.Value
                TxPwr = kvp.Key
                If TxPwr > LookupTxPower Then
                    If (LookupTxPower - PrevTxPower) < (TxPwr - LookupTxPower) Then
                        TxPowerIndex = PrevTxPowerIndex
                        TxPower = PrevTxPower
                    Else
                        TxPowerIndex = TxPwrIndex
                        TxPower = TxPwr
                    End If
                    Exit For
                Else
                    PrevTxPowerIndex = TxPwrIndex
                    PrevTxPower = TxPwr
                End If
            Next kvp

        End Sub
        ''' <summary>
        ''' Chains rounding, nearest-key search and index lookup into one step.
        ''' SetReaderConfiguration and BuildAntennaConfiguration use it to turn a requested dBm into
        ''' the index the RFTransmitter parameter carries.
        ''' </summary>
        Public Function GetTxPowerIndex(ByVal TxPower_dBm As Double) As UInt16
            Return Me.GetTxPowerIndex(Me.FindClosestTxPower(CUShort(Math.Round(TxPower_dBm * 10.0, 0))))  ' round to mimic Motorola range
        End Function
        Public Function GetTxPowerIndex(ByVal TxPower As UInt16) As UInt16
            If mTxPowerAndIndex.ContainsKey(TxPower) Then
                Return mTxPowerAndIndex(TxPower)
            Else
                Return 0
            End If
        End Function
        ''' <summary>
        ''' Keyed on power, so a power value repeated in the reader's table makes Add throw; Clear
        ''' must run before refilling.
        ''' </summary>
        Public Sub Add(ByVal Index As UInt16, ByVal TxPower As UInt16)
            mTxPowerAndIndex.Add(TxPower, Index)
        End Sub
        Public Sub Clear()
            mTxPowerAndIndex.Clear()
        End Sub

        Public Sub DebugPrint()
            Dim x As Integer
            Dim TxPower As UInt16
            Dim TxPower_dBm As Double

            For Each TxPower In mTxPowerAndIndex.Keys
                x = mTxPowerAndIndex(TxPower)
                TxPower_dBm = CDbl(TxPower) / 10.0
            Next TxPower

        End Sub
    End Class

    ''' <summary>
    ''' One write or rewrite job. It holds the data to write, the antenna, whether to use the
    ''' rewrite access spec, and Timeout_ms, which becomes the AISpec duration of the ROSpec that
    ''' carries out the write.
    ''' </summary>
    Protected Class WriteTagRequest
        Public AntennaId As UInt16
        Public ReWrite As Boolean
        Public TagData As EPCEncoding
        Public Timeout_ms As UInt32

        Public Sub New(ByVal AntennaId As UInt16, _
           ByVal TagData As EPCEncoding, _
           ByVal ReWrite As Boolean, _
           ByVal Timeout_ms As UInt32)

            Me.AntennaId = AntennaId
            Me.TagData = EPCEncodingFactory.Create(TagData)
            Me.ReWrite = ReWrite
            Me.Timeout_ms = Timeout_ms

        End Sub
        ''' <summary>
        ''' HandleWriteTagRequest uses this constructor so that mWriteTagReq is its own object,
        ''' separate from the request held in the queued CtrlEvent.
        ''' </summary>
        Public Sub New(ByVal NewValue As WriteTagRequest)
            With Me
                .AntennaId = NewValue.AntennaId
                .TagData = EPCEncodingFactory.Create(NewValue.TagData)
                .ReWrite = NewValue.ReWrite
                .Timeout_ms = NewValue.Timeout_ms

            End With
        End Sub

    End Class

    ''' <summary>
    ''' A timed read. DurationTime_ms sets the AISpec duration of the read ROSpec. Completion is
    ''' signalled through a manual-reset event that callers can poll, wait on with a timeout, or
    ''' combine with other handles through WaitHandle.
    ''' </summary>
    Protected Class ReadTagRequest
        Public AntennaId As Integer
        Public TagDataList As List(Of EPCMemory)
        Public DurationTime_ms As UInt32 = 0UI

        Public Sub New(ByVal DurationTime_ms As UInt32)
            Me.DurationTime_ms = DurationTime_ms
            Me.TagDataList = New List(Of EPCMemory)
            Me.mReadCompleteEvent = New ManualResetEvent(False)
        End Sub

        ''' <summary>
        ''' Once SetComplete runs, the event stays set, so IsComplete stays true for the rest of the
        ''' request's life.
        ''' </summary>
        Public ReadOnly Property IsComplete() As Boolean
            Get
                Return mReadCompleteEvent.WaitOne(0, False)
            End Get
        End Property

        Public ReadOnly Property WaitHandle() As WaitHandle
            Get
                Return mReadCompleteEvent
            End Get

        End Property

        Public Function WaitForComplete(ByVal Timeout_ms As Integer) As Boolean
            Return mReadCompleteEvent.WaitOne(Timeout_ms, False)
        End Function

        Public Sub SetComplete()
            mReadCompleteEvent.Set()
        End Sub

        Protected mReadCompleteEvent As ManualResetEvent
    End Class

    ''' <summary>
    ''' Describes one kill job: target tag, antenna and password. It uses the same manual-reset
    ''' completion pattern as ReadTagRequest.
    ''' </summary>
    Protected Class KillTagRequest
        Public AntennaId As UInt16
        Public TagToKill As EPCEncoding
        Public KillPassword As UInt32
        Public TagDataList As List(Of EPCMemory)

        Public Sub New(ByVal AntennaId As UInt16, ByVal TagToKill As EPCEncoding, ByVal KillPassword As UInt32)
            Me.AntennaId = AntennaId
            Me.TagToKill = EPCEncodingFactory.Create(TagToKill)
            Me.KillPassword = KillPassword
            Me.mKillCompleteEvent = New ManualResetEvent(False)
        End Sub

        Public ReadOnly Property IsComplete() As Boolean
            Get
                Return mKillCompleteEvent.WaitOne(0, False)
            End Get
        End Property

        Public ReadOnly Property WaitHandle() As WaitHandle
            Get
                Return mKillCompleteEvent
            End Get

        End Property

        Public Function WaitForComplete(ByVal Timeout_ms As Integer) As Boolean
            Return mKillCompleteEvent.WaitOne(Timeout_ms, False)
        End Function

        Public Sub SetComplete()
            mKillCompleteEvent.Set()
        End Sub

        Protected mKillCompleteEvent As ManualResetEvent
    End Class

    ''' <summary>
    ''' Pairs an AccessSpec with a response counter, which IncrementResponse raises by one per call
    ''' and the constructor starts at 0.
    ''' </summary>
    Protected Class FinishSpec
        Public ASpec As AccessSpec
        Public NumResponses As Integer = 0
        Public Sub New(ByVal ASpec As AccessSpec)

            Me.ASpec = ASpec
            Me.NumResponses = 0

        End Sub

        Public Sub IncrementResponse()
            NumResponses += 1
        End Sub
    End Class

    ''' <summary>
    ''' A SortedList keyed by AccessSpecID. Add wraps each spec in a FinishSpec, so a second Add
    ''' with an ID already present throws.
    ''' </summary>
    Protected Class AccessSpecManager
        Inherits SortedList(Of UInt32, FinishSpec)
        Private LastAccessSpecId As UInt32 = 1000UI

        Public Sub New()

        End Sub

        Public Overloads Sub Add(ByVal Spec As AccessSpec)
            Me.Add(Spec.AccessSpecID, New FinishSpec(Spec))
        End Sub

        ''' <summary>
        ''' ContainsKey is checked first, so removing a spec that isn't tracked does nothing.
        ''' </summary>
        Public Sub RemoveAccessSpec(ByVal Spec As AccessSpec)
            If Me.ContainsKey(Spec.AccessSpecID) Then
                Me.Remove(Spec.AccessSpecID)
            End If

        End Sub

        ''' <summary>
        ''' The counter starts at 1000, so the first call returns 1001. When the counter reaches
        ''' UInt32.MaxValue it is set to 1 and then incremented, so the next ID is 2; after the
        ''' wrap, 0 and 1 are never handed out.
        ''' </summary>
        Public Function NextAvailableAccessSpecId() As UInt32
            If LastAccessSpecId = UInt32.MaxValue Then
                LastAccessSpecId = 1UI

            End If
            LastAccessSpecId += 1UI

            Return LastAccessSpecId

        End Function

    End Class

    ''' <summary>
    ''' Event signatures. Every one except ConnectionStatusChanged passes the LLRPControl as sender;
    ''' ConnectionStatusChanged carries only the new connected flag.
    ''' </summary>
    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)
    Public Delegate Sub InventoryTagReadDelegate(ByVal sender As LLRPControl, ByVal Tag As TagActivity)
    Public Delegate Sub RFIDTagsReadDelegate(ByVal sender As LLRPControl, ByVal TagList As List(Of TagActivity))
    Public Delegate Sub StatusChangeDelegate(ByVal sender As LLRPControl, ByVal Status As CtrlState)
    Public Delegate Sub WriteDataResponseDelegate(ByVal sender As LLRPControl, _
        ByVal Status As Boolean, _
        ByVal DataWritten As EPCEncoding, _
        ByVal FailedMsg As String)
    Public Delegate Sub KillTagResponseDelegate(ByVal sender As LLRPControl, _
        ByVal TagKilled As EPCEncoding, _
        ByVal Status As Boolean, _
        ByVal FailedMsg As String)
    Public Delegate Sub RFIDProcessTimeoutDelegate(ByVal sender As LLRPControl)

#End Region

#Region " Data Members "

    ''' <summary>
    ''' Every ROSpec built here uses this one ID. Each handler therefore deletes all specs before
    ''' adding its ROSpec, which keeps at most one spec with this ID on the reader.
    ''' </summary>
    Protected Const ROSPEC_ID As UInt32 = 14220UI

    Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 10000
    Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
    Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 60000

    ''' <summary>
    ''' Time between liveness probes in ThreadMain's wait loop. At the default, a probe runs about
    ''' once a minute while no events arrive.
    ''' </summary>
    Protected mWakeupInterval As Integer = DEFAULT_WAKEUP_INTERVAL_MS
    Protected mWasConnected As Boolean = False

    Protected Const MAX_ANTENNAS As Integer = 4

    Protected mLLRPComm As LLRPComm
    Protected mIPAddress As String
    Protected mPortName As String
    Protected mBaudRate As Integer
    Protected mId As String = Nothing
    Protected mMfrNameCode As UInt32
    Protected mModelNameCode As UInt32
    Protected mFirmwareVersion As String
    Protected mNumAntennas As Integer

    Protected mTxPowerList As New TxPowerList
    Protected mRxSensitivityList As New RxSensitivityList
    Protected mROSpec As ROSpec
    ''' <summary>
    ''' Capacity is Int32.MaxValue. Public callers, the report callback and the handlers themselves
    ''' all enqueue here, and only ThreadMain dequeues.
    ''' </summary>
    Protected mEventQueue As BlockingQueue(Of CtrlEvent)
    ''' <summary>
    ''' HandleTagReport reads this to interpret each report. It is changed through SetState so that
    ''' StatusChange subscribers stay in step.
    ''' </summary>
    Protected mCurrentState As CtrlState = CtrlState.Idle
    ''' <summary>
    ''' Default power and sensitivity that SetReaderConfiguration applies reader-wide during
    ''' initialization, before any per-antenna values are used.
    ''' </summary>
    Protected mTxPower_dBm As Double = 30
    Protected mRxSensitivity_dBm As Integer = -60
    ''' <summary>
    ''' Per-antenna settings keyed by one-based antenna ID. Because the list is sorted, the antenna
    ''' IDs in each built AISpec come out in ascending order.
    ''' </summary>
    Protected mAntennaConfig As New SortedList(Of Integer, AntennaConfig)
    Protected mAntennaControlList As New SortedList(Of Integer, AntennaControl)

    Protected Const KILL_PASSWORD As UInt32 = &HDEADC0DEUI


    Protected Shared ReadOnly ZERO_ACCESS_PASSWORD_ARRAY As UInt16() = New UInt16() {&H0US, &H0US}
    ''' <summary>
    ''' Two zero words that BuildKillAccessSpec writes to the reserved bank ahead of the kill
    ''' command.
    ''' </summary>
    Protected Shared ReadOnly ZERO_ACCESS_PASSWORD_LIST As New List(Of UInt16)(ZERO_ACCESS_PASSWORD_ARRAY)

    ' data from current write tag request
    Protected mWriteTagReq As WriteTagRequest
    Protected mTagToWrite As String
    Protected mCorrectNumWordsToWrite As UInt16
    Protected mAccessSpec As AccessSpec
    Protected mTagToKill As EPCEncoding
    Protected mRecodeCount As Integer
    Protected mSpecManager As AccessSpecManager
    ''' <summary>
    ''' Auto-reset events that acknowledge stop requests: the cancel and stop handlers set them, and
    ''' the WithWait methods block on them. One Set releases one wait, and a Set with no waiter
    ''' stays pending until the next wait.
    ''' </summary>
    Protected mReadTagStopped As AutoResetEvent
    Protected mWriteTagStopped As AutoResetEvent
    Protected mKillTagStopped As AutoResetEvent

#End Region

#Region " Properties "

    Protected Const ThreadSleep As Integer = 250

#End Region

#Region " Events "

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event InventoryTagRead As InventoryTagReadDelegate
    Public Event RFIDTagsRead As RFIDTagsReadDelegate
    Public Event StatusChange As StatusChangeDelegate
    Public Event WriteDataResponse As WriteDataResponseDelegate
    Public Event KillTagResponse As KillTagResponseDelegate
    Public Event RFIDProcessTimeout As RFIDProcessTimeoutDelegate

#End Region

#Region " Methods "

    ''' <summary>
    ''' Registers the message and parameter factories from the imported LLRP extension namespace
    ''' once for the type, before any instance talks to a reader.
    ''' </summary>
    Shared Sub New()
        RenleTro.RFID.Motorola.LLRP.MessageFactory.Register()
        RenleTro.RFID.Motorola.LLRP.ParameterFactory.Register()
    End Sub

    ''' <summary>
    ''' Only records the address and creates the queue and stop events. Connecting happens later, on
    ''' the control thread, inside ThreadMain.
    ''' </summary>
    Public Sub New(ByVal IPAddress As String)
        mIPAddress = IPAddress
        mEventQueue = New BlockingQueue(Of CtrlEvent)(Int32.MaxValue)
        mReadTagStopped = New AutoResetEvent(False)
        mWriteTagStopped = New AutoResetEvent(False)
        mKillTagStopped = New AutoResetEvent(False)

    End Sub

    Public Property IPAddress() As String
        Get
            Return mIPAddress

        End Get
        Set(ByVal Value As String)
            mIPAddress = Value

        End Set
    End Property

    ''' <summary>
    ''' A Nothing mLLRPComm counts as disconnected, which is the state PerformDisconnect leaves
    ''' behind, so the next ThreadMain pass reconnects.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            If mLLRPComm Is Nothing OrElse mLLRPComm.IsConnected = False Then
                Return False
            Else
                Return True
            End If
        End Get

    End Property

    Public ReadOnly Property Id() As String
        Get
            Return mId
        End Get
    End Property

    ''' <summary>
    ''' Maps the numeric manufacturer code read from the reader's capabilities to text. Code 0, the
    ''' value before capabilities are read, shows N/A, and codes not listed show as the decimal
    ''' number.
    ''' </summary>
    Public ReadOnly Property MfrName() As String
        Get
            Select Case mMfrNameCode
                Case 0
                    Return "N/A"
                Case 674
                    Return "Samsys"
                Case 811
                    Return "Motorola"
                Case Else
                    Return mMfrNameCode.ToString()
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Same pattern for the model code. Before capabilities are read it shows N/A, and unlisted
    ''' codes fall back to the decimal number.
    ''' </summary>
    Public ReadOnly Property ModelName() As String
        Get
            Select Case mModelNameCode
                Case 0
                    Return "N/A"
                Case 666
                    Return "Samsys"
                Case 10007
                    Return "Motorola Greenview"
                Case 7506
                    Return "Motorola Slingshot"
                Case 10221
                    Return "Motorola Musket"
                Case 10225
                    Return "Motorola Wildstar RST"
                Case 10227
                    Return "Motorola Wildstar RSX220HD"
                Case Else
                    Return mModelNameCode.ToString()

            End Select
        End Get
    End Property

    Public ReadOnly Property FirmwareVersion() As String
        Get
            If Not String.IsNullOrEmpty(mFirmwareVersion) Then
                Return mFirmwareVersion
            Else
                Return "N/A"
            End If
        End Get
    End Property

    Public ReadOnly Property NumAntennas() As Integer
        Get
            Return mNumAntennas
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Reader Control Thread"
        End Get
    End Property

    Public ReadOnly Property IsIdle() As Boolean
        Get
            ' we are idle if we are not reading, writing, working, or recoding tags
            Return mCurrentState = CtrlState.Idle
        End Get
    End Property

#Region " Methods to Manage Antenna Configuration "

    Public Sub ClearAntennaConfiguration()
        mAntennaConfig.Clear()

    End Sub

    ''' <summary>
    ''' Determine if the given AntennaId is a valid antenna number
    ''' </summary>
    ''' <param name="AntennaId">The Antenna Id (one-based)</param>
    ''' <returns>True if the antenna numbers is within the range of the available number of antennas.</returns>
    ''' <remarks></remarks>
    Public Function IsValidAntennaId(ByVal AntennaId As Integer) As Boolean
        ' IDs are one-based, so valid values run from 1 to mNumAntennas, which
        ' GetReaderCapabilities caps at MAX_ANTENNAS. Before initialization mNumAntennas is 0, so
        ' no ID passes.
        Return (1 <= AntennaId AndAlso AntennaId <= mNumAntennas)
    End Function

    ''' <summary>
    ''' Set the antenna transmit power and receive sensitivity
    ''' </summary>
    ''' <param name="AntennaId">The antenna number (one-based) of the configured antenna</param>
    ''' <remarks></remarks>
    Public Sub SetAntennaConfiguration(ByVal AntennaId As Integer, ByVal TxPower_dBm As Double, ByVal RxSensitivity_dBm As Integer)
        ' Updates an existing entry in place or adds a new one. The change reaches the reader only
        ' when a later operation builds a ROSpec from mAntennaConfig.
        If mAntennaConfig.ContainsKey(AntennaId) Then
            mAntennaConfig(AntennaId).TxPower_dBm = TxPower_dBm
            mAntennaConfig(AntennaId).RxSensitivity_dBm = RxSensitivity_dBm
        Else
            mAntennaConfig.Add(AntennaId, New AntennaConfig(TxPower_dBm, RxSensitivity_dBm))
        End If
    End Sub

    ''' <summary>
    ''' Get the antenna transmit power
    ''' </summary>
    ''' <param name="AntennaId">The antenna number (one-based) of the antenna</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAntennaTxPower(ByVal AntennaId As Integer) As Double
        ' An antenna with no stored configuration reports 0; GetAntennaRxSensitivity below does
        ' the same.
        If mAntennaConfig.ContainsKey(AntennaId) Then
            Return mAntennaConfig(AntennaId).TxPower_dBm
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Get the antenna receive sensitivity
    ''' </summary>
    ''' <param name="AntennaId">The antenna number (one-based)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAntennaRxSensitivity(ByVal AntennaId As Integer) As Integer
        If mAntennaConfig.ContainsKey(AntennaId) Then
            Return mAntennaConfig(AntennaId).RxSensitivity_dBm
        Else
            Return 0
        End If
    End Function

#End Region

    ''' <summary>
    ''' Returns Nothing when mAntennaControlList has no entry for the ID, so callers must check the
    ''' result before using it.
    ''' </summary>
    Public Function GetAntennaStatus(ByVal AntennaId As Integer) As AntennaStatus
        Dim status As AntennaStatus = Nothing
        Dim Ant As AntennaControl

        If mAntennaControlList.ContainsKey(AntennaId) Then
            Ant = mAntennaControlList(AntennaId)
            If Ant IsNot Nothing Then
                status = New AntennaStatus(Ant.IsValid, Ant.IsEnabled, Ant.TxPower_dBm)
            End If
        End If

        Return status

    End Function

    Public Sub ReadTag()
        ' Uses a default read window of 1000 ms.
        Me.ReadTag(1000)

    End Sub

    ''' <summary>
    ''' Only queues the request. ThreadMain later sets ReadingTag and turns DurationTime_ms into the
    ''' AISpec duration of the read ROSpec.
    ''' </summary>
    Public Sub ReadTag(ByVal Timeout_ms As UInt16)
        Dim e As ReadTagRequest = New ReadTagRequest(Timeout_ms)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTag, e))

    End Sub

    Public Function StopReadTagWithWait( _
       Optional ByVal Timeout_ms As Integer = 1500) As Boolean

        Dim IsStopped As Boolean = False

        ' The cancel is queued, so the wait also covers the time until ThreadMain reaches it and
        ' HandleCancelReadTagRequest sets mReadTagStopped.
        Me.StopReadTag()
        If mReadTagStopped.WaitOne(Timeout_ms, False) Then
            IsStopped = True
        Else
            AppLogger.LogMsgUncond(LogLevel.ERROR, _
              "LLRPCtrl: failed to stop reading tags" _
               )
        End If

        Return IsStopped

    End Function

    Public Sub StopReadTag()
        ' Goes through CancelReadTag, which sets Idle first; reports still in flight are then
        ' discarded by HandleTagReport.
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.CancelReadTag))
    End Sub

    Public Sub StartReadTag(ByVal TimeOut_ms As Integer)
        ' Starts a continuous inventory through ReadTagStart, which sets the Inventory state and
        ' builds the ROSpec through the overload without a duration.
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStart))
    End Sub

    Public Function StopInventoryWithWait(ByVal Timeout_ms As Integer) As Boolean
        Dim IsStopped As Boolean = False

        ' Inventory stops through the same CancelReadTag path as a timed read, so this waits on
        ' mReadTagStopped as well.
        Me.StopInventory()
        If mReadTagStopped.WaitOne(Timeout_ms, False) Then
            IsStopped = True
        Else
            AppLogger.LogMsg(LogLevel.WARNING, _
             "LLRPCtrl: failed to stop reading tags" _
               )
        End If

        Return IsStopped
    End Function

    Public Sub StopInventory()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.CancelReadTag))
    End Sub

    ''' <summary>
    ''' The write and rewrite starters differ only in the ReWrite flag and event ID. ReWrite selects
    ''' BuildTagReWriteAccessSpec later, and its event sets the RewritingTag state.
    ''' </summary>
    Public Sub StartWriteTag(ByVal AntennaId As UInt16, _
       ByVal TimeOut_ms As UInt32, _
       ByVal TagData As EPCEncoding)

        Dim wtr As New WriteTagRequest(AntennaId, TagData, False, TimeOut_ms)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStart, wtr))

    End Sub

    Public Sub StartReWriteTag(ByVal AntennaId As UInt16, _
       ByVal TimeOut_ms As UInt32, _
       ByVal TagData As EPCEncoding)

        Dim wtr As New WriteTagRequest(AntennaId, TagData, True, TimeOut_ms)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReWriteTagStart, wtr))

    End Sub

    Public Function StopWriteTagWithWait( _
       Optional ByVal Timeout_ms As Integer = 1500) As Boolean

        Dim IsStopped As Boolean = False

        ' WriteTagStop leads to HandleRecodeTagStop, which deletes the specs and then sets
        ' mWriteTagStopped.
        Me.StopWriteTag()
        If mWriteTagStopped.WaitOne(Timeout_ms, False) Then
            IsStopped = True
        Else
            AppLogger.LogMsgUncond(LogLevel.ERROR, _
              "LLRPCtrl: failed to stop reading tags" _
               )
        End If

        Return IsStopped

    End Function

    Public Sub StopWriteTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStop))
    End Sub

    Public Sub StartKillTag(ByVal TimeOut_ms As Integer, ByVal AntennaId As UInt16, ByVal TagToKill As EPCEncoding)
        ' The request carries KILL_PASSWORD together with the target tag and antenna that
        ' HandleKillTagRequest uses.
        Dim ktr As New KillTagRequest(AntennaId, TagToKill, KILL_PASSWORD)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.KillTag, ktr))

    End Sub

    Public Function StopKillTagWithWait( _
       Optional ByVal Timeout_ms As Integer = 1500) As Boolean

        Dim IsStopped As Boolean = False

        ' Released by HandleCancelKillTagRequest. HandleKillTagResponse also queues CancelKillTag
        ' by itself, which sets the same event.
        Me.StopKillTag()
        If mKillTagStopped.WaitOne(Timeout_ms, False) Then
            IsStopped = True
        Else
            AppLogger.LogMsgUncond(LogLevel.ERROR, _
              "LLRPCtrl: failed to stop reading tags" _
               )
        End If

        Return IsStopped

    End Function


    Public Sub StopKillTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.CancelKillTag))
    End Sub

#Region " Reader Control Thread "

    ''' <summary>
    ''' Each pass does a 50 ms shutdown check, then either attempts a reconnect or drains the queue
    ''' and waits for new work. An exception is logged and sets Faulted, and the loop carries on, so
    ''' one failing handler doesn't end the thread.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        Dim Shutdown As Boolean = False
        Dim NextConnectionCheck As DateTime = Now
        Dim WakeUp As Boolean = False

        Do
            Try
                If ShutdownEvent.WaitOne(50, False) = True Then
                    Shutdown = True
                Else
                    If IsConnected = False Then
                        PerformReconnect()

                    Else
                        ' Handlers can enqueue follow-up events such as TagsRead, TagWritten,
                        ' WriteTagStop or CancelKillTag. This loop runs until the queue is empty,
                        ' so those follow-ups are handled in the same pass.
                        Do While mEventQueue.IsEmpty = False
                            HandleEvent(mEventQueue.Dequeue())
                        Loop

                        WakeUp = False
                        ' wait for events while detecting disconnects
                        NextConnectionCheck = Now.AddMilliseconds(mWakeupInterval)
                        Do
                            ' WakeUp is True here whenever the wait should end: shutdown was
                            ' signalled, an event was queued, or the connection check below is
                            ' due. Each pass waits up to 500 ms for shutdown and then up to 500 ms
                            ' for the queue.
                            WakeUp = ShutdownEvent.WaitOne(500, False)
                            If (Not WakeUp) AndAlso (Not mEventQueue.WaitDequeue.WaitOne(500, False)) Then
                                WakeUp = False
                            Else
                                WakeUp = True
                            End If

                            'Check connection
                            If Now.CompareTo(NextConnectionCheck) > 0 Then
                                WakeUp = True
                                ' GetSupportedVersion serves as a liveness probe. On failure the
                                ' state becomes Faulted and PerformDisconnect clears mLLRPComm;
                                ' WakeUp, already True, ends the wait, so the outer loop sees
                                ' IsConnected False and reconnects.
                                If Not mLLRPComm.GetSupportedVersion(1, 1) Then
                                    SetState(CtrlState.Faulted)
                                    PerformDisconnect()

                                End If

                            End If

                        Loop While WakeUp = False

                    End If

                End If

            Catch ex As Exception
                SetState(CtrlState.Faulted)
                AppLogger.LogMsg(LogLevel.ERROR, _
                   "LLRPControl: Error in ThreadMain ""{0}""", _
                   ex.Message _
                )

            End Try

        Loop Until Shutdown = True

        ' cleanly disconnect from reader
        PerformDisconnect()
        ' The disconnect above raises ConnectionStatusChanged(False) before this final
        ' StatusChange to Stopped.
        SetState(CtrlState.Stopped)

    End Sub

    ''' <summary>
    ''' For request events the state is set before the handler runs, so reports that arrive during
    ''' the handler are read in the new state. InventoryStop is the exception: it sets Idle after
    ''' its handler.
    ''' </summary>
    Private Sub HandleEvent(ByVal ce As CtrlEvent)
        Select Case ce.EventId
            Case CtrlEventId.ReadTag
                SetState(CtrlState.ReadingTag)
                HandleReadTagRequest(TryCast(ce.Data, ReadTagRequest))

            Case CtrlEventId.CancelReadTag
                SetState(CtrlState.Idle)
                HandleCancelReadTagRequest(TryCast(ce.Data, ReadTagRequest))

            Case CtrlEventId.TagRead
                HandleTagReport(TryCast(ce.Data, List(Of TagReportData)))

            Case CtrlEventId.KillTag
                SetState(CtrlState.KillingTag)
                HandleKillTagRequest(TryCast(ce.Data, KillTagRequest))

            Case CtrlEventId.CancelKillTag
                SetState(CtrlState.Idle)
                HandleCancelKillTagRequest(TryCast(ce.Data, KillTagRequest))

            Case CtrlEventId.TagKilled
                ' TagKilled carries the killed EPC. TagKillFailed carries the reason text, passed
                ' on as FailedMsg with Nothing for the tag.
                RaiseEvent KillTagResponse(Me, TryCast(ce.Data, EPCEncoding), True, Nothing)

            Case CtrlEventId.TagKillFailed
                RaiseEvent KillTagResponse(Me, Nothing, False, ce.Data.ToString())

            Case CtrlEventId.ReadTagStart
                SetState(CtrlState.Inventory)
                HandleReadTagStart()

            Case CtrlEventId.TagsRead
                RaiseEvent RFIDTagsRead(Me, TryCast(ce.Data, List(Of TagActivity)))


            Case CtrlEventId.InventoryStop
                HandleInventoryStop()
                SetState(CtrlState.Idle)

            Case CtrlEventId.WriteTagStart
                SetState(CtrlState.WritingTag)
                HandleWriteTagRequest(DirectCast(ce.Data, WriteTagRequest))

            Case CtrlEventId.ReWriteTagStart

                SetState(CtrlState.RewritingTag)
                HandleWriteTagRequest(DirectCast(ce.Data, WriteTagRequest))

            Case CtrlEventId.TagWritten
                ' StopWriteTag only queues WriteTagStop, so WriteDataResponse subscribers run
                ' while the state is still WritingTag or RewritingTag. Idle follows when that stop
                ' is dequeued later in the same drain.
                StopWriteTag()
                RaiseEvent WriteDataResponse(Me, True, TryCast(ce.Data, EPCEncoding), Nothing)

            Case CtrlEventId.TagWriteFailed
                StopWriteTag()
                RaiseEvent WriteDataResponse(Me, False, Nothing, ce.Data.ToString())

            ' All three stop IDs share one path: set Idle, delete the reader's specs, and signal
            ' mWriteTagStopped.
            Case CtrlEventId.RecodeTagStop, CtrlEventId.WriteTagStop, CtrlEventId.ReWriteTagStop
                SetState(CtrlState.Idle)
                HandleRecodeTagStop()

        End Select

    End Sub

    Protected Sub SetState(ByVal NewState As CtrlState)

        If mCurrentState <> NewState Then
            ' Handlers are raised only on a real change. They run before mCurrentState is
            ' assigned, and the value passed to them is the new state.
            RaiseEvent StatusChange(Me, NewState)

        End If
        mCurrentState = NewState

    End Sub


#Region "Connect/Reconnect"

    ''' <summary>
    ''' Prefers the IP address and falls back to the serial port only when no address is set. On a
    ''' failed connect it sleeps ThreadSleep, so together with ThreadMain's 50 ms shutdown check,
    ''' retries come roughly every 300 ms.
    ''' </summary>
    Private Sub PerformReconnect()

        Dim Success As Boolean

        SetState(CtrlState.Initializing)

        ' open socket with reader
        Success = False
        If Not String.IsNullOrEmpty(mIPAddress) Then
            Success = Connect(mIPAddress)

        ElseIf Not String.IsNullOrEmpty(mPortName) Then
            Success = Connect(mPortName, mBaudRate)

        End If

        If Success = False Then
            SetState(CtrlState.Faulted)

            ' sleep
            Thread.Sleep(ThreadSleep)

        Else
            ' A reader is reported as connected only after InitDevice succeeds. If InitDevice
            ' fails, the link is torn down while the state stays Initializing, and the next pass
            ' tries again.
            Success = InitDevice()

            If Success Then
                mWasConnected = True
                RaiseEvent ConnectionStatusChanged(True)
                SetState(CtrlState.Idle)

            Else
                PerformDisconnect()

            End If

        End If

    End Sub

    Private Sub PerformDisconnect()
        RaiseEvent ConnectionStatusChanged(False)

        ' Handlers are detached before ResetDevice so that reports produced by the reset aren't
        ' queued. Clearing mLLRPComm afterwards makes Connect build a fresh object and attach its
        ' handlers exactly once.
        If mLLRPComm IsNot Nothing Then
            'Detach from events
            RemoveHandler mLLRPComm.OnRoAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
            RemoveHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
            RemoveHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive

            'Is Connected
            If mLLRPComm.IsConnected Then
                ResetDevice()
                mLLRPComm.Disconnect()
            End If

            mLLRPComm = Nothing

        End If

    End Sub

    ''' <summary>
    ''' An existing LLRPComm is disconnected and reused. Handlers are attached only when the object
    ''' is created, so reuse never attaches them twice; the IP overload below behaves the same.
    ''' </summary>
    Private Function Connect(ByVal PortName As String, ByVal BaudRate As Integer) As Boolean

        If mLLRPComm Is Nothing Then
            mLLRPComm = New LLRPComm
            AddHandler mLLRPComm.OnRoAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
            AddHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
            AddHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive
        Else
            mLLRPComm.Disconnect()

        End If

        Return mLLRPComm.ConnectSerialAndWait(PortName, BaudRate)
    End Function

    Private Function Connect(ByVal IPAddress As String) As Boolean

        If mLLRPComm Is Nothing Then
            mLLRPComm = New LLRPComm
            AddHandler mLLRPComm.OnRoAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
            AddHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
            AddHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive

        Else
            mLLRPComm.Disconnect()

        End If

        Return mLLRPComm.ConnectAndWait(IPAddress)
    End Function

    ''' <summary>
    ''' The order matters. The reset clears leftover specs, then capabilities fill mTxPowerList and
    ''' mRxSensitivityList, which SetReaderConfiguration needs to turn the default dBm values into
    ''' indexes. A reader reporting no antennas or an empty power table ends initialization before
    ''' configuration.
    ''' </summary>
    Protected Function InitDevice() As Boolean

        Dim ok As Boolean

        ' Cleared up front so that antenna data from a previous connection never survives a failed
        ' re-initialization.
        mNumAntennas = 0
        mAntennaControlList.Clear()

        ok = ResetDevice()

        If ok Then
            ok = GetReaderIdentification()

        End If

        If ok Then
            ok = GetReaderCapabilities()

        End If

        If ok Then
            ok = mNumAntennas > 0 AndAlso mTxPowerList.Count > 0

        End If

        If ok Then
            ok = SetReaderConfiguration()

        End If

        If ok Then
            ok = mLLRPComm.EnableEventsAndReports()

        End If

        Return ok

    End Function

    ''' <summary>
    ''' Restores factory defaults first, then deletes any remaining specs. This runs both during
    ''' initialization and just before a disconnect.
    ''' </summary>
    Protected Function ResetDevice() As Boolean

        Dim ok As Boolean

        ok = mLLRPComm.ResetToFactoryDefaults()

        If ok Then
            ok = DeleteAllSpecs()

        End If

        Return ok

    End Function
    Protected Function GetReaderIdentification() As Boolean

        Dim Params As List(Of Parameter) = Nothing
        Dim p As Parameter
        Dim Ident As Identification

        ' Each Identification parameter overwrites mId, so the last one in the list wins. The ID
        ' bytes are joined with ":" for every type, and the third ArrayEx argument differs per
        ' type.
        If mLLRPComm.GetReaderConfig(GetReaderConfigRequestedData.Identification, Params, 0, 0, 0) Then
            For Each p In Params
                Select Case p.Type
                    Case ParameterType.Identification
                        Ident = DirectCast(p, Identification)
                        Select Case Ident.IDType
                            Case IdentificationType.EPC
                                mId = ArrayEx.AsString(Of Byte)(Ident.ReaderID.ToArray(), ":", "0")

                            Case IdentificationType.MACAddress
                                mId = String.Format( _
                                    "MAC Address - {0}", _
                                      ArrayEx.AsString(Of Byte)(Ident.ReaderID.ToArray(), ":", "") _
                                )

                            Case Else
                                mId = ArrayEx.AsString(Of Byte)(Ident.ReaderID.ToArray(), ":", "#")

                        End Select

                End Select

            Next p

            Return True

        Else
            AppLogger.LogMsg(LogLevel.ERROR, _
               "ProGalaxyCtrl:  mLLRPComm.GetReaderConfig ""{0}""" _
                 )

            Return False

        End If

    End Function

    ''' <summary>
    ''' Both tables are cleared before reading, because SortedList.Add would throw on keys left over
    ''' from an earlier connection.
    ''' </summary>
    Protected Function GetReaderCapabilities() As Boolean

        mTxPowerList.Clear()
        mRxSensitivityList.Clear()

        Dim Caps As List(Of Parameter) = Nothing
        Dim Cap As Parameter
        Dim Dev As GeneralDeviceCapabilities
        Dim CapEntry As Parameter
        Dim RxSensEntry As ReceiveSensitivityTableEntry
        Dim Regulatory As RegulatoryCapabilities
        Dim RegCap As Parameter
        Dim UHFBand As UHFBandCapabilities
        Dim UHFBandEntry As Parameter
        Dim TxPwrEntry As TransmitPowerLevelTableEntry

        If mLLRPComm.GetReaderCapabilities(GetReaderCapabilitiesRequestedData.All, Caps) Then
            For Each Cap In Caps
                Select Case Cap.Type
                    Case ParameterType.GeneralDeviceCapabilities
                        Dev = DirectCast(Cap, GeneralDeviceCapabilities)
                        mMfrNameCode = Dev.DeviceManufacturerName
                        mModelNameCode = Dev.ModelName
                        mFirmwareVersion = Dev.ReaderFirmwareVersion
                        ' Capped at MAX_ANTENNAS even when the reader reports more antennas.
                        mNumAntennas = Math.Min(CInt(Dev.MaxNumberOfAntennaSupported), MAX_ANTENNAS)

                        ' Sensitivity entries sit directly under GeneralDeviceCapabilities. Power
                        ' entries are nested two levels deeper, under RegulatoryCapabilities and
                        ' then UHFBandCapabilities.
                        For Each CapEntry In Dev.SubParameters
                            If CapEntry.Type = ParameterType.ReceiveSensitivityTableEntry Then
                                RxSensEntry = DirectCast(CapEntry, ReceiveSensitivityTableEntry)
                                mRxSensitivityList.Add(RxSensEntry.Index, RxSensEntry.ReceiveSensitivityValue)

                            End If

                        Next CapEntry

                    Case ParameterType.RegulatoryCapabilities
                        Regulatory = DirectCast(Cap, RegulatoryCapabilities)
                        For Each RegCap In Regulatory.SubParameters

                            If RegCap.Type = ParameterType.UHFBandCapabilities Then
                                UHFBand = DirectCast(RegCap, UHFBandCapabilities)

                                For Each UHFBandEntry In UHFBand.SubParameters
                                    If UHFBandEntry.Type = ParameterType.TransmitPowerLevelTableEntry Then
                                        TxPwrEntry = DirectCast(UHFBandEntry, TransmitPowerLevelTableEntry)
                                        mTxPowerList.Add(TxPwrEntry.Index, TxPwrEntry.TransmitPowerValue)

                                    End If

                                Next UHFBandEntry

                            End If

                        Next RegCap

                End Select


            Next Cap

            Return True

        Else
            AppLogger.LogMsg(LogLevel.ERROR, _
               "ProGalaxyCtrl:  mLLRPComm.GetReaderIdentification ""{0}""" _
                 )

            Return False

        End If


    End Function


#End Region

#Region " Spec Management "

    ''' <summary>
    ''' Sends one SET_READER_CONFIG that turns off five reader event notifications. It also applies
    ''' the default power and sensitivity with the same RF control and singulation settings that the
    ''' ROSpecs use.
    ''' </summary>
    Protected Function SetReaderConfiguration() As Boolean

        Dim ok As Boolean
        Dim rsp As Message = Nothing
        Dim errMsg As ERROR_MESSAGE = Nothing
        Dim Spec As SET_READER_CONFIG
        Dim NotificationSpec As ReaderEventNotificationSpec = New ReaderEventNotificationSpec()

        NotificationSpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.HoppingEvent, False))

        NotificationSpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.GPIEvent, False))

        NotificationSpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.ReportBufferFillWarning, False))

        NotificationSpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.ReaderExceptionEvent, False))

        NotificationSpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.AntennaEvent, False))
        Dim TxPowerIndex As UInt16 = mTxPowerList.GetTxPowerIndex(mTxPower_dBm)
        Dim RxSensitivityIndex As UInt16 = mRxSensitivityList.GetRxSensitivityIndex(mRxSensitivity_dBm)

        ' Antenna ID 0 in an LLRP AntennaConfiguration addresses every antenna, so these defaults
        ' apply reader-wide. The per-antenna values from mAntennaConfig arrive later, inside each
        ' ROSpec.
        Dim antenna As New AntennaConfiguration(0)
        antenna.RFReceiver.Add(New RFReceiver(RxSensitivityIndex))
        antenna.RFTransmitter.Add(New RFTransmitter(5, 1, TxPowerIndex))

        Dim c1g2 As New C1G2InventoryCommand(False)
        c1g2.SubParameters.Add(New C1G2RFControl(2, 3))
        c1g2.SubParameters.Add(New C1G2SingulationControl(2, 1, 320))

        antenna.AirProtocolInventoryCommandSettings.Add(c1g2)

        Spec = New SET_READER_CONFIG(123, False)
        Spec.SubParameters.Add(NotificationSpec)
        Spec.SubParameters.Add(antenna)

        ' The send result is not checked. The outcome is decided only from rsp and errMsg.
        mLLRPComm.SendMessage(Of Message)(Spec, rsp, errMsg)
        ok = False

        ' Success requires a SET_READER_CONFIG_RESPONSE with M_Success. An error message, an
        ' unexpected reply type or no reply at all leaves ok False, and every case except the
        ' unexpected reply type is logged.
        If rsp IsNot Nothing Then
            Dim response As SET_READER_CONFIG_RESPONSE = TryCast(rsp, SET_READER_CONFIG_RESPONSE)
            If response IsNot Nothing Then
                If response.LLRPStatus.StatusCode = LLRPStatusCode.M_Success Then
                    ok = True
                Else
                    AppLogger.LogMsg(LogLevel.ERROR, _
                      "LLRPCtrl: SET_READER_CONFIG_RESPONSE ""{0}""", _
                       response.LLRPStatus.ToString() _
                    )
                End If
            End If

        ElseIf errMsg IsNot Nothing Then
            AppLogger.LogMsg(LogLevel.ERROR, _
               "LLRPCtrl: SET_READER_CONFIG 0x{0:x4} ""{1}"" ""{2}""", _
               CUShort(errMsg.LLRPStatus.StatusCode), _
               errMsg.LLRPStatus.StatusCode.ToString(), _
               errMsg.LLRPStatus.ErrorDescription _
            )

        Else
            AppLogger.LogMsg(LogLevel.ERROR, _
               "LLRPCtrl: SET_READER_CONFIG failed" _
            )

        End If

        Return ok

    End Function


    ''' <summary>
    ''' In LLRP delete requests, ID 0 means all specs, so this clears every AccessSpec and ROSpec.
    ''' The access-spec delete runs first, and the value returned is the ROSpec delete's result.
    ''' </summary>
    Protected Function DeleteAllSpecs() As Boolean
        Dim ok As Boolean = False

        ok = mLLRPComm.DeleteAccessSpec(0)
        ok = mLLRPComm.DeleteROSpec(0)

        Return ok

    End Function

#End Region

#Region " LLRPComm Events "

    ''' <summary>
    ''' Reports are only queued here. ThreadMain parses them in HandleTagReport in arrival order,
    ''' alongside the other events, instead of inside this callback.
    ''' </summary>
    Protected Sub mLLRPComm_OnROAccessReportReceived(ByVal sender As LLRPComm, ByVal ROAccessReport As RO_ACCESS_REPORT)
        If ROAccessReport IsNot Nothing Then
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagRead, ROAccessReport.TagReportData))
        End If

    End Sub

    Protected Sub mLLRPComm_OnReaderEventNotification(ByVal sender As LLRPComm, ByVal ReaderEventNtfData As ReaderEventNotificationData)

    End Sub

    Protected Sub mLLRPComm_OnKeepAlive(ByVal sender As LLRPComm)
        ' nothing to do here
    End Sub

#End Region

#Region " ROSpec Controls "

    ''' <summary>
    ''' Both values are snapped to table entries and then mapped back to indexes. For example, 30
    ''' dBm on a table holding 295 and 305 snaps to 30.5 and yields 305's index. The same C1G2IC
    ''' object is added to every antenna's configuration.
    ''' </summary>
    Protected Function BuildAntennaConfiguration( _
       ByVal AntennaId As UInt16, _
       ByVal TxPower_dBm As Double, _
       ByVal RxSensitivity_dBm As Integer, _
       ByVal C1G2IC As C1G2InventoryCommand) As AntennaConfiguration

        Dim Cfg As AntennaConfiguration

        TxPower_dBm = mTxPowerList.FindClosestTxPower(TxPower_dBm)
        RxSensitivity_dBm = mRxSensitivityList.FindClosestRxSensitivity(RxSensitivity_dBm)

        Cfg = New AntennaConfiguration(AntennaId)
        Cfg.RFReceiver.Add(New RFReceiver(mRxSensitivityList.GetRxSensitivityIndex(RxSensitivity_dBm)))
        Cfg.RFTransmitter.Add(New RFTransmitter(5, 1, mTxPowerList.GetTxPowerIndex(TxPower_dBm)))
        Cfg.AirProtocolInventoryCommandSettings.Add(C1G2IC)

        Return Cfg

    End Function


    ''' <summary>
    ''' Used by HandleReadTagStart for continuous inventory. The ROSpec stop trigger is Null, and
    ''' the AISpec's Duration trigger is given 0.
    ''' </summary>
    Protected Function BuildROSpec(Optional ByVal FilterMotoTag As Boolean = False) As ROSpec

        Dim RoBoundaryPara As ROBoundarySpec = New ROBoundarySpec()
        'reader capability
        RoBoundaryPara.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Null)
        'reader timeout, indicate the stop reading after timeout
        RoBoundaryPara.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Null, 0)
        Dim AisSpecStopTrigger As AISpecStopTrigger = New AISpecStopTrigger(AISpecStopTriggerType.Duration, 0)

        'Antenna configuration, this sets up the scanner configuration

        Dim RfReadComand As C1G2InventoryCommand = New C1G2InventoryCommand(False)

        ' FilterMotoTag adds a select filter on the PC/EPC bank, starting at bit 32 and covering
        ' 64 bits, that asserts matching tags and deasserts the rest; the EPC is not truncated.
        If FilterMotoTag Then
            Dim Filter As New C1G2Filter()
            Filter.TruncateAction = C1G2TruncateAction.Do_Not_Truncate
            Filter.SubParameters.Add( _
                New C1G2TagInventoryMask( _
                    C1G2MemoryBank.PC__EPC_bits, _
                    32, _
                    64, _
                    New Byte() {1, 1, 1, 1} _
                ) _
            )
            Filter.SubParameters.Add( _
                New C1G2TagInventoryStateUnawareFilterAction( _
                    C1G2StateUnawareAction.SL_Assert_Deassert _
                ) _
            )
            RfReadComand.SubParameters.Add(Filter)

        End If

        'reader scan session
        RfReadComand.SubParameters.Add(New C1G2RFControl(2, 3))  'MODE INDEX = 2, TARI = 3=25us

        'reader scan speed
        RfReadComand.SubParameters.Add(New C1G2SingulationControl(2, 1, 320)) 'SESSION=2, TAG POPULATION=1, DURATION OF INVENTORY ROUND ms=320

        Dim InvPara As InventoryParameterSpec = New InventoryParameterSpec(1010, AirProtocols.EPCGlobalClass1Gen2)

        ' Builds one AntennaConfiguration per entry in mAntennaConfig. With no configured
        ' antennas, the AISpec gets no antenna IDs and no antenna configurations.
        For Each kvp As KeyValuePair(Of Integer, AntennaConfig) In mAntennaConfig
            InvPara.SubParameters.Add(BuildAntennaConfiguration(CUShort(kvp.Key), kvp.Value.TxPower_dBm, kvp.Value.RxSensitivity_dBm, RfReadComand))
        Next kvp

        Dim AiSpec As AISpec = New AISpec()
        For Each AntennaId As Integer In mAntennaConfig.Keys
            AiSpec.AntennaIDs.Add(CUShort(AntennaId))
        Next AntennaId

        AiSpec.SubParameters.Add(AisSpecStopTrigger)
        AiSpec.SubParameters.Add(InvPara)

        'Antenna tag content scheme, the information to be in tag reports
        Dim TagReportContent As TagReportContentSelector = New TagReportContentSelector()
        ' Every content flag and both EPC selector options are off, so antenna ID and peak RSSI
        ' aren't requested. HandleTagReport then keeps its defaults of antenna 1 and RSSI 0 for
        ' these reports.
        TagReportContent.EnableAccessSpecID = False
        TagReportContent.EnableAntennaID = False
        TagReportContent.EnableChannelIndex = False
        TagReportContent.EnableFirstSeenTimestamp = False
        TagReportContent.EnableInventoryParameterSpecID = False
        TagReportContent.EnableLastSeenTimestamp = False
        TagReportContent.EnablePeakRSSI = False
        TagReportContent.EnableROSpecID = False
        TagReportContent.EnableSpecIndex = False
        TagReportContent.EnableTagSeenCount = False

        Dim EpcDataType As C1G2EPCMemorySelector = New C1G2EPCMemorySelector(False, False)

        TagReportContent.SubParameters.Add(EpcDataType)

        ' The report trigger with N = 0 ties reporting to the end of the AISpec rather than to a
        ' tag count.
        Dim RoReportSpec As ROReportSpec = New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_AISpec, 0)
        RoReportSpec.SubParameters.Add(TagReportContent)

        Dim ROSpec As ROSpec = New ROSpec(ROSPEC_ID, 1, ROSpecState.Disabled)

        ROSpec.SubParameters.Add(RoBoundaryPara)
        ROSpec.SubParameters.Add(AiSpec)
        ROSpec.SubParameters.Add(RoReportSpec)

        Return ROSpec

    End Function

    ''' <summary>
    ''' Builds the same spec as the Boolean overload, except that the AISpec stops after
    ''' DurationTime_ms. Timed reads, the write search, write execution and kill all use this
    ''' overload.
    ''' </summary>
    Protected Function BuildROSpec(ByVal DurationTime_ms As UInt32, Optional ByVal FilterMotoTag As Boolean = False) As ROSpec

        Dim RoBoundaryPara As ROBoundarySpec = New ROBoundarySpec()
        'reader capability
        RoBoundaryPara.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Null)
        'reader timeout, indicate the stop reading after timeout
        RoBoundaryPara.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Null, 0)
        Dim AisSpecStopTrigger As AISpecStopTrigger = New AISpecStopTrigger(AISpecStopTriggerType.Duration, DurationTime_ms)

        'Antenna configuration, this sets up the scanner configuration

        Dim RfReadComand As C1G2InventoryCommand = New C1G2InventoryCommand(False)

        If FilterMotoTag Then
            Dim Filter As New C1G2Filter()
            Filter.TruncateAction = C1G2TruncateAction.Do_Not_Truncate
            Filter.SubParameters.Add( _
                New C1G2TagInventoryMask( _
                    C1G2MemoryBank.PC__EPC_bits, _
                    32, _
                    64, _
                    New Byte() {1, 1, 1, 1} _
                ) _
            )
            Filter.SubParameters.Add( _
                New C1G2TagInventoryStateUnawareFilterAction( _
                    C1G2StateUnawareAction.SL_Assert_Deassert _
                ) _
            )
            RfReadComand.SubParameters.Add(Filter)

        End If

        'reader scan session
        RfReadComand.SubParameters.Add(New C1G2RFControl(2, 3))  'MODE INDEX = 2, TARI = 3=25us

        'reader scan speed
        RfReadComand.SubParameters.Add(New C1G2SingulationControl(2, 1, 320)) 'SESSION=2, TAG POPULATION=1, DURATION OF INVENTORY ROUND ms=320

        Dim InvPara As InventoryParameterSpec = New InventoryParameterSpec(1010, AirProtocols.EPCGlobalClass1Gen2)

        For Each kvp As KeyValuePair(Of Integer, AntennaConfig) In mAntennaConfig
            InvPara.SubParameters.Add(BuildAntennaConfiguration(CUShort(kvp.Key), kvp.Value.TxPower_dBm, kvp.Value.RxSensitivity_dBm, RfReadComand))
        Next kvp

        Dim AiSpec As AISpec = New AISpec()
        For Each AntennaId As Integer In mAntennaConfig.Keys
            AiSpec.AntennaIDs.Add(CUShort(AntennaId))
        Next AntennaId

        AiSpec.SubParameters.Add(AisSpecStopTrigger)
        AiSpec.SubParameters.Add(InvPara)

        'Antenna tag content scheme, the information to be in tag reports
        Dim TagReportContent As TagReportContentSelector = New TagReportContentSelector()
        TagReportContent.EnableAccessSpecID = False
        TagReportContent.EnableAntennaID = False
        TagReportContent.EnableChannelIndex = False
        TagReportContent.EnableFirstSeenTimestamp = False
        TagReportContent.EnableInventoryParameterSpecID = False
        TagReportContent.EnableLastSeenTimestamp = False
        TagReportContent.EnablePeakRSSI = False
        TagReportContent.EnableROSpecID = False
        TagReportContent.EnableSpecIndex = False
        TagReportContent.EnableTagSeenCount = False

        Dim EpcDataType As C1G2EPCMemorySelector = New C1G2EPCMemorySelector(False, False)

        TagReportContent.SubParameters.Add(EpcDataType)

        Dim RoReportSpec As ROReportSpec = New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_AISpec, 0)
        RoReportSpec.SubParameters.Add(TagReportContent)

        Dim ROSpec As ROSpec = New ROSpec(ROSPEC_ID, 1, ROSpecState.Disabled)

        ROSpec.SubParameters.Add(RoBoundaryPara)
        ROSpec.SubParameters.Add(AiSpec)
        ROSpec.SubParameters.Add(RoReportSpec)

        Return ROSpec

    End Function

    ''' <summary>
    ''' Differs from the other overloads in three ways: the ROSpec itself has a Duration stop
    ''' trigger, there is no filter option, and antenna ID and peak RSSI are requested. Reports from
    ''' it therefore give TagActivity real antenna and RSSI values.
    ''' </summary>
    Protected Function BuildROSpec(ByVal ROSpecDuration_ms As UInt32, ByVal AISpecDurationTime_ms As UInt32) As ROSpec
        Dim RoBoundaryPara As ROBoundarySpec = New ROBoundarySpec()

        'reader capability
        RoBoundaryPara.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Null)
        'reader timeout, indicate the stop reading after timeout
        RoBoundaryPara.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Duration, ROSpecDuration_ms)
        Dim AisSpecStopTrigger As AISpecStopTrigger = New AISpecStopTrigger(AISpecStopTriggerType.Duration, AISpecDurationTime_ms)

        'Antenna configuration, this sets up the scanner configuration

        Dim RfReadComand As C1G2InventoryCommand = New C1G2InventoryCommand(False)

        'reader scan session
        RfReadComand.SubParameters.Add(New C1G2RFControl(2, 3)) 'MODE INDEX = 2, TARI = 3=25us

        'reader scan speed
        RfReadComand.SubParameters.Add(New C1G2SingulationControl(2, 1, 320)) 'SESSION=2, TAG POPULATION=1, DURATION OF INVENTORY ROUND ms=320

        Dim InvPara As InventoryParameterSpec = New InventoryParameterSpec(1010, AirProtocols.EPCGlobalClass1Gen2)

        For Each kvp As KeyValuePair(Of Integer, AntennaConfig) In mAntennaConfig
            InvPara.SubParameters.Add(BuildAntennaConfiguration(CUShort(kvp.Key), kvp.Value.TxPower_dBm, kvp.Value.RxSensitivity_dBm, RfReadComand))
        Next kvp

        Dim AiSpec As AISpec = New AISpec()
        For Each AntennaId As Integer In mAntennaConfig.Keys
            AiSpec.AntennaIDs.Add(CUShort(AntennaId))
        Next AntennaId

        AiSpec.SubParameters.Add(AisSpecStopTrigger)
        AiSpec.SubParameters.Add(InvPara)

        'Antenna tag content scheme, the information to be in tag reports
        Dim TagReportContent As TagReportContentSelector = New TagReportContentSelector()
        TagReportContent.EnableAccessSpecID = False
        TagReportContent.EnableAntennaID = True
        TagReportContent.EnableChannelIndex = False
        TagReportContent.EnableFirstSeenTimestamp = False
        TagReportContent.EnableInventoryParameterSpecID = False
        TagReportContent.EnableLastSeenTimestamp = False
        TagReportContent.EnablePeakRSSI = True
        TagReportContent.EnableROSpecID = False
        TagReportContent.EnableSpecIndex = False
        TagReportContent.EnableTagSeenCount = False

        Dim EpcDataType As C1G2EPCMemorySelector = New C1G2EPCMemorySelector(True, True)

        TagReportContent.SubParameters.Add(EpcDataType)

        Dim RoReportSpec As ROReportSpec = New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_AISpec, 0)
        RoReportSpec.SubParameters.Add(TagReportContent)

        Dim ROSpec As ROSpec = New ROSpec(ROSPEC_ID, 1, ROSpecState.Disabled)

        ROSpec.SubParameters.Add(RoBoundaryPara)
        ROSpec.SubParameters.Add(AiSpec)
        ROSpec.SubParameters.Add(RoReportSpec)

        Return ROSpec
    End Function

#End Region


#Region " AccessSpec Control "

    ''' <summary>
    ''' Matches the target on the PC/EPC bank from bit 32 (&amp;H20) over NumBits + 16 bits, with
    ''' every mask bit set, so only the exact tag seen by the search qualifies. For a 96-bit EPC
    ''' that gives a 112-bit mask of 14 bytes of &amp;HFF. The full new data is written starting at
    ''' word 2, and the Operation_Count trigger of 1 ends the spec after one run.
    ''' </summary>
    Protected Function BuildTagWriteAccessSpec(ByVal TagToEncode As EPCEncoding, ByVal TagDataToWrite As EPCEncoding, ByVal AccessSpecId As UInt32, ByVal AntennaId As UInt16, ByVal ROSpecId As UInt32) As AccessSpec
        Dim TagWriteAccessCmd As AccessCommand
        Dim ASpec As AccessSpec
        Dim ARS As AccessReportSpec

        Dim AccessSpecStopTriggerPara As AccessSpecStopTrigger = New AccessSpecStopTrigger(AccessSpecStopTriggerType.Operation_Count, 1)
        Dim C1G2TagSpecPara As C1G2TagSpec = New C1G2TagSpec()


        Dim MaskBitCount As UInt16 = CUShort(TagToEncode.NumBits + 16)
        ' MaskBitCount / 8 is floating-point division. With a bit count that is a multiple of 8
        ' the result is whole; for example, 112 / 8 = 14 gives array bounds 0 to 13.
        Dim byteMask As Byte() = New [Byte]((MaskBitCount / 8) - 1) {}
        For I As Integer = 0 To byteMask.Length - 1
            byteMask(I) = &HFF
        Next I

        C1G2TagSpecPara.SubParameters.Add(New C1G2TargetTag(C1G2MemoryBank.PC__EPC_bits, False, &H20, MaskBitCount, byteMask, MaskBitCount, TagToEncode.GetFullDataAsBytes()))

        TagWriteAccessCmd = New AccessCommand()

        TagWriteAccessCmd.SubParameters.Add(C1G2TagSpecPara)

        Dim DataToWrite As List(Of UInt16) = New List(Of UInt16)(TagDataToWrite.GetFullData())

        TagWriteAccessCmd.SubParameters.Add(New C1G2Write(&H23, CUInt(0), C1G2MemoryBank.PC__EPC_bits, 2, DataToWrite))

        ' Access report spec to indicate when to send read data reports to client
        ARS = New AccessReportSpec(AccessReportTriggerType.Whenever_AccessSpec_is_complete)

        ' Access spec to define Access Commands and the AccessSpecStopTrigger to indicate when AccessSpec is disabled
        ASpec = New AccessSpec(AccessSpecId, AntennaId, AirProtocols.EPCGlobalClass1Gen2, AccessSpecState.Disabled, ROSpecId)

        ASpec.SubParameters.Add(AccessSpecStopTriggerPara)
        ASpec.SubParameters.Add(TagWriteAccessCmd)
        ASpec.SubParameters.Add(ARS)

        Return ASpec

    End Function

    ''' <summary>
    ''' The rewrite variant matches with a fixed 14-byte mask and a 96-bit length. It writes,
    ''' starting at word 2, the words ArrayEx.GetSubset selects from the new EPC data with arguments
    ''' 2 and 15.
    ''' </summary>
    Protected Function BuildTagReWriteAccessSpec(ByVal TagToEncode As EPCEncoding, ByVal TagDataToWrite As EPCEncoding, ByVal AccessSpecId As UInt32, ByVal AntennaId As UInt16, ByVal ROSpecId As UInt32) As AccessSpec
        Dim TagWriteAccessCmd As AccessCommand
        Dim ASpec As AccessSpec
        Dim ARS As AccessReportSpec

        Dim AccessSpecStopTriggerPara As AccessSpecStopTrigger = New AccessSpecStopTrigger(AccessSpecStopTriggerType.Operation_Count, 1)
        Dim C1G2TagSpecPara As C1G2TagSpec = New C1G2TagSpec()
        Dim targetMask As Byte() = New [Byte]() {&HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF}
        C1G2TagSpecPara.SubParameters.Add(New C1G2TargetTag(C1G2MemoryBank.PC__EPC_bits, False, &H20, 96, targetMask, &H0, TagToEncode.GetFullDataAsBytes()))
        TagWriteAccessCmd = New AccessCommand()
        TagWriteAccessCmd.SubParameters.Add(C1G2TagSpecPara)

        Dim DataToWrite As List(Of UInt16) = New List(Of UInt16)(ArrayEx.GetSubset(Of UInt16)(TagDataToWrite.GetEPCData(), 2, 15))

        TagWriteAccessCmd.SubParameters.Add(New C1G2Write(&H23, CUInt(0), C1G2MemoryBank.PC__EPC_bits, 2, DataToWrite))

        ' Access report spec to indicate when to send read data reports to client
        ARS = New AccessReportSpec(AccessReportTriggerType.Whenever_AccessSpec_is_complete)

        ' Access spec to define Access Commands and the AccessSpecStopTrigger to indicate when AccessSpec is disabled
        ASpec = New AccessSpec(AccessSpecId, AntennaId, AirProtocols.EPCGlobalClass1Gen2, AccessSpecState.Disabled, ROSpecId)
        ASpec.SubParameters.Add(AccessSpecStopTriggerPara)
        ASpec.SubParameters.Add(TagWriteAccessCmd)
        ASpec.SubParameters.Add(ARS)

        Return ASpec

    End Function

    ''' <summary>
    ''' Packs two operations into one spec: the zero words written to reserved-bank word 2, then a
    ''' kill with KILL_PASSWORD. The report carries a result for each, and HandleKillTagResponse
    ''' checks the write before the kill.
    ''' </summary>
    Protected Function BuildKillAccessSpec(ByVal EPCTag As EPCEncoding, ByVal AccessSpecId As UInt32, ByVal AntennaId As UInt16, ByVal ROSpecId As UInt32) As AccessSpec
        Dim TagKillAccessCmd As AccessCommand
        Dim ASpec As AccessSpec
        Dim ARS As AccessReportSpec
        Dim AccessSpecStopTriggerPara As AccessSpecStopTrigger = New AccessSpecStopTrigger(AccessSpecStopTriggerType.Operation_Count, 1)
        Dim C1G2TagSpecPara As C1G2TagSpec = New C1G2TagSpec()
        Dim targetMask As Byte() = New [Byte]() {&HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF}
        C1G2TagSpecPara.SubParameters.Add(New C1G2TargetTag(C1G2MemoryBank.PC__EPC_bits, False, &H20, 96, targetMask, &H0, EPCTag.GetFullDataAsBytes()))
        TagKillAccessCmd = New AccessCommand()
        TagKillAccessCmd.SubParameters.Add(C1G2TagSpecPara)
        TagKillAccessCmd.SubParameters.Add(New C1G2Write(&H23, CUInt(0), C1G2MemoryBank.Reserved, 2, ZERO_ACCESS_PASSWORD_LIST))
        TagKillAccessCmd.SubParameters.Add(New C1G2Kill(&H27, KILL_PASSWORD))

        ' Access report spec to indicate when to send read data reports to client
        ARS = New AccessReportSpec(AccessReportTriggerType.Whenever_AccessSpec_is_complete)

        ' Access spec to define Access Commands and the AccessSpecStopTrigger to indicate when AccessSpec is disabled
        ASpec = New AccessSpec(AccessSpecId, AntennaId, AirProtocols.EPCGlobalClass1Gen2, AccessSpecState.Disabled, ROSpecId)
        ASpec.SubParameters.Add(AccessSpecStopTriggerPara)
        ASpec.SubParameters.Add(TagKillAccessCmd)
        ASpec.SubParameters.Add(ARS)

        Return ASpec
    End Function
#End Region

#Region " Event Handling "

    ''' <summary>
    ''' Parses each TagReportData into EPC, antenna, RSSI and operation results, then acts on
    ''' mCurrentState. Idle stops at once; read states collect TagActivity entries; write states
    ''' collect sightings until a write result appears; KillingTag hands each report to
    ''' HandleKillTagResponse. Collected lists are passed on after the loop, and any exception is
    ''' logged and the rest of the report is dropped.
    ''' </summary>
    Protected Sub HandleTagReport(ByVal TRDList As List(Of TagReportData))
        Dim TagData As EPCMemory

        If TRDList Is Nothing Then
            AppLogger.LogMsg(LogLevel.WARNING, _
               "LLRPCtrl:  TagReportList is nothing" _
               )
            Exit Sub

        End If

        Try

            Dim PcBits As UInt16 = 0
            Dim EPCWords As UInt16() = Nothing
            Dim AccessSpecId As UInt32 = 0UI
            Dim RSSI As SByte = 0
            Dim WriteResult As C1G2WriteOpSpecResult = Nothing
            Dim KillOpResult As C1G2KillOpSpecResult = Nothing
            Dim TagActivityList As New List(Of TagActivity)

            If TRDList.Count = 0 AndAlso mCurrentState = CtrlState.KillingTag Then
                ' An empty report while KillingTag goes through the kill response path. That path
                ' queues TagKillFailed "No tag found" and then CancelKillTag, which returns the
                ' state to Idle.
                HandleKillTagResponse(Nothing, Nothing, Nothing)
            End If

            ' parse tag and add to tag list
            For Each TagReportData As TagReportData In TRDList
                ' set defaults
                Dim AntennaId As UInt16 = 1
                ' Reset for each entry so that values from a previous TagReportData never carry
                ' over into the next one.
                PcBits = 0
                EPCWords = Nothing
                AccessSpecId = 0
                RSSI = 0
                WriteResult = Nothing
                KillOpResult = Nothing

                ' parse TagReportData
                For Each Param As Parameter In TagReportData.SubParameters
                    Select Case Param.Type

                        Case ParameterType.EPC_96
                            EPCWords = DirectCast(Param, EPC96).EPCAsWords

                        Case ParameterType.EPCData
                            EPCWords = DirectCast(Param, EPCData).EPCAsWords

                        Case ParameterType.AntennaID
                            AntennaId = DirectCast(Param, AntennaID).AntennaID

                        Case ParameterType.PeakRSSI
                            RSSI = DirectCast(Param, PeakRSSI).PeakRSSI

                        Case ParameterType.C1G2PC
                            PcBits = DirectCast(Param, C1G2PC).PCBits

                        Case ParameterType.AccessSpecID
                            Dim r As AccessSpecID = TryCast(Param, AccessSpecID)
                            If r IsNot Nothing Then
                                AccessSpecId = r.AccessSpecID
                            End If

                        Case ParameterType.C1G2WriteOpSpecResult
                            WriteResult = TryCast(Param, C1G2WriteOpSpecResult)

                        Case ParameterType.C1G2KillOpSpecResult
                            KillOpResult = TryCast(Param, C1G2KillOpSpecResult)

                    End Select

                Next

                TagData = Nothing
                ' TagData stays Nothing when the report carries neither EPC_96 nor EPCData.
                If Not EPCWords Is Nothing Then
                    TagData = New EPCMemory(PcBits, EPCWords)

                End If

                Select Case mCurrentState
                    Case CtrlState.Idle
                        ' Return rather than ending the Select: in Idle the whole report is
                        ' discarded, later entries included, and no TagsRead is queued.
                        Return

                    Case CtrlState.KillingTag
                        Dim EPCTag As EPCEncoding = Nothing

                        ' Only a report carrying a nonzero AccessSpecID counts as a kill result. A
                        ' plain inventory sighting leaves EPCTag as Nothing, which the response
                        ' path reports as "No tag found".
                        If AccessSpecId <> 0UI Then
                            EPCTag = EPCEncodingFactory.Create(TagData)

                        End If

                        HandleKillTagResponse(EPCTag, WriteResult, KillOpResult)


                    Case CtrlState.ReadingTag, CtrlState.Inventory
                        TagActivityList.Add(New TagActivity(EPCEncodingFactory.Create(TagData), AntennaId, RSSI))

                    Case CtrlState.WritingTag, CtrlState.RewritingTag
                        If WriteResult Is Nothing Then
                            TagActivityList.Add(New TagActivity(TagData, AntennaId, RSSI))

                        Else
                            ' The first entry with a write result ends processing of this report,
                            ' so later entries and the post-loop step are skipped.
                            HandleWriteTagResponse(EPCEncodingFactory.Create(TagData), WriteResult)
                            Return

                        End If

                End Select


            Next TagReportData

            ' After all entries, write states hand the sightings to HandleWriteTagRead and read
            ' states queue them; the kill and recode states need no further step here.
            Select Case mCurrentState
                Case CtrlState.WritingTag, CtrlState.RewritingTag
                    ' This is reached for every report in the write states that carries no write
                    ' result.
                    HandleWriteTagRead(TagActivityList)
                Case CtrlState.ReadingTag, CtrlState.Inventory
                    ' TagsRead is queued rather than raised here, so RFIDTagsRead fires after any
                    ' events already waiting.
                    mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagsRead, TagActivityList))
                Case CtrlState.FinishRecodingTag, CtrlState.RecodingTag, CtrlState.KillingTag

            End Select

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, _
               "Error in HandleTagReport ""{0}""", _
               ex _
            )


        End Try

    End Sub

    ''' <summary>
    ''' The second stage of a write requires exactly one tag seen by the search. Zero or several
    ''' tags queue TagWriteFailed; a single tag replaces the search spec with a timed ROSpec plus an
    ''' access spec aimed at that tag.
    ''' </summary>
    Protected Sub HandleWriteTagRead(ByVal TagList As List(Of TagActivity))
        If TagList.Count = 0 Then
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, "No tag found"))
        ElseIf TagList.Count > 1 Then
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, "More than one tag found"))
        Else
            DeleteAllSpecs()
            Dim TargetTag As EPCEncoding = TagList(0).EPCTag

            mROSpec = BuildROSpec(mWriteTagReq.Timeout_ms, False)

            ' write tag

            If mWriteTagReq.ReWrite Then
                mAccessSpec = BuildTagReWriteAccessSpec(TargetTag, mWriteTagReq.TagData, 0, mWriteTagReq.AntennaId, mROSpec.ROSpecID)
            Else
                mAccessSpec = BuildTagWriteAccessSpec(TargetTag, mWriteTagReq.TagData, 0, mWriteTagReq.AntennaId, mROSpec.ROSpecID)
            End If

            ' Adds both specs, enables the access spec, then enables and starts the ROSpec, so the
            ' access spec is ready when the inventory begins.
            mLLRPComm.AddROSpec(mROSpec)
            mLLRPComm.AddAccessSpec(mAccessSpec)

            mLLRPComm.EnableAccessSpec(mAccessSpec.AccessSpecID)
            mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
            mLLRPComm.StartROSpec(mROSpec.ROSpecID)

        End If

    End Sub

    ''' <summary>
    ''' Success also requires NumWordsWritten to equal mCorrectNumWordsToWrite. The TagWritten event
    ''' carries the requested data from mWriteTagReq, not an EPC read back from the report.
    ''' </summary>
    Protected Sub HandleWriteTagResponse(ByVal EPCTag As EPCEncoding, ByVal WriteResult As C1G2WriteOpSpecResult)
        If WriteResult.Result = C1G2WriteOpResult.Write_Success Then
            Dim TagToWrite As EPCEncoding = mWriteTagReq.TagData

            If WriteResult.NumWordsWritten = mCorrectNumWordsToWrite Then
                ' stop write tag and all access specs
                mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWritten, TagToWrite))

            Else
                AppLogger.LogMsg(LogLevel.WARNING, _
                    "Motorola: WriteResult.NumWordsWritten={0} but should be {1}", _
                    WriteResult.NumWordsWritten, _
                    mCorrectNumWordsToWrite _
                )
            End If
        Else
            AppLogger.LogMsg(LogLevel.WARNING, _
               "LLRPCtrl:  WriteTag failed ""{0}""", _
                WriteResult.Result.ToString() _
            )

            ' stop write tag and all access specs

            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, WriteResult.Result.ToString()))
        End If

    End Sub

    ''' <summary>
    ''' The first stage of a write saves the request and runs a 1000 ms search inventory. The tags
    ''' it finds come back while in WritingTag or RewritingTag and reach HandleWriteTagRead.
    ''' </summary>
    Protected Function HandleWriteTagRequest(ByVal WTR As WriteTagRequest) As Boolean
        ' The reader's specs are deleted even when WTR turns out to be Nothing.
        DeleteAllSpecs()
        If WTR Is Nothing Then
            Return False

        End If

        ' save data for this request
        mWriteTagReq = New WriteTagRequest(WTR)
        ' The expected word count is the data's NumWords plus 2; for example, 6 EPC words expect 8
        ' words written. A Nothing TagData throws here and ThreadMain faults the state.
        mCorrectNumWordsToWrite = CUShort(WTR.TagData.NumWords + 2)

        ' Configure RO Spec
        mROSpec = BuildROSpec(1000, False)

        ' create rospec
        mLLRPComm.AddROSpec(mROSpec)

        ' enable ro spec
        mLLRPComm.EnableROSpec(mROSpec.ROSpecID)

        ' start ro spec
        Return mLLRPComm.StartROSpec(mROSpec.ROSpecID)

    End Function

    ''' <summary>
    ''' Starts continuous inventory with the duration-free overload; the value returned is
    ''' StartROSpec's result.
    ''' </summary>
    Protected Function HandleReadTagStart() As Boolean
        Dim ok As Boolean

        ok = DeleteAllSpecs()

        ' create InventoryParameterSpec
        ' create ReportSpec
        mROSpec = BuildROSpec(False)

        ' Add ROSpec
        mLLRPComm.AddROSpec(mROSpec)

        ' Enable ROSpec
        ok = mLLRPComm.EnableROSpec(mROSpec.ROSpecID)

        ' Start ROSpec: its start trigger is Null
        ok = mLLRPComm.StartROSpec(mROSpec.ROSpecID)

        ' Done
        Return ok

    End Function

    ''' <summary>
    ''' A Nothing request throws at the ROSpec build, which ThreadMain logs before setting Faulted.
    ''' </summary>
    Protected Function HandleReadTagRequest(ByVal ReadTagReq As ReadTagRequest) As Boolean

        ' delete all access and roSpecs
        DeleteAllSpecs()

        ' Use DurationTime_ms for the InventoryParameterSpec.AISpec.AISpecStopTrigger.UInt32 DurationTime_ms parameter
        mROSpec = BuildROSpec(ReadTagReq.DurationTime_ms, False)

        mLLRPComm.AddROSpec(mROSpec)

        mLLRPComm.EnableROSpec(mROSpec.ROSpecID)

        Return mLLRPComm.StartROSpec(mROSpec.ROSpecID)

    End Function

    ''' <summary>
    ''' Stopping means deleting every spec on the reader. mReadTagStopped is then set for
    ''' StopReadTagWithWait or StopInventoryWithWait, and True is returned whatever the delete
    ''' reported.
    ''' </summary>
    Protected Function HandleCancelReadTagRequest(ByVal ReadTagReq As ReadTagRequest) As Boolean
        Dim Result As Boolean

        ' delete all access and roSpecs
        Result = DeleteAllSpecs()

        Result = mReadTagStopped.Set()

        Return True

    End Function

    Protected Sub HandleFinishRecodeStart()
        DeleteAllSpecs()

    End Sub
    ''' <summary>
    ''' Shared by the recode, write and rewrite stop events; setting mWriteTagStopped releases
    ''' StopWriteTagWithWait.
    ''' </summary>
    Protected Sub HandleRecodeTagStop()
        DeleteAllSpecs()
        mWriteTagStopped.Set()
    End Sub

    ''' <summary>
    ''' Runs the same delete-and-signal step as a read cancel, so either path releases a waiter on
    ''' mReadTagStopped.
    ''' </summary>
    Protected Function HandleInventoryStop() As Boolean
        Dim ok As Boolean

        ok = DeleteAllSpecs()

        ok = mReadTagStopped.Set()

        Return True

    End Function

    ''' <summary>
    ''' Kill uses the fixed ROSpec with a zero-duration AISpec, plus an access spec whose ID is 1.
    ''' EnableAccessSpec(0) below enables every access spec, that one included.
    ''' </summary>
    Protected Function HandleKillTagRequest(ByVal KillTagReq As KillTagRequest) As Boolean
        Dim ok As Boolean

        If KillTagReq Is Nothing Then
            Return False

        End If

        ' The target is stored in mTagToKill before the specs are rebuilt, and BuildKillAccessSpec
        ' reads it from there.
        mTagToKill = KillTagReq.TagToKill
        DeleteAllSpecs()

        ' create RO & Access Specs
        mROSpec = BuildROSpec(0, False)
        mLLRPComm.AddROSpec(mROSpec)

        ' enable ro spec
        ok = mLLRPComm.EnableROSpec(mROSpec.ROSpecID)

        ' Configure and add the Access Spec for killing the tag
        mAccessSpec = BuildKillAccessSpec(mTagToKill, 1, KillTagReq.AntennaId, mROSpec.ROSpecID)
        mLLRPComm.AddAccessSpec(mAccessSpec)

        ' enable access spec
        mLLRPComm.EnableAccessSpec(0)

        ' start ro spec
        Return mLLRPComm.StartROSpec(mROSpec.ROSpecID)


    End Function

    ''' <summary>
    ''' Checks in order: no tag, both operations succeeded, write failed, kill failed, and queues
    ''' one matching event. StopKillTag then queues CancelKillTag, which sets Idle, deletes the
    ''' specs and sets mKillTagStopped.
    ''' </summary>
    Protected Sub HandleKillTagResponse(ByVal EPCTag As EPCEncoding, ByVal WriteOpSpecResult As C1G2WriteOpSpecResult, ByVal KillOpSpecResult As C1G2KillOpSpecResult)
        If EPCTag Is Nothing Then
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKillFailed, "No tag found"))

        ElseIf WriteOpSpecResult.Result = C1G2WriteOpResult.Write_Success AndAlso _
              KillOpSpecResult.Result = C1G2KillOpResult.Kill_Success Then

            'success
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKilled, EPCTag))

        ElseIf WriteOpSpecResult.Result <> C1G2WriteOpResult.Write_Success Then
            'write did not succeed
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKillFailed, WriteOpSpecResult.Result.ToString()))
        ElseIf KillOpSpecResult.Result <> C1G2KillOpResult.Kill_Success Then
            'write succeeded then kill failed
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKillFailed, KillOpSpecResult.Result.ToString()))

        End If

        StopKillTag()

    End Sub

    ''' <summary>
    ''' Deletes all specs and sets mKillTagStopped, releasing StopKillTagWithWait. True is returned
    ''' whatever the delete reported.
    ''' </summary>
    Protected Function HandleCancelKillTagRequest(ByVal KillTagReq As KillTagRequest) As Boolean
        Dim Result As Boolean

        ' delete all access and roSpecs
        Result = DeleteAllSpecs()

        Result = mKillTagStopped.Set()

        Return True

    End Function

#End Region

    ''' <summary>
    ''' Walks reader capabilities by type, following the same shapes GetReaderCapabilities reads:
    ''' general device, regulatory with UHF band entries beneath it, and C1G2 capabilities.
    ''' </summary>
    Protected Shared Sub DebugPrintReaderCapabilities(ByVal Caps As List(Of Parameter))
        Dim Cap As Parameter
        Dim DevCapability As GeneralDeviceCapabilities
        Dim radioCapModel As RegulatoryCapabilities
        Dim CapEntry As Parameter
        Dim uhfBands As UHFBandCapabilities
        Dim c1g2 As C1G2LLRPCapabilities

        For Each Cap In Caps
            Select Case Cap.Type
                Case ParameterType.GeneralDeviceCapabilities
                    DevCapability = DirectCast(Cap, GeneralDeviceCapabilities)

                Case ParameterType.RegulatoryCapabilities
                    radioCapModel = DirectCast(Cap, RegulatoryCapabilities)

                    For Each CapEntry In radioCapModel.SubParameters
                        If CapEntry.Type = ParameterType.UHFBandCapabilities Then
                            uhfBands = DirectCast(CapEntry, UHFBandCapabilities)
                        End If

                    Next CapEntry

                Case ParameterType.C1G2LLRPCapabilities
                    c1g2 = DirectCast(Cap, C1G2LLRPCapabilities)

            End Select


        Next Cap

    End Sub
#End Region

#End Region


End Class
End Namespace
