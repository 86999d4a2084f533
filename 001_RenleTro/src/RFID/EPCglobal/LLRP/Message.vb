Namespace RFID.EPCglobal.LLRP

    ''' <summary>
    ''' LLRP 1.0.1 message type numbers (GET_SUPPORTED_VERSION and its response are LLRP 1.1's).
    ''' </summary>
    Public Enum MessageType As UInt16
        ''' <summary>
        ''' Most responses here are their request's number plus 10 (GET_READER_CAPABILITIES 1 to 11,
        ''' ADD_ROSPEC 20 to 30, GET_SUPPORTED_VERSION 46 to 56), but CLOSE_CONNECTION is 14 and its
        ''' response is 4. Every value fits the 10 bits that Encode keeps, and CUSTOM_MESSAGE at
        ''' 1023 is the largest.
        ''' </summary>
        GET_READER_CAPABILITIES = 1
        GET_READER_CONFIG = 2
        SET_READER_CONFIG = 3
        CLOSE_CONNECTION_RESPONSE = 4
        GET_READER_CAPABILITIES_RESPONSE = 11
        GET_READER_CONFIG_RESPONSE = 12
        SET_READER_CONFIG_RESPONSE = 13
        CLOSE_CONNECTION = 14
        ADD_ROSPEC = 20
        DELETE_ROSPEC = 21
        START_ROSPEC = 22
        ENABLE_ROSPEC = 24
        ADD_ROSPEC_RESPONSE = 30
        DELETE_ROSPEC_RESPONSE = 31
        START_ROSPEC_RESPONSE = 32
        ENABLE_ROSPEC_RESPONSE = 34
        ADD_ACCESSSPEC = 40
        DELETE_ACCESSSPEC = 41
        ENABLE_ACCESSSPEC = 42
        GET_SUPPORTED_VERSION = 46
        ADD_ACCESSSPEC_RESPONSE = 50
        DELETE_ACCESSSPEC_RESPONSE = 51
        ENABLE_ACCESSSPEC_RESPONSE = 52
        GET_SUPPORTED_VERSION_RESPONSE = 56
        RO_ACCESS_REPORT = 61
        KEEPALIVE = 62
        READER_EVENT_NOTIFICATION = 63
        ENABLE_EVENTS_AND_REPORTS = 64
        KEEPALIVE_ACK = 72
        ERROR_MESSAGE = 100
        CUSTOM_MESSAGE = 1023
    End Enum

    ''' <summary>
    ''' An LLRP message: a 10-byte header (3 reserved bits, version 1 in 3 bits, the type in 10 bits,
    ''' a 32-bit length that counts the header, a 32-bit message ID), then fields and parameters,
    ''' all big-endian. A plain Message carries parameters only (ADD_ROSPEC, KEEPALIVE and so on);
    ''' one of a type the decoder does not know keeps its body unread.
    ''' </summary>
    Public Class Message
        Public Const VERSION As Byte = 1
        ''' <summary>
        ''' This dictionary is keyed by the raw 10-bit type number and shared by all threads. Both
        ''' Register and Decode touch it only while holding its lock.
        ''' </summary>
        Private Shared ReadOnly mFactory As New Dictionary(Of UInt16, Func(Of Message))

        Private mType As MessageType
        Private mMessageID As UInt32
        Private mSubParameters As New List(Of Parameter)
        ''' <summary>
        ''' Only Decode sets this flag, and only for a type with no registered factory. With it set,
        ''' DecodeFields keeps the whole body so that Encode can write it back unchanged.
        ''' </summary>
        Private mRaw As Boolean
        Private mBody As Byte()

        Shared Sub New()
            For Each t As MessageType In New MessageType() {MessageType.CLOSE_CONNECTION_RESPONSE, MessageType.GET_READER_CAPABILITIES_RESPONSE,
                    MessageType.GET_READER_CONFIG_RESPONSE, MessageType.ADD_ROSPEC_RESPONSE, MessageType.DELETE_ROSPEC_RESPONSE,
                    MessageType.START_ROSPEC_RESPONSE, MessageType.ENABLE_ROSPEC_RESPONSE, MessageType.ADD_ACCESSSPEC_RESPONSE,
                    MessageType.DELETE_ACCESSSPEC_RESPONSE, MessageType.ENABLE_ACCESSSPEC_RESPONSE}
                ' The type is copied into a variable declared inside the loop, so each lambda
                ' keeps its own type instead of depending on how the loop variable is captured.
                Dim StatusType As MessageType = t
                Register(t, Function() New StatusMessage(StatusType))
            Next
            Register(MessageType.SET_READER_CONFIG_RESPONSE, Function() New SET_READER_CONFIG_RESPONSE())
            Register(MessageType.GET_SUPPORTED_VERSION_RESPONSE, Function() New GET_SUPPORTED_VERSION_RESPONSE())
            Register(MessageType.RO_ACCESS_REPORT, Function() New RO_ACCESS_REPORT())
            Register(MessageType.READER_EVENT_NOTIFICATION, Function() New READER_EVENT_NOTIFICATION())
            ' Any type not registered here, KEEPALIVE for one, decodes as a plain Message in raw
            ' mode.
            Register(MessageType.ERROR_MESSAGE, Function() New ERROR_MESSAGE())
        End Sub

        ''' <summary>
        ''' A message built this way has no raw body, so it encodes only its header, any fields a
        ''' subclass adds, and SubParameters.
        ''' </summary>
        Public Sub New(ByVal Type As MessageType)
            mType = Type
        End Sub

        ''' <summary>
        ''' Makes the decoder read messages of this type with the given class.
        ''' </summary>
        Friend Shared Sub Register(ByVal Type As MessageType, ByVal Create As Func(Of Message))
            SyncLock mFactory
                ' Assigning through the indexer replaces any earlier factory for the same type, so
                ' the last registration wins.
                mFactory(CUShort(Type)) = Create
            End SyncLock
        End Sub

        Public ReadOnly Property Type() As MessageType
            Get
                Return mType
            End Get
        End Property

        ''' <summary>
        ''' A response carries its request's ID. LLRPComm gives a request with ID 0 a fresh one.
        ''' </summary>
        Public Property MessageID() As UInt32
            Get
                Return mMessageID
            End Get
            Set(ByVal Value As UInt32)
                mMessageID = Value
            End Set
        End Property

        ''' <summary>
        ''' This is the live list, not a copy. Parameters added to it before Encode are written in
        ''' list order.
        ''' </summary>
        Public ReadOnly Property SubParameters() As List(Of Parameter)
            Get
                Return mSubParameters
            End Get
        End Property

        Friend Overridable Sub EncodeFields(ByVal w As LLRPWriter)
            ' mBody is only ever filled by a raw decode, so a message built in code writes nothing
            ' here.
            If mBody IsNot Nothing Then
                w.WriteBytes(mBody)
            End If
        End Sub

        Friend Overridable Sub DecodeFields(ByVal r As LLRPReader)
            If mRaw Then
                ' This reads the whole body, parameters included. Decode's parameter loop then
                ' finds nothing left to read, and SubParameters stays empty.
                mBody = r.ReadBytes(r.Remaining)
            End If
        End Sub

        ''' <summary>
        ''' This method and AddDecoded are the hooks a subclass overrides. RO_ACCESS_REPORT and
        ''' READER_EVENT_NOTIFICATION override AddDecoded so that their typed parameters stay out of
        ''' SubParameters.
        ''' </summary>
        Friend Overridable Function EncodedParameters() As IEnumerable(Of Parameter)
            Return mSubParameters
        End Function

        Friend Overridable Sub AddDecoded(ByVal Param As Parameter)
            mSubParameters.Add(Param)
        End Sub

        Public Function Encode() As Byte()
            Dim w As New LLRPWriter
            ' The version is shifted above the 10 type bits and the top 3 reserved bits are left
            ' zero. For example, ADD_ROSPEC (20 = &H14) gives &H400 Or &H14 = &H0414.
            w.WriteU16(CUShort((CUInt(VERSION) << 10) Or (mType And &H3FFUS)))
            ' This is a placeholder for the length. The total is only known once the fields and
            ' parameters have been written.
            w.WriteU32(0)
            w.WriteU32(mMessageID)
            EncodeFields(w)
            For Each p As Parameter In EncodedParameters()
                p.Encode(w)
            Next
            ' Overwrites the placeholder at byte offset 2 with the final length, header included.
            ' A message with no fields and no parameters gives 10.
            w.Patch(2, CUInt(w.Position), 4)
            Return w.ToArray()
        End Function

        ''' <summary>
        ''' Decodes one whole message. Malformed data throws InvalidDataException.
        ''' </summary>
        Public Shared Function Decode(ByVal Data As Byte()) As Message
            Dim r As New LLRPReader(Data, 0, Data.Length)
            ' The mask drops the version and reserved bits. The version is never checked, so any
            ' version decodes.
            Dim Type As UInt16 = r.ReadU16() And &H3FFUS
            Dim Length As UInt32 = r.ReadU32()
            Dim ID As UInt32 = r.ReadU32()
            ' A length under 10 cannot hold the header, and a length above Data.Length cannot be a
            ' whole message. Any bytes past Length are ignored.
            If Length < 10UI OrElse Length > CUInt(Data.Length) Then
                Throw New IO.InvalidDataException("Bad LLRP message length " & Length)
            End If
            ' The body reader is confined to the Length - 10 bytes after the header. For example,
            ' Length 10 gives an empty body and a message with no parameters.
            Dim Body As LLRPReader = r.Slice(CInt(Length) - 10)
            Dim Factory As Func(Of Message) = Nothing
            Dim Msg As Message

            SyncLock mFactory
                mFactory.TryGetValue(Type, Factory)
            End SyncLock
            If Factory Is Nothing Then
                ' An unregistered number still goes into the enum value as it stands, even if no
                ' MessageType member names it.
                Msg = New Message(CType(Type, MessageType))
                Msg.mRaw = True
            Else
                Msg = Factory()
            End If
            Msg.MessageID = ID
            ' Fields are read before the loop because they come before the parameters in the body.
            ' The loop then decodes parameters until the body is used up, and any
            ' InvalidDataException from Parameter.Decode passes through to the caller.
            Msg.DecodeFields(Body)
            Do While Body.Remaining > 0
                Msg.AddDecoded(Parameter.Decode(Body))
            Loop
            Return Msg
        End Function
    End Class

    ''' <summary>
    ''' A response, or ERROR_MESSAGE, whose LLRPStatus says how the request went.
    ''' </summary>
    Public Class StatusMessage
        Inherits Message

        Public Sub New(ByVal Type As MessageType)
            MyBase.New(Type)
        End Sub

        Public ReadOnly Property LLRPStatus() As LLRPStatus
            Get
                ' Returns the first LLRPStatus in SubParameters, or Nothing when there is none, as
                ' on a response built in code.
                Return Parameter.Find(Of LLRPStatus)(SubParameters)
            End Get
        End Property
    End Class

    Public Class SET_READER_CONFIG_RESPONSE
        Inherits StatusMessage

        Public Sub New()
            MyBase.New(MessageType.SET_READER_CONFIG_RESPONSE)
        End Sub
    End Class

    ''' <summary>
    ''' The reader's answer to a request it could not take as a message (unknown type, bad
    ''' version, malformed).
    ''' </summary>
    Public Class ERROR_MESSAGE
        Inherits StatusMessage

        Public Sub New()
            MyBase.New(MessageType.ERROR_MESSAGE)
        End Sub
    End Class

    Public Class GET_SUPPORTED_VERSION_RESPONSE
        Inherits StatusMessage

        Public Property CurrentVersion As Byte
        Public Property SupportedVersion As Byte

        Public Sub New()
            MyBase.New(MessageType.GET_SUPPORTED_VERSION_RESPONSE)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            ' The two version bytes come first. The LLRPStatus after them is decoded by the
            ' parameter loop into SubParameters.
            CurrentVersion = r.ReadU8()
            SupportedVersion = r.ReadU8()
        End Sub
    End Class

    ''' <summary>
    ''' DELETE_ROSPEC, START_ROSPEC, ENABLE_ROSPEC, DELETE_ACCESSSPEC and ENABLE_ACCESSSPEC: one spec
    ''' ID, where 0 means all specs.
    ''' </summary>
    Public Class SpecIDMessage
        Inherits Message

        Public Property SpecID As UInt32

        Public Sub New(ByVal Type As MessageType, ByVal SpecID As UInt32)
            MyBase.New(Type)
            Me.SpecID = SpecID
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' The spec ID is written as 4 bytes straight after the header; 0 selects all specs.
            w.WriteU32(SpecID)
        End Sub
    End Class

    Public Class GET_READER_CAPABILITIES
        Inherits Message

        Public Property RequestedData As GetReaderCapabilitiesRequestedData

        Public Sub New()
            MyBase.New(MessageType.GET_READER_CAPABILITIES)
        End Sub

        Public Sub New(ByVal RequestedData As GetReaderCapabilitiesRequestedData)
            Me.New()
            Me.RequestedData = RequestedData
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' A single byte that is 0 unless it is set through the property or the constructor;
            ' any parameters in SubParameters follow it.
            w.WriteU8(RequestedData)
        End Sub
    End Class

    Public Class GET_READER_CONFIG
        Inherits Message

        Public Property AntennaID As UInt16
        Public Property RequestedData As GetReaderConfigRequestedData
        Public Property GPIPortNum As UInt16
        Public Property GPOPortNum As UInt16

        Public Sub New()
            MyBase.New(MessageType.GET_READER_CONFIG)
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' The field order is fixed at 2 + 1 + 2 + 2 = 7 bytes, so a message with no parameters
            ' encodes to 17 bytes.
            w.WriteU16(AntennaID)
            w.WriteU8(RequestedData)
            w.WriteU16(GPIPortNum)
            w.WriteU16(GPOPortNum)
        End Sub
    End Class

    ''' <summary>
    ''' Reader configuration (ReaderEventNotificationSpec, AntennaConfiguration and so on) in
    ''' SubParameters; ResetToFactoryDefault resets the reader first.
    ''' </summary>
    Public Class SET_READER_CONFIG
        Inherits Message

        Public Property ResetToFactoryDefault As Boolean

        Public Sub New()
            MyBase.New(MessageType.SET_READER_CONFIG)
        End Sub

        Public Sub New(ByVal MessageID As UInt32, ByVal ResetToFactoryDefault As Boolean)
            Me.New()
            Me.MessageID = MessageID
            Me.ResetToFactoryDefault = ResetToFactoryDefault
        End Sub

        Friend Overrides Sub EncodeFields(ByVal w As LLRPWriter)
            ' The flag is the top bit of one byte and the lower 7 bits stay zero. True writes &H80
            ' and False writes 0.
            w.WriteU8(If(ResetToFactoryDefault, CByte(&H80), CByte(0)))
        End Sub
    End Class

    ''' <summary>
    ''' Tag reports: TagReportData holds the tags, SubParameters anything else.
    ''' </summary>
    Public Class RO_ACCESS_REPORT
        Inherits Message

        ''' <summary>
        ''' The list starts empty and only AddDecoded fills it, in the order the reader sent the
        ''' tags.
        ''' </summary>
        Public Property TagReportData As New List(Of TagReportData)

        Public Sub New()
            MyBase.New(MessageType.RO_ACCESS_REPORT)
        End Sub

        Friend Overrides Sub AddDecoded(ByVal Param As Parameter)
            ' The test is on the type number, not the class. The DirectCast relies on Parameter's
            ' shared constructor, which registers TagReportData so that this number decodes into
            ' that class.
            If Param.Type = ParameterType.TagReportData Then
                TagReportData.Add(DirectCast(Param, LLRP.TagReportData))
            Else
                MyBase.AddDecoded(Param)
            End If
        End Sub
    End Class

    Public Class READER_EVENT_NOTIFICATION
        Inherits Message

        Public Property ReaderEventNotificationData As ReaderEventNotificationData

        Public Sub New()
            MyBase.New(MessageType.READER_EVENT_NOTIFICATION)
        End Sub

        Friend Overrides Sub AddDecoded(ByVal Param As Parameter)
            If Param.Type = ParameterType.ReaderEventNotificationData Then
                ' If the body carries more than one of these, each later one replaces the earlier.
                ReaderEventNotificationData = DirectCast(Param, LLRP.ReaderEventNotificationData)
            Else
                MyBase.AddDecoded(Param)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A vendor's own message (type 1023), whose vendor ID, subtype and data are skipped. It is
    ''' decoded as such once RenleTro.RFID.Motorola.LLRP.MessageFactory.Register has run.
    ''' </summary>
    Public Class CUSTOM_MESSAGE
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.CUSTOM_MESSAGE)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            ' Reading the rest leaves nothing for Decode's parameter loop, so SubParameters stays
            ' empty after decoding.
            r.ReadBytes(r.Remaining) ' vendor ID, subtype and the vendor's data
        End Sub
    End Class

End Namespace
