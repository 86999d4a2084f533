Namespace RFID.EPCglobal.LLRP

    ''' <summary>
    ''' A reader operation: ROBoundarySpec, then one or more AISpecs, then an optional ROReportSpec,
    ''' all in SubParameters in that order.
    ''' </summary>
    Public Class ROSpec
        Inherits Parameter

        Public Property ROSpecID As UInt32
        Public Property Priority As Byte
        Public Property CurrentState As ROSpecState

        Public Sub New()
            MyBase.New(ParameterType.ROSpec)
        End Sub

        Public Sub New(ByVal ROSpecID As UInt32, ByVal Priority As Byte, ByVal CurrentState As ROSpecState)
            ' Each parameterized constructor here chains to the parameterless one through Me.New,
            ' so the ParameterType code reaches the base class before any property is set; a new
            ' constructor should do the same.
            Me.New()
            Me.ROSpecID = ROSpecID
            Me.Priority = Priority
            Me.CurrentState = CurrentState
        End Sub

        ''' <summary>
        ''' Fields go out in this fixed order: the 32-bit ROSpecID, then Priority and CurrentState
        ''' as one byte each. The boundary spec, AISpecs and report spec are sent as sub-parameters,
        ''' not here.
        ''' </summary>
        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU32(ROSpecID)
            w.WriteU8(Priority)
            w.WriteU8(CurrentState)
        End Sub
    End Class

    Public Class ROBoundarySpec
        Inherits Parameter

        ''' <summary>
        ''' Either trigger may be left Nothing; EncodedParameters then leaves it out rather than
        ''' failing.
        ''' </summary>
        Public Property ROSpecStartTrigger As ROSpecStartTrigger
        Public Property ROSpecStopTrigger As ROSpecStopTrigger

        Public Sub New()
            MyBase.New(ParameterType.ROBoundarySpec)
        End Sub

        ''' <summary>
        ''' Builds a fresh list on each call: the start trigger, then the stop trigger, then
        ''' whatever is in SubParameters. The triggers therefore always come before any other
        ''' sub-parameter, however late they were set, and changing the returned list does not touch
        ''' SubParameters.
        ''' </summary>
        Friend Overrides Function EncodedParameters() As IEnumerable(Of Parameter)
            Dim List As New List(Of Parameter)
            If ROSpecStartTrigger IsNot Nothing Then List.Add(ROSpecStartTrigger)
            If ROSpecStopTrigger IsNot Nothing Then List.Add(ROSpecStopTrigger)
            List.AddRange(SubParameters)
            Return List
        End Function
    End Class

    Public Class ROSpecStartTrigger
        Inherits Parameter

        Public Property ROSpecStartTriggerType As ROSpecStartTriggerType

        Public Sub New()
            MyBase.New(ParameterType.ROSpecStartTrigger)
        End Sub

        Public Sub New(ByVal ROSpecStartTriggerType As ROSpecStartTriggerType)
            Me.New()
            Me.ROSpecStartTriggerType = ROSpecStartTriggerType
        End Sub

        ''' <summary>
        ''' The trigger type goes out as a single byte.
        ''' </summary>
        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU8(ROSpecStartTriggerType)
        End Sub
    End Class

    Public Class ROSpecStopTrigger
        Inherits Parameter

        Public Property ROSpecStopTriggerType As ROSpecStopTriggerType
        Public Property DurationTriggerValue As UInt32

        Public Sub New()
            MyBase.New(ParameterType.ROSpecStopTrigger)
        End Sub

        Public Sub New(ByVal ROSpecStopTriggerType As ROSpecStopTriggerType, ByVal DurationTriggerValue As UInt32)
            Me.New()
            Me.ROSpecStopTriggerType = ROSpecStopTriggerType
            Me.DurationTriggerValue = DurationTriggerValue
        End Sub

        ''' <summary>
        ''' The duration is written whatever the trigger type, so it still takes its 32 bits when
        ''' the type has no use for it. It is 0 unless set.
        ''' </summary>
        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU8(ROSpecStopTriggerType)
            w.WriteU32(DurationTriggerValue)
        End Sub
    End Class

    ''' <summary>
    ''' Antenna inventory: the antennas, then AISpecStopTrigger and the InventoryParameterSpecs in
    ''' SubParameters.
    ''' </summary>
    Public Class AISpec
        Inherits Parameter

        ''' <summary>
        ''' Starts as an empty list, so Add works on a new AISpec without creating the list first.
        ''' </summary>
        Public Property AntennaIDs As New List(Of UInt16)

        Public Sub New()
            MyBase.New(ParameterType.AISpec)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' Only the antenna list is a field; the stop trigger and inventory specs go out as
            ' sub-parameters.
            w.WriteU16Array(AntennaIDs)
        End Sub
    End Class

    Public Class AISpecStopTrigger
        Inherits Parameter

        Public Property AISpecStopTriggerType As AISpecStopTriggerType
        ''' <summary>
        ''' Milliseconds, for the Duration trigger.
        ''' </summary>
        Public Property DurationTrigger As UInt32

        Public Sub New()
            MyBase.New(ParameterType.AISpecStopTrigger)
        End Sub

        Public Sub New(ByVal AISpecStopTriggerType As AISpecStopTriggerType, ByVal DurationTrigger As UInt32)
            Me.New()
            Me.AISpecStopTriggerType = AISpecStopTriggerType
            Me.DurationTrigger = DurationTrigger
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' As in ROSpecStopTrigger, the type goes out as one byte, then the 32-bit duration,
            ' which is written even for types that do not use it.
            w.WriteU8(AISpecStopTriggerType)
            w.WriteU32(DurationTrigger)
        End Sub
    End Class

    ''' <summary>
    ''' Holds the AntennaConfigurations for one inventory in SubParameters.
    ''' </summary>
    Public Class InventoryParameterSpec
        Inherits Parameter

        Public Property InventoryParameterSpecID As UInt16
        Public Property ProtocolID As AirProtocols

        Public Sub New()
            MyBase.New(ParameterType.InventoryParameterSpec)
        End Sub

        Public Sub New(ByVal InventoryParameterSpecID As UInt16, ByVal ProtocolID As AirProtocols)
            Me.New()
            Me.InventoryParameterSpecID = InventoryParameterSpecID
            Me.ProtocolID = ProtocolID
        End Sub

        ''' <summary>
        ''' The 16-bit spec ID, then the protocol as a single byte; the antenna configurations
        ''' follow as sub-parameters.
        ''' </summary>
        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU16(InventoryParameterSpecID)
            w.WriteU8(ProtocolID)
        End Sub
    End Class

    ''' <summary>
    ''' One antenna's receiver, transmitter and air protocol settings. Antenna 0 means all antennas.
    ''' </summary>
    Public Class AntennaConfiguration
        Inherits Parameter

        Public Property AntennaID As UInt16
        ''' <summary>
        ''' RFReceiver, RFTransmitter and AirProtocolInventoryCommandSettings start as empty lists,
        ''' and an empty list adds nothing to EncodedParameters.
        ''' </summary>
        Public Property RFReceiver As New List(Of RFReceiver)
        Public Property RFTransmitter As New List(Of RFTransmitter)
        ''' <summary>
        ''' The air protocol's inventory command settings (C1G2InventoryCommand).
        ''' </summary>
        Public Property AirProtocolInventoryCommandSettings As New List(Of Parameter)

        Public Sub New()
            MyBase.New(ParameterType.AntennaConfiguration)
        End Sub

        Public Sub New(ByVal AntennaID As UInt16)
            Me.New()
            Me.AntennaID = AntennaID
        End Sub

        ''' <summary>
        ''' Only the antenna ID is a field; the receivers, transmitters and command settings in the
        ''' lists are sent as nested parameters by EncodedParameters.
        ''' </summary>
        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU16(AntennaID)
        End Sub

        ''' <summary>
        ''' The order is fixed here, not by when items were added: every receiver, then every
        ''' transmitter, then every inventory command setting, with SubParameters last. Each list is
        ''' emitted in full, so two entries in RFReceiver produce two RFReceiver parameters.
        ''' </summary>
        Friend Overrides Function EncodedParameters() As IEnumerable(Of Parameter)
            Dim List As New List(Of Parameter)
            List.AddRange(RFReceiver)
            List.AddRange(RFTransmitter)
            List.AddRange(AirProtocolInventoryCommandSettings)
            List.AddRange(SubParameters)
            Return List
        End Function
    End Class

    Public Class RFReceiver
        Inherits Parameter

        ''' <summary>
        ''' An index into the reader's receive sensitivity table.
        ''' </summary>
        Public Property ReceiverSensitivity As UInt16

        Public Sub New()
            MyBase.New(ParameterType.RFReceiver)
        End Sub

        Public Sub New(ByVal ReceiverSensitivity As UInt16)
            Me.New()
            Me.ReceiverSensitivity = ReceiverSensitivity
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU16(ReceiverSensitivity)
        End Sub
    End Class

    Public Class RFTransmitter
        Inherits Parameter

        Public Property HopTableID As UInt16
        Public Property ChannelIndex As UInt16
        ''' <summary>
        ''' An index into the reader's transmit power table.
        ''' </summary>
        Public Property TransmitPower As UInt16

        Public Sub New()
            MyBase.New(ParameterType.RFTransmitter)
        End Sub

        Public Sub New(ByVal HopTableID As UInt16, ByVal ChannelIndex As UInt16, ByVal TransmitPower As UInt16)
            Me.New()
            Me.HopTableID = HopTableID
            Me.ChannelIndex = ChannelIndex
            Me.TransmitPower = TransmitPower
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' Three 16-bit fields: hop table, channel index, then transmit power. Nothing labels
            ' them on the wire, so their order here is their meaning.
            w.WriteU16(HopTableID)
            w.WriteU16(ChannelIndex)
            w.WriteU16(TransmitPower)
        End Sub
    End Class

    ''' <summary>
    ''' Gen2 inventory settings: C1G2Filters, C1G2RFControl and C1G2SingulationControl in
    ''' SubParameters, in that order.
    ''' </summary>
    Public Class C1G2InventoryCommand
        Inherits Parameter

        Public Property TagInventoryStateAware As Boolean

        Public Sub New()
            MyBase.New(ParameterType.C1G2InventoryCommand)
        End Sub

        Public Sub New(ByVal TagInventoryStateAware As Boolean)
            Me.New()
            Me.TagInventoryStateAware = TagInventoryStateAware
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' The flag is the top bit of one byte: True sends &H80 (128), False sends 0, and the
            ' low seven bits are always zero.
            w.WriteU8(If(TagInventoryStateAware, CByte(&H80), CByte(0)))
        End Sub
    End Class

    ''' <summary>
    ''' A Select filter: C1G2TagInventoryMask, then its action, in SubParameters.
    ''' </summary>
    Public Class C1G2Filter
        Inherits Parameter

        Public Property TruncateAction As C1G2TruncateAction

        Public Sub New()
            MyBase.New(ParameterType.C1G2Filter)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' The shift moves the action into the top two bits of the byte and leaves the low six
            ' zero: action 1 gives &H40, action 2 gives &H80. Only values 0 to 3 fit in those two
            ' bits.
            w.WriteU8(TruncateAction << 6)
        End Sub
    End Class

    Public Class C1G2TagInventoryMask
        Inherits Parameter

        Public Property MB As C1G2MemoryBank
        ''' <summary>
        ''' First bit of the mask in the bank.
        ''' </summary>
        Public Property Pointer As UInt16
        Public Property MaskBitCount As UInt16
        ''' <summary>
        ''' Setting MaskBitCount or TagMask through these properties does not refit the mask; only
        ''' the four-argument constructor passes it through FitBits.
        ''' </summary>
        Public Property TagMask As Byte()

        Public Sub New()
            MyBase.New(ParameterType.C1G2TagInventoryMask)
        End Sub

        ''' <summary>
        ''' TagMask is cut or zero-padded to the bytes that MaskBitCount bits fill.
        ''' </summary>
        Public Sub New(ByVal MB As C1G2MemoryBank, ByVal Pointer As UInt16, ByVal MaskBitCount As UInt16, ByVal TagMask As Byte())
            Me.New()
            Me.MB = MB
            Me.Pointer = Pointer
            Me.MaskBitCount = MaskBitCount
            ' For example, MaskBitCount 12 keeps two bytes of TagMask: a three-byte mask loses its
            ' last byte, and a one-byte mask gains a zero byte.
            Me.TagMask = LLRPWriter.FitBits(MaskBitCount, TagMask)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' The bank goes in the top two bits of a byte (bank 1 gives &H40, bank 3 gives &HC0),
            ' then the 16-bit start bit, then the mask with its bit count.
            w.WriteU8(MB << 6)
            w.WriteU16(Pointer)
            w.WriteBitArray(MaskBitCount, TagMask)
        End Sub
    End Class

    Public Class C1G2TagInventoryStateUnawareFilterAction
        Inherits Parameter

        Public Property Action As C1G2StateUnawareAction

        Public Sub New()
            MyBase.New(ParameterType.C1G2TagInventoryStateUnawareFilterAction)
        End Sub

        Public Sub New(ByVal Action As C1G2StateUnawareAction)
            Me.New()
            Me.Action = Action
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' The action is sent as a single byte.
            w.WriteU8(Action)
        End Sub
    End Class

    Public Class C1G2RFControl
        Inherits Parameter

        ''' <summary>
        ''' A mode of the reader's UHF RF mode table.
        ''' </summary>
        Public Property ModeIndex As UInt16
        Public Property Tari As UInt16

        Public Sub New()
            MyBase.New(ParameterType.C1G2RFControl)
        End Sub

        Public Sub New(ByVal ModeIndex As UInt16, ByVal Tari As UInt16)
            Me.New()
            Me.ModeIndex = ModeIndex
            Me.Tari = Tari
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' ModeIndex, then Tari, each 16 bits, in that order.
            w.WriteU16(ModeIndex)
            w.WriteU16(Tari)
        End Sub
    End Class

    Public Class C1G2SingulationControl
        Inherits Parameter

        ''' <summary>
        ''' Gen2 session 0-3.
        ''' </summary>
        Public Property Session As Byte
        Public Property TagPopulation As UInt16
        ''' <summary>
        ''' Milliseconds.
        ''' </summary>
        Public Property TagTransitTime As UInt32

        Public Sub New()
            MyBase.New(ParameterType.C1G2SingulationControl)
        End Sub

        Public Sub New(ByVal Session As Byte, ByVal TagPopulation As UInt16, ByVal TagTransitTime As UInt32)
            Me.New()
            Me.Session = Session
            Me.TagPopulation = TagPopulation
            Me.TagTransitTime = TagTransitTime
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' Session And 3 keeps only the low two bits, so the byte is always one of 0, &H40,
            ' &H80 or &HC0. Session 2 gives &H80, and an out-of-range 5 is sent as session 1
            ' (&H40) rather than rejected. The tag population and transit time follow as 16 and 32
            ' bits.
            w.WriteU8(CByte((Session And 3) << 6))
            w.WriteU16(TagPopulation)
            w.WriteU32(TagTransitTime)
        End Sub
    End Class

    ''' <summary>
    ''' When the reader reports, with TagReportContentSelector in SubParameters.
    ''' </summary>
    Public Class ROReportSpec
        Inherits Parameter

        Public Property ROReportTrigger As ROReportTriggerType
        Public Property N As UInt16

        Public Sub New()
            MyBase.New(ParameterType.ROReportSpec)
        End Sub

        Public Sub New(ByVal ROReportTrigger As ROReportTriggerType, ByVal N As UInt16)
            Me.New()
            Me.ROReportTrigger = ROReportTrigger
            Me.N = N
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' The trigger goes out as one byte, then N as 16 bits; the content selector travels as
            ' a sub-parameter.
            w.WriteU8(ROReportTrigger)
            w.WriteU16(N)
        End Sub
    End Class

    ''' <summary>
    ''' Which fields each TagReportData carries; C1G2EPCMemorySelector goes in SubParameters.
    ''' </summary>
    Public Class TagReportContentSelector
        Inherits Parameter

        Public Property EnableROSpecID As Boolean
        Public Property EnableSpecIndex As Boolean
        Public Property EnableInventoryParameterSpecID As Boolean
        Public Property EnableAntennaID As Boolean
        Public Property EnableChannelIndex As Boolean
        Public Property EnablePeakRSSI As Boolean
        Public Property EnableFirstSeenTimestamp As Boolean
        Public Property EnableLastSeenTimestamp As Boolean
        Public Property EnableTagSeenCount As Boolean
        Public Property EnableAccessSpecID As Boolean

        Public Sub New()
            MyBase.New(ParameterType.TagReportContentSelector)
        End Sub

        ''' <summary>
        ''' The array order sets each flag's bit: index i becomes bit &amp;H8000 &gt;&gt; i in
        ''' EncodeFields. EnableROSpecID is therefore the top bit and EnableAccessSpecID (index 9)
        ''' is &amp;H40. A new flag must go at the index that matches its wire position.
        ''' </summary>
        Private Function Flags() As Boolean()
            Return New Boolean() {EnableROSpecID, EnableSpecIndex, EnableInventoryParameterSpecID, EnableAntennaID, EnableChannelIndex,
                EnablePeakRSSI, EnableFirstSeenTimestamp, EnableLastSeenTimestamp, EnableTagSeenCount, EnableAccessSpecID}
        End Function

        ''' <summary>
        ''' Ten flags from the top bit down, then six reserved bits.
        ''' </summary>
        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' Starts at 0, so every flag left False, and the six reserved low bits, stay zero.
            Dim Bits As UInt16 = 0
            ' Flags builds a new array on each call, so the bits reflect the properties as they
            ' stand when encoding runs.
            Dim f As Boolean() = Flags()
            For i As Integer = 0 To f.Length - 1
                ' For example, with only EnableROSpecID (i = 0) and EnableAntennaID (i = 3) set,
                ' Bits is &H8000 Or &H1000 = &H9000.
                If f(i) Then Bits = Bits Or CUShort(&H8000 >> i)
            Next
            w.WriteU16(Bits)
        End Sub
    End Class

    Public Class C1G2EPCMemorySelector
        Inherits Parameter

        Public Property EnableCRC As Boolean
        Public Property EnablePCBits As Boolean

        Public Sub New()
            MyBase.New(ParameterType.C1G2EPCMemorySelector)
        End Sub

        Public Sub New(ByVal EnableCRC As Boolean, ByVal EnablePCBits As Boolean)
            Me.New()
            Me.EnableCRC = EnableCRC
            Me.EnablePCBits = EnablePCBits
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' CRC is the top bit and PC bits the next. Both True gives &HC0, only PC bits gives
            ' &H40, and the low six bits stay zero.
            w.WriteU8(CByte(If(EnableCRC, &H80, 0) Or If(EnablePCBits, &H40, 0)))
        End Sub
    End Class

End Namespace
