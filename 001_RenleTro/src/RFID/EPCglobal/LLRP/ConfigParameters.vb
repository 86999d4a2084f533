Namespace RFID.EPCglobal.LLRP

    Public Class Identification
        Inherits Parameter

        Public Property IDType As IdentificationType
        Public Property ReaderID As New List(Of Byte)

        Public Sub New()
            MyBase.New(ParameterType.Identification)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU8(IDType)
            w.WriteU8Array(ReaderID)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            IDType = CType(r.ReadU8(), IdentificationType)
            ReaderID = r.ReadU8Array()
        End Sub
    End Class

    ''' <summary>
    ''' The reader's make, model, firmware and antenna count. Its ReceiveSensitivityTableEntries and
    ''' the other capability parameters are in SubParameters.
    ''' </summary>
    Public Class GeneralDeviceCapabilities
        Inherits Parameter

        Public Property MaxNumberOfAntennaSupported As UInt16
        Public Property CanSetAntennaProperties As Boolean
        Public Property HasUTCClockCapability As Boolean
        Public Property DeviceManufacturerName As UInt32
        Public Property ModelName As UInt32
        Public Property ReaderFirmwareVersion As String = ""

        Public Sub New()
            MyBase.New(ParameterType.GeneralDeviceCapabilities)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU16(MaxNumberOfAntennaSupported)
            w.WriteU16(CUShort(If(CanSetAntennaProperties, &H8000, 0) Or If(HasUTCClockCapability, &H4000, 0)))
            w.WriteU32(DeviceManufacturerName)
            w.WriteU32(ModelName)
            w.WriteUtf8(ReaderFirmwareVersion)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            MaxNumberOfAntennaSupported = r.ReadU16()
            Dim Bits As UInt16 = r.ReadU16()
            CanSetAntennaProperties = (Bits And &H8000) <> 0
            HasUTCClockCapability = (Bits And &H4000) <> 0
            DeviceManufacturerName = r.ReadU32()
            ModelName = r.ReadU32()
            ReaderFirmwareVersion = r.ReadUtf8()
        End Sub
    End Class

    Public Class ReceiveSensitivityTableEntry
        Inherits Parameter

        Public Property Index As UInt16
        Public Property ReceiveSensitivityValue As Int16

        Public Sub New()
            MyBase.New(ParameterType.ReceiveSensitivityTableEntry)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU16(Index)
            w.WriteU16(CUShort(ReceiveSensitivityValue And &HFFFF))
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            Index = r.ReadU16()
            ReceiveSensitivityValue = ToInt16(r.ReadU16())
        End Sub
    End Class

    ''' <summary>
    ''' Country and standard; UHFBandCapabilities is in SubParameters.
    ''' </summary>
    Public Class RegulatoryCapabilities
        Inherits Parameter

        Public Property CountryCode As UInt16
        Public Property CommunicationsStandard As UInt16

        Public Sub New()
            MyBase.New(ParameterType.RegulatoryCapabilities)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU16(CountryCode)
            w.WriteU16(CommunicationsStandard)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            CountryCode = r.ReadU16()
            CommunicationsStandard = r.ReadU16()
        End Sub
    End Class

    ''' <summary>
    ''' TransmitPowerLevelTableEntries, frequency information and RF modes, in SubParameters.
    ''' </summary>
    Public Class UHFBandCapabilities
        Inherits Parameter

        Public Sub New()
            MyBase.New(ParameterType.UHFBandCapabilities)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
        End Sub
    End Class

    Public Class TransmitPowerLevelTableEntry
        Inherits Parameter

        Public Property Index As UInt16
        Public Property TransmitPowerValue As Int16

        Public Sub New()
            MyBase.New(ParameterType.TransmitPowerLevelTableEntry)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU16(Index)
            w.WriteU16(CUShort(TransmitPowerValue And &HFFFF))
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            Index = r.ReadU16()
            TransmitPowerValue = ToInt16(r.ReadU16())
        End Sub
    End Class

    Public Class C1G2LLRPCapabilities
        Inherits Parameter

        Public Property CanSupportBlockErase As Boolean
        Public Property CanSupportBlockWrite As Boolean
        Public Property MaxNumSelectFiltersPerQuery As UInt16

        Public Sub New()
            MyBase.New(ParameterType.C1G2LLRPCapabilities)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU8(CByte(If(CanSupportBlockErase, &H80, 0) Or If(CanSupportBlockWrite, &H40, 0)))
            w.WriteU16(MaxNumSelectFiltersPerQuery)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            Dim Bits As Byte = r.ReadU8()
            CanSupportBlockErase = (Bits And &H80) <> 0
            CanSupportBlockWrite = (Bits And &H40) <> 0
            MaxNumSelectFiltersPerQuery = r.ReadU16()
        End Sub
    End Class

    Public Class ReaderEventNotificationSpec
        Inherits Parameter

        Public Property EventNotificationState As New List(Of EventNotificationState)

        Public Sub New()
            MyBase.New(ParameterType.ReaderEventNotificationSpec)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
        End Sub

        Friend Overrides Function EncodedParameters() As IEnumerable(Of Parameter)
            Dim List As New List(Of Parameter)(EventNotificationState)
            List.AddRange(SubParameters)
            Return List
        End Function

        Friend Overrides Sub AddDecoded(ByVal Param As Parameter)
            If Param.Type = ParameterType.EventNotificationState Then
                EventNotificationState.Add(DirectCast(Param, LLRP.EventNotificationState))
            Else
                MyBase.AddDecoded(Param)
            End If
        End Sub
    End Class

    Public Class EventNotificationState
        Inherits Parameter

        Public Property EventType As NotificationEventType
        Public Property NotificationState As Boolean

        Public Sub New()
            MyBase.New(ParameterType.EventNotificationState)
        End Sub

        Public Sub New(ByVal EventType As NotificationEventType, ByVal NotificationState As Boolean)
            Me.New()
            Me.EventType = EventType
            Me.NotificationState = NotificationState
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU16(EventType)
            w.WriteU8(If(NotificationState, CByte(&H80), CByte(0)))
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            EventType = CType(r.ReadU16(), NotificationEventType)
            NotificationState = (r.ReadU8() And &H80) <> 0
        End Sub
    End Class

    ''' <summary>
    ''' A vendor's own parameter (type 1023): vendor ID, subtype and the vendor's data. It is
    ''' decoded as such once RenleTro.RFID.Motorola.LLRP.ParameterFactory.Register has run.
    ''' </summary>
    Public Class Custom
        Inherits Parameter

        Public Property VendorIdentifier As UInt32
        Public Property ParameterSubtype As UInt32
        Public Property Data As Byte() = New Byte() {}

        Public Sub New()
            MyBase.New(ParameterType.Custom)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            w.WriteU32(VendorIdentifier)
            w.WriteU32(ParameterSubtype)
            w.WriteBytes(Data)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            VendorIdentifier = r.ReadU32()
            ParameterSubtype = r.ReadU32()
            Data = r.ReadBytes(r.Remaining)
        End Sub
    End Class

End Namespace
