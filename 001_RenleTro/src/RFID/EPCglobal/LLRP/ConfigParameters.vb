Namespace RFID.EPCglobal.LLRP

    ''' <summary>
    ''' Only DecodeFields is overridden here, so this parameter is filled from a reader's answer,
    ''' such as the Params that GetReaderConfig returns.
    ''' </summary>
    Public Class Identification
        Inherits Parameter

        Public Property IDType As IdentificationType
        Public Property ReaderID As New List(Of Byte)

        Public Sub New()
            MyBase.New(ParameterType.Identification)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            ' The ID type is the first byte. A byte that no member names still casts, and leaves
            ' an unnamed IdentificationType value.
            IDType = CType(r.ReadU8(), IdentificationType)
            ' The ID is a u8v: ReadU8Array reads a 16-bit byte count and then that many bytes, and
            ' a count that runs past the parameter throws InvalidDataException.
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
        Public Property DeviceManufacturerName As UInt32
        Public Property ModelName As UInt32
        Public Property ReaderFirmwareVersion As String = ""

        Public Sub New()
            MyBase.New(ParameterType.GeneralDeviceCapabilities)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            ' Fields are read in wire order. The 16-bit word skipped next must still be consumed,
            ' or the manufacturer, model and firmware fields would each start two bytes early.
            MaxNumberOfAntennaSupported = r.ReadU16()
            r.ReadU16() ' antenna property and UTC clock flags
            ' Manufacturer and model arrive as 32-bit numbers, not text. Only the firmware version
            ' is a string.
            DeviceManufacturerName = r.ReadU32()
            ModelName = r.ReadU32()
            ' ReadUtf8 takes a 16-bit length and then that many UTF-8 bytes.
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

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            Index = r.ReadU16()
            ' LLRPReader has no signed read, so the raw 16 bits are read unsigned and ToInt16
            ' supplies the signed property value.
            ReceiveSensitivityValue = ToInt16(r.ReadU16())
        End Sub
    End Class

    ''' <summary>
    ''' Country and standard; UHFBandCapabilities is in SubParameters.
    ''' </summary>
    Public Class RegulatoryCapabilities
        Inherits Parameter

        Public Sub New()
            MyBase.New(ParameterType.RegulatoryCapabilities)
        End Sub

        ''' <summary>
        ''' The four bytes are read and dropped, so no property holds them. They must still be
        ''' consumed so that what follows starts at its true offset.
        ''' </summary>
        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            r.ReadBytes(4) ' country code and communications standard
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

        ''' <summary>
        ''' This parameter has no fields of its own, so nothing is read here and all its bytes are
        ''' left for its sub-parameters.
        ''' </summary>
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

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            Index = r.ReadU16()
            ' This is the same unsigned read and ToInt16 conversion as the sensitivity entry
            ' above.
            TransmitPowerValue = ToInt16(r.ReadU16())
        End Sub
    End Class

    Public Class C1G2LLRPCapabilities
        Inherits Parameter

        Public Sub New()
            MyBase.New(ParameterType.C1G2LLRPCapabilities)
        End Sub

        ''' <summary>
        ''' The three bytes are consumed and dropped so that nothing after them is misread.
        ''' </summary>
        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            r.ReadBytes(3) ' block erase and write flags, filters per query
        End Sub
    End Class

    Public Class ReaderEventNotificationSpec
        Inherits Parameter

        ''' <summary>
        ''' These states are kept apart from SubParameters and are joined with them only when the
        ''' parameter is encoded.
        ''' </summary>
        Public Property EventNotificationState As New List(Of EventNotificationState)

        Public Sub New()
            MyBase.New(ParameterType.ReaderEventNotificationSpec)
        End Sub

        ''' <summary>
        ''' Builds a new list so that neither source list is changed. The EventNotificationState
        ''' entries go out first and any other SubParameters follow them.
        ''' </summary>
        Friend Overrides Function EncodedParameters() As IEnumerable(Of Parameter)
            Dim List As New List(Of Parameter)(EventNotificationState)
            List.AddRange(SubParameters)
            Return List
        End Function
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
            ' Writes the event type as a u16, then one byte whose top bit carries the state. True
            ' gives &H80 and False gives 0.
            w.WriteU16(EventType)
            w.WriteU8(If(NotificationState, CByte(&H80), CByte(0)))
        End Sub
    End Class

    ''' <summary>
    ''' A vendor's own parameter (type 1023), whose body is kept unread. It is decoded as such
    ''' once RenleTro.RFID.Motorola.LLRP.ParameterFactory.Register has run.
    ''' </summary>
    Public Class Custom
        Inherits Parameter

        Public Sub New()
            MyBase.New(ParameterType.Custom)
        End Sub
    End Class

End Namespace
