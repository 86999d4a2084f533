' Stands for the handheld's RFID reader: the LLRP 1.0.1 binary encoding (EPCglobal) that the
' reader speaks, written for this stand-in from the standard's message and parameter layouts
' (big-endian; message header version 1, type, length, ID; TLV and TV parameters). It reads any
' TLV or TV parameter and builds what the reader sends. It shares no code with RenleTro's LLRP
' client, so that each checks the other against the standard.
Imports System.Text

''' <summary>
''' Message type numbers of LLRP 1.0.1 (GET_SUPPORTED_VERSION is LLRP 1.1's, answered as well).
''' </summary>
Public Enum Msg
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
    READER_EVENT_NOTIFICATION = 63
    ENABLE_EVENTS_AND_REPORTS = 64
    KEEPALIVE_ACK = 72
    ERROR_MESSAGE = 100
End Enum

''' <summary>
''' Parameter type numbers: 1-127 are TV parameters, 128-1023 TLV parameters.
''' </summary>
Public Enum Par
    AntennaID = 1
    PeakRSSI = 6
    C1G2CRC = 11
    C1G2PC = 12
    EPC96 = 13
    AccessSpecID = 16
    UTCTimestamp = 128
    GeneralDeviceCapabilities = 137
    ReceiveSensitivityTableEntry = 139
    PerAntennaAirProtocol = 140
    GPIOCapabilities = 141
    LLRPCapabilities = 142
    RegulatoryCapabilities = 143
    UHFBandCapabilities = 144
    TransmitPowerLevelTableEntry = 145
    FrequencyInformation = 146
    FixedFrequencyTable = 148
    ROSpec = 177
    ROBoundarySpec = 178
    ROSpecStopTrigger = 182
    AISpec = 183
    AISpecStopTrigger = 184
    InventoryParameterSpec = 186
    AccessSpec = 207
    AccessSpecStopTrigger = 208
    AccessCommand = 209
    Identification = 218
    AntennaProperties = 221
    AntennaConfiguration = 222
    ROReportSpec = 237
    TagReportContentSelector = 238
    TagReportData = 240
    EPCData = 241
    ReaderEventNotificationData = 246
    ConnectionAttemptEvent = 256
    LLRPStatus = 287
    FieldError = 288
    ParameterError = 289
    C1G2LLRPCapabilities = 327
    UHFC1G2RFModeTable = 328
    UHFC1G2RFModeTableEntry = 329
    C1G2TagSpec = 338
    C1G2TargetTag = 339
    C1G2Write = 342
    C1G2Kill = 343
    C1G2EPCMemorySelector = 348
    C1G2WriteOpSpecResult = 350
    C1G2KillOpSpecResult = 351
End Enum

Public Enum StatusCode
    M_Success = 0
    M_ParameterError = 100
    M_FieldError = 101
    M_UnsupportedMessage = 109
    M_UnsupportedVersion = 110
    P_FieldError = 201
    A_Invalid = 300
    A_OutOfRange = 301
End Enum

''' <summary>
''' One received message or parameter: its type, where its fields begin and where its bytes end.
''' Field reads are big-endian, at byte offsets from the first field.
''' </summary>
Public Class Param
    Public ReadOnly Type As Integer
    Public ReadOnly IsMessage As Boolean
    Private ReadOnly mData As Byte()
    Private ReadOnly mFieldStart As Integer
    Private ReadOnly mEnd As Integer

    Public Sub New(ByVal Data As Byte(), ByVal Type As Integer, ByVal FieldStart As Integer, ByVal EndAt As Integer, ByVal IsMessage As Boolean)
        mData = Data
        Me.Type = Type
        mFieldStart = FieldStart
        mEnd = EndAt
        Me.IsMessage = IsMessage
    End Sub

    Public Function U8(ByVal Offset As Integer) As Integer
        Return mData(mFieldStart + Offset)
    End Function

    Public Function U16(ByVal Offset As Integer) As Integer
        Return (CInt(mData(mFieldStart + Offset)) << 8) Or mData(mFieldStart + Offset + 1)
    End Function

    Public Function U32(ByVal Offset As Integer) As UInteger
        Return (CUInt(U16(Offset)) << 16) Or CUInt(U16(Offset + 2))
    End Function

    Public Function Bytes(ByVal Offset As Integer, ByVal Count As Integer) As Byte()
        Dim Result(Count - 1) As Byte
        Array.Copy(mData, mFieldStart + Offset, Result, 0, Count)
        Return Result
    End Function

    ''' <summary>
    ''' The sub-parameters, which follow the fixed fields of this type.
    ''' </summary>
    Public Function Children() As List(Of Param)
        Return ReadParams(mData, mFieldStart + FixedSize(), mEnd)
    End Function

    Public Function Children(ByVal Type As Par) As List(Of Param)
        Return Children().FindAll(Function(p) p.Type = Type)
    End Function

    ''' <summary>
    ''' The first sub-parameter of the type, or Nothing.
    ''' </summary>
    Public Function Child(ByVal Type As Par) As Param
        Return Children().Find(Function(p) p.Type = Type)
    End Function

    ''' <summary>
    ''' Bytes of fixed fields before the sub-parameters, for the types whose sub-parameters the
    ''' reader reads.
    ''' </summary>
    Private Function FixedSize() As Integer
        If IsMessage Then
            Return If(Type = Msg.SET_READER_CONFIG, 1, 0)
        End If
        Select Case Type
            Case Par.ROSpec
                Return 6
            Case Par.AISpec
                Return 2 + 2 * U16(0)
            Case Par.ROSpecStopTrigger, Par.AISpecStopTrigger
                Return 5
            Case Par.InventoryParameterSpec, Par.ROReportSpec, Par.AccessSpecStopTrigger
                Return 3
            Case Par.AntennaConfiguration, Par.TagReportContentSelector
                Return 2
            Case Par.AccessSpec
                Return 12
            Case Else
                Return 0
        End Select
    End Function
End Class

Public Module Llrp

    ''' <summary>
    ''' Reads a received message whole; its header is checked by the caller.
    ''' </summary>
    Public Function MessageOf(ByVal Data As Byte()) As Param
        Return New Param(Data, ((Data(0) And 3) << 8) Or Data(1), 10, Data.Length, True)
    End Function

    ''' <summary>
    ''' Reads the TV and TLV parameters between Start and EndAt.
    ''' </summary>
    Public Function ReadParams(ByVal Data As Byte(), ByVal Start As Integer, ByVal EndAt As Integer) As List(Of Param)
        Dim List As New List(Of Param)
        Dim At As Integer = Start
        Dim Length As Integer

        Do While At < EndAt
            If (Data(At) And &H80) <> 0 Then
                Length = 1 + TvSize(Data(At) And &H7F)
                List.Add(New Param(Data, Data(At) And &H7F, At + 1, At + Length, False))
            Else
                Length = (CInt(Data(At + 2)) << 8) Or Data(At + 3)
                If Length < 4 Then
                    Throw New InvalidDataException("TLV parameter shorter than its header")
                End If
                List.Add(New Param(Data, ((Data(At) And 3) << 8) Or Data(At + 1), At + 4, At + Length, False))
            End If
            If At + Length > EndAt Then
                Throw New InvalidDataException("parameter runs past its container")
            End If
            At += Length
        Loop

        Return List
    End Function

    ''' <summary>
    ''' Value sizes of the standard's TV parameters.
    ''' </summary>
    Private Function TvSize(ByVal Type As Integer) As Integer
        Select Case Type
            Case 6
                Return 1
            Case 1, 7, 8, 10, 11, 12, 14, 15, 17
                Return 2
            Case 9, 16, 18
                Return 4
            Case 2, 3, 4, 5
                Return 8
            Case 13
                Return 12
            Case Else
                Throw New InvalidDataException("unknown TV parameter type " & Type)
        End Select
    End Function

#Region " Writers "

    Public Function Cat(ParamArray Parts As Byte()()) As Byte()
        Dim Buffer As New MemoryStream()
        For Each Part As Byte() In Parts
            If Part IsNot Nothing Then
                Buffer.Write(Part, 0, Part.Length)
            End If
        Next
        Return Buffer.ToArray()
    End Function

    Public Function U8(ByVal Value As Integer) As Byte()
        Return New Byte() {CByte(Value And &HFF)}
    End Function

    Public Function U16(ByVal Value As Integer) As Byte()
        Return New Byte() {CByte((Value >> 8) And &HFF), CByte(Value And &HFF)}
    End Function

    Public Function U32(ByVal Value As Long) As Byte()
        Return Cat(U16(CInt((Value >> 16) And &HFFFF)), U16(CInt(Value And &HFFFF)))
    End Function

    Public Function U64(ByVal Value As Long) As Byte()
        Return Cat(U32((Value >> 32) And &HFFFFFFFFL), U32(Value And &HFFFFFFFFL))
    End Function

    ''' <summary>
    ''' The words, big-endian, without a count.
    ''' </summary>
    Public Function Words(ByVal Values As UShort()) As Byte()
        Dim Parts As New List(Of Byte())
        For Each Value As UShort In Values
            Parts.Add(U16(Value))
        Next
        Return Cat(Parts.ToArray())
    End Function

    Public Function Utf8v(ByVal Text As String) As Byte()
        Dim Data As Byte() = Encoding.UTF8.GetBytes(Text)
        Return Cat(U16(Data.Length), Data)
    End Function

    Public Function Tlv(ByVal Type As Integer, ParamArray Parts As Byte()()) As Byte()
        Dim Body As Byte() = Cat(Parts)
        Return Cat(U16(Type And &H3FF), U16(Body.Length + 4), Body)
    End Function

    Public Function Tv(ByVal Type As Integer, ByVal Value As Byte()) As Byte()
        Return Cat(U8(&H80 Or Type), Value)
    End Function

    ''' <summary>
    ''' A version 1 message.
    ''' </summary>
    Public Function Message(ByVal Type As Integer, ByVal Id As UInteger, ParamArray Parts As Byte()()) As Byte()
        Dim Body As Byte() = Cat(Parts)
        Return Cat(U16((1 << 10) Or Type), U32(Body.Length + 10), U32(Id), Body)
    End Function

    Public Function Status(ByVal Code As StatusCode, Optional ByVal Description As String = "", Optional ByVal Detail As Byte() = Nothing) As Byte()
        Return Tlv(Par.LLRPStatus, U16(Code), Utf8v(Description), Detail)
    End Function

    Public Function FieldError(ByVal FieldNum As Integer, ByVal Code As StatusCode) As Byte()
        Return Tlv(Par.FieldError, U16(FieldNum), U16(Code))
    End Function

    ''' <summary>
    ''' A refusal for one field of a parameter the request carried.
    ''' </summary>
    Public Function ParameterFieldError(ByVal Type As Par, ByVal FieldNum As Integer, ByVal Code As StatusCode, ByVal Description As String) As Byte()
        Return Status(StatusCode.M_ParameterError, Description, _
            Tlv(Par.ParameterError, U16(Type), U16(StatusCode.P_FieldError), FieldError(FieldNum, Code)))
    End Function

#End Region

End Module
