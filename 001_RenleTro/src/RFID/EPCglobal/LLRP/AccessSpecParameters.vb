Namespace RFID.EPCglobal.LLRP

    ''' <summary>
    ''' An access operation on the tags an ROSpec finds: AccessSpecStopTrigger, AccessCommand and an
    ''' optional AccessReportSpec in SubParameters, in that order.
    ''' </summary>
    Public Class AccessSpec
        Inherits Parameter

        Public Property AccessSpecID As UInt32
        ''' <summary>
        ''' 0 means every antenna.
        ''' </summary>
        Public Property AntennaID As UInt16
        Public Property ProtocolID As AirProtocols
        Public Property CurrentState As AccessSpecState
        ''' <summary>
        ''' 0 means every ROSpec.
        ''' </summary>
        Public Property ROSpecID As UInt32

        Public Sub New()
            MyBase.New(ParameterType.AccessSpec)
        End Sub

        Public Sub New(ByVal AccessSpecID As UInt32, ByVal AntennaID As UInt16, ByVal ProtocolID As AirProtocols, ByVal CurrentState As AccessSpecState, ByVal ROSpecID As UInt32)
            Me.New()
            Me.AccessSpecID = AccessSpecID
            Me.AntennaID = AntennaID
            Me.ProtocolID = ProtocolID
            Me.CurrentState = CurrentState
            Me.ROSpecID = ROSpecID
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU32(AccessSpecID)
            w.WriteU16(AntennaID)
            w.WriteU8(ProtocolID)
            w.WriteU8(CurrentState << 7)
            w.WriteU32(ROSpecID)
        End Sub
    End Class

    Public Class AccessSpecStopTrigger
        Inherits Parameter

        Public Property AccessSpecStopTriggerType As AccessSpecStopTriggerType
        Public Property OperationCountValue As UInt16

        Public Sub New()
            MyBase.New(ParameterType.AccessSpecStopTrigger)
        End Sub

        Public Sub New(ByVal AccessSpecStopTriggerType As AccessSpecStopTriggerType, ByVal OperationCountValue As UInt16)
            Me.New()
            Me.AccessSpecStopTriggerType = AccessSpecStopTriggerType
            Me.OperationCountValue = OperationCountValue
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU8(AccessSpecStopTriggerType)
            w.WriteU16(OperationCountValue)
        End Sub
    End Class

    ''' <summary>
    ''' C1G2TagSpec, then the op specs (C1G2Write, C1G2Kill) in the order they run, all in
    ''' SubParameters.
    ''' </summary>
    Public Class AccessCommand
        Inherits Parameter

        Public Sub New()
            MyBase.New(ParameterType.AccessCommand)
        End Sub
    End Class

    ''' <summary>
    ''' The tags an AccessSpec acts on: one or two C1G2TargetTags in SubParameters.
    ''' </summary>
    Public Class C1G2TagSpec
        Inherits Parameter

        Public Sub New()
            MyBase.New(ParameterType.C1G2TagSpec)
        End Sub
    End Class

    ''' <summary>
    ''' Selects tags whose bank bits from Pointer on, under TagMask, equal TagData. With Match set
    ''' the matching tags are chosen; without it the others are.
    ''' </summary>
    Public Class C1G2TargetTag
        Inherits Parameter

        Public Property MB As C1G2MemoryBank
        Public Property Match As Boolean
        Public Property Pointer As UInt16
        Public Property MaskBitCount As UInt16
        Public Property TagMask As Byte()
        Public Property DataBitCount As UInt16
        Public Property TagData As Byte()

        Public Sub New()
            MyBase.New(ParameterType.C1G2TargetTag)
        End Sub

        ''' <summary>
        ''' NonMatching False targets the tags that match (LLRP's Match bit 1), as every caller
        ''' that names the tag it wants passes. TagMask and TagData are cut or zero-padded to the
        ''' bytes their bit counts fill. A DataBitCount of 0 matches the data over the mask's
        ''' length, as the rewrite and kill specs that pass it expect of their 96-bit match.
        ''' </summary>
        Public Sub New(ByVal MB As C1G2MemoryBank, ByVal NonMatching As Boolean, ByVal Pointer As UInt16,
                       ByVal MaskBitCount As UInt16, ByVal TagMask As Byte(), ByVal DataBitCount As UInt16, ByVal TagData As Byte())
            Me.New()
            Me.MB = MB
            Me.Match = Not NonMatching
            Me.Pointer = Pointer
            Me.MaskBitCount = MaskBitCount
            Me.TagMask = LLRPWriter.FitBits(MaskBitCount, TagMask)
            If DataBitCount = 0 Then DataBitCount = MaskBitCount
            Me.DataBitCount = DataBitCount
            Me.TagData = LLRPWriter.FitBits(DataBitCount, TagData)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU8(CByte((MB << 6) Or If(Match, &H20, 0)))
            w.WriteU16(Pointer)
            w.WriteBitArray(MaskBitCount, TagMask)
            w.WriteBitArray(DataBitCount, TagData)
        End Sub
    End Class

    Public Class C1G2Write
        Inherits Parameter

        Public Property OpSpecID As UInt16
        Public Property AccessPassword As UInt32
        Public Property MB As C1G2MemoryBank
        Public Property WordPointer As UInt16
        Public Property WriteData As New List(Of UInt16)

        Public Sub New()
            MyBase.New(ParameterType.C1G2Write)
        End Sub

        Public Sub New(ByVal OpSpecID As UInt16, ByVal AccessPassword As UInt32, ByVal MB As C1G2MemoryBank, ByVal WordPointer As UInt16, ByVal WriteData As List(Of UInt16))
            Me.New()
            Me.OpSpecID = OpSpecID
            Me.AccessPassword = AccessPassword
            Me.MB = MB
            Me.WordPointer = WordPointer
            Me.WriteData.AddRange(WriteData)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU16(OpSpecID)
            w.WriteU32(AccessPassword)
            w.WriteU8(MB << 6)
            w.WriteU16(WordPointer)
            w.WriteU16Array(WriteData)
        End Sub
    End Class

    Public Class C1G2Kill
        Inherits Parameter

        Public Property OpSpecID As UInt16
        Public Property KillPassword As UInt32

        Public Sub New()
            MyBase.New(ParameterType.C1G2Kill)
        End Sub

        Public Sub New(ByVal OpSpecID As UInt16, ByVal KillPassword As UInt32)
            Me.New()
            Me.OpSpecID = OpSpecID
            Me.KillPassword = KillPassword
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU16(OpSpecID)
            w.WriteU32(KillPassword)
        End Sub
    End Class

    Public Class AccessReportSpec
        Inherits Parameter

        Public Property AccessReportTrigger As AccessReportTriggerType

        Public Sub New()
            MyBase.New(ParameterType.AccessReportSpec)
        End Sub

        Public Sub New(ByVal AccessReportTrigger As AccessReportTriggerType)
            Me.New()
            Me.AccessReportTrigger = AccessReportTrigger
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU8(AccessReportTrigger)
        End Sub
    End Class

End Namespace
