Namespace RFID.EPCglobal.LLRP

    ''' <summary>
    ''' LLRP 1.0.1 parameter type numbers. Types 1-127 are TV parameters (a type byte with its top
    ''' bit set, then a value of fixed length); the others are TLV parameters (type, length,
    ''' fields, sub-parameters).
    ''' </summary>
    Public Enum ParameterType As UInt16
        AntennaID = 1
        PeakRSSI = 6
        C1G2PC = 12
        EPC_96 = 13
        AccessSpecID = 16
        GeneralDeviceCapabilities = 137
        ReceiveSensitivityTableEntry = 139
        RegulatoryCapabilities = 143
        UHFBandCapabilities = 144
        TransmitPowerLevelTableEntry = 145
        ROSpec = 177
        ROBoundarySpec = 178
        ROSpecStartTrigger = 179
        ROSpecStopTrigger = 182
        AISpec = 183
        AISpecStopTrigger = 184
        InventoryParameterSpec = 186
        AccessSpec = 207
        AccessSpecStopTrigger = 208
        AccessCommand = 209
        Identification = 218
        AntennaConfiguration = 222
        RFReceiver = 223
        RFTransmitter = 224
        ROReportSpec = 237
        TagReportContentSelector = 238
        AccessReportSpec = 239
        TagReportData = 240
        EPCData = 241
        ReaderEventNotificationSpec = 244
        EventNotificationState = 245
        ReaderEventNotificationData = 246
        ConnectionAttemptEvent = 256
        LLRPStatus = 287
        C1G2LLRPCapabilities = 327
        C1G2InventoryCommand = 330
        C1G2Filter = 331
        C1G2TagInventoryMask = 332
        C1G2TagInventoryStateUnawareFilterAction = 334
        C1G2RFControl = 335
        C1G2SingulationControl = 336
        C1G2TagSpec = 338
        C1G2TargetTag = 339
        C1G2Write = 342
        C1G2Kill = 343
        C1G2EPCMemorySelector = 348
        C1G2WriteOpSpecResult = 350
        C1G2KillOpSpecResult = 351
        Custom = 1023
    End Enum

    ''' <summary>
    ''' An LLRP parameter. A type with no class of its own, or one not registered, decodes into a
    ''' plain Parameter that keeps its body unread, so it is skipped and encodes back unchanged.
    ''' </summary>
    Public Class Parameter
        ''' <summary>
        ''' Value length in bytes of each LLRP 1.0.1 TV parameter type, indexed by type.
        ''' </summary>
        Private Shared ReadOnly TVLength As Integer() = {-1, 2, 8, 8, 8, 8, 1, 2, 2, 4, 2, 2, 2, 12, 2, 2, 4, 2, 4}
        Private Shared ReadOnly mFactory As New Dictionary(Of UInt16, Func(Of Parameter))

        Private mType As ParameterType
        Private mSubParameters As New List(Of Parameter)
        Private mBody As Byte()

        Shared Sub New()
            Register(ParameterType.AntennaID, Function() New AntennaID())
            Register(ParameterType.PeakRSSI, Function() New PeakRSSI())
            Register(ParameterType.C1G2PC, Function() New C1G2PC())
            Register(ParameterType.EPC_96, Function() New EPC96())
            Register(ParameterType.AccessSpecID, Function() New AccessSpecID())
            Register(ParameterType.GeneralDeviceCapabilities, Function() New GeneralDeviceCapabilities())
            Register(ParameterType.ReceiveSensitivityTableEntry, Function() New ReceiveSensitivityTableEntry())
            Register(ParameterType.RegulatoryCapabilities, Function() New RegulatoryCapabilities())
            Register(ParameterType.UHFBandCapabilities, Function() New UHFBandCapabilities())
            Register(ParameterType.TransmitPowerLevelTableEntry, Function() New TransmitPowerLevelTableEntry())
            Register(ParameterType.Identification, Function() New Identification())
            Register(ParameterType.TagReportData, Function() New TagReportData())
            Register(ParameterType.EPCData, Function() New EPCData())
            Register(ParameterType.ReaderEventNotificationData, Function() New ReaderEventNotificationData())
            Register(ParameterType.ConnectionAttemptEvent, Function() New ConnectionAttemptEvent())
            Register(ParameterType.LLRPStatus, Function() New LLRPStatus())
            Register(ParameterType.C1G2LLRPCapabilities, Function() New C1G2LLRPCapabilities())
            Register(ParameterType.C1G2WriteOpSpecResult, Function() New C1G2WriteOpSpecResult())
            Register(ParameterType.C1G2KillOpSpecResult, Function() New C1G2KillOpSpecResult())
        End Sub

        Public Sub New(ByVal Type As ParameterType)
            mType = Type
        End Sub

        ''' <summary>
        ''' Makes the decoder read parameters of this type with the given class.
        ''' </summary>
        Friend Shared Sub Register(ByVal Type As ParameterType, ByVal Create As Func(Of Parameter))
            SyncLock mFactory
                mFactory(CUShort(Type)) = Create
            End SyncLock
        End Sub

        Public ReadOnly Property Type() As ParameterType
            Get
                Return mType
            End Get
        End Property

        ''' <summary>
        ''' The sub-parameters that no typed member of the class holds, in their encoding order.
        ''' </summary>
        Public ReadOnly Property SubParameters() As List(Of Parameter)
            Get
                Return mSubParameters
            End Get
        End Property

        ''' <summary>
        ''' Writes the fields that come before the sub-parameters (a TV parameter's value). A plain
        ''' parameter writes the body it was decoded with.
        ''' </summary>
        Friend Overridable Sub EncodeFields(ByVal w As LLRPWriter)
            If mBody IsNot Nothing Then
                w.WriteBytes(mBody)
            End If
        End Sub

        ''' <summary>
        ''' Reads the fields. A plain parameter keeps the whole body, sub-parameters included.
        ''' </summary>
        Friend Overridable Sub DecodeFields(ByVal r As LLRPReader)
            mBody = r.ReadBytes(r.Remaining)
        End Sub

        ''' <summary>
        ''' The sub-parameters to encode after the fields: typed members first, in the standard's
        ''' order, then SubParameters.
        ''' </summary>
        Friend Overridable Function EncodedParameters() As IEnumerable(Of Parameter)
            Return mSubParameters
        End Function

        ''' <summary>
        ''' Takes one decoded sub-parameter; classes with typed members keep theirs there.
        ''' </summary>
        Friend Overridable Sub AddDecoded(ByVal Param As Parameter)
            mSubParameters.Add(Param)
        End Sub

        Friend Sub Encode(ByVal w As LLRPWriter)
            If mType < 128 Then
                w.WriteU8(CByte(&H80 Or mType))
                EncodeFields(w)
                Return
            End If
            Dim Start As Integer = w.Position
            w.WriteU16(mType And &H3FFUS)
            w.WriteU16(0)
            EncodeFields(w)
            For Each p As Parameter In EncodedParameters()
                p.Encode(w)
            Next
            w.Patch(Start + 2, CUInt(w.Position - Start), 2)
        End Sub

        ''' <summary>
        ''' Reads one parameter. A TV parameter of a type LLRP 1.0.1 does not define has no known
        ''' length and cannot be skipped: it throws InvalidDataException.
        ''' </summary>
        Friend Shared Function Decode(ByVal r As LLRPReader) As Parameter
            Dim Param As Parameter
            Dim Body As LLRPReader
            Dim First As Byte = r.PeekU8()

            If (First And &H80) <> 0 Then
                Dim TVType As Integer = r.ReadU8() And &H7F
                If TVType >= TVLength.Length OrElse TVLength(TVType) < 0 Then
                    Throw New IO.InvalidDataException("Unknown LLRP TV parameter type " & TVType)
                End If
                Param = Create(CUShort(TVType))
                Param.DecodeFields(r.Slice(TVLength(TVType)))
                Return Param
            End If

            Dim Type As UInt16 = r.ReadU16() And &H3FFUS
            Dim Length As Integer = r.ReadU16()
            Body = r.Slice(Length - 4)
            Param = Create(Type)
            Param.DecodeFields(Body)
            Do While Body.Remaining > 0
                Param.AddDecoded(Decode(Body))
            Loop
            Return Param
        End Function

        Private Shared Function Create(ByVal Type As UInt16) As Parameter
            Dim Factory As Func(Of Parameter) = Nothing
            SyncLock mFactory
                mFactory.TryGetValue(Type, Factory)
            End SyncLock
            If Factory Is Nothing Then
                Return New Parameter(CType(Type, ParameterType))
            End If
            Return Factory()
        End Function

        ''' <summary>
        ''' The first sub-parameter of class T, or Nothing.
        ''' </summary>
        Friend Shared Function Find(Of T As Parameter)(ByVal Params As IEnumerable(Of Parameter)) As T
            For Each p As Parameter In Params
                If TypeOf p Is T Then
                    Return DirectCast(p, T)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Words from bytes, most significant byte first; an odd last byte fills the high half.
        ''' </summary>
        Friend Shared Function ToWords(ByVal Data As Byte()) As UInt16()
            Dim Words As UInt16() = New UInt16((Data.Length + 1) \ 2 - 1) {}
            For i As Integer = 0 To Data.Length - 1
                Words(i \ 2) = Words(i \ 2) Or CUShort(CUInt(Data(i)) << If(i Mod 2 = 0, 8, 0))
            Next
            Return Words
        End Function

        Friend Shared Function ToInt16(ByVal Value As UInt16) As Int16
            Return CShort(If(Value > 32767US, CInt(Value) - 65536, CInt(Value)))
        End Function
    End Class

End Namespace
