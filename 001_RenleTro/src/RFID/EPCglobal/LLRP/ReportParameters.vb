Namespace RFID.EPCglobal.LLRP

    ''' <summary>
    ''' One tag in a report. Its EPC (EPC96 or EPCData), antenna, RSSI, PC bits, AccessSpecID and op
    ''' spec results are all in SubParameters.
    ''' </summary>
    Public Class TagReportData
        Inherits Parameter

        Public Sub New()
            MyBase.New(ParameterType.TagReportData)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
        End Sub
    End Class

    ''' <summary>
    ''' An EPC of any length, as a bit count and the words that hold it.
    ''' </summary>
    Public Class EPCData
        Inherits Parameter

        Public Property EPCAsWords As UInt16()

        Public Sub New()
            MyBase.New(ParameterType.EPCData)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            Dim EPCLengthBits As UInt16
            EPCAsWords = ToWords(r.ReadBitArray(EPCLengthBits))
        End Sub
    End Class

    ''' <summary>
    ''' A 96-bit EPC (TV parameter), as six words.
    ''' </summary>
    Public Class EPC96
        Inherits Parameter

        Public Property EPCAsWords As UInt16() = New UInt16(5) {}

        Public Sub New()
            MyBase.New(ParameterType.EPC_96)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            EPCAsWords = ToWords(r.ReadBytes(12))
        End Sub
    End Class

    Public Class AntennaID
        Inherits Parameter

        Public Property AntennaID As UInt16

        Public Sub New()
            MyBase.New(ParameterType.AntennaID)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            AntennaID = r.ReadU16()
        End Sub
    End Class

    ''' <summary>
    ''' The tag's strongest signal, in dBm.
    ''' </summary>
    Public Class PeakRSSI
        Inherits Parameter

        Public Property PeakRSSI As SByte

        Public Sub New()
            MyBase.New(ParameterType.PeakRSSI)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            Dim Value As Integer = r.ReadU8()
            PeakRSSI = CSByte(If(Value > 127, Value - 256, Value))
        End Sub
    End Class

    Public Class C1G2PC
        Inherits Parameter

        Public Property PCBits As UInt16

        Public Sub New()
            MyBase.New(ParameterType.C1G2PC)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            PCBits = r.ReadU16()
        End Sub
    End Class

    Public Class AccessSpecID
        Inherits Parameter

        Public Property AccessSpecID As UInt32

        Public Sub New()
            MyBase.New(ParameterType.AccessSpecID)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            AccessSpecID = r.ReadU32()
        End Sub
    End Class

    Public Class C1G2WriteOpSpecResult
        Inherits Parameter

        Public Property Result As C1G2WriteOpResult
        Public Property NumWordsWritten As UInt16

        Public Sub New()
            MyBase.New(ParameterType.C1G2WriteOpSpecResult)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            Result = CType(r.ReadU8(), C1G2WriteOpResult)
            r.ReadU16() ' OpSpecID
            NumWordsWritten = r.ReadU16()
        End Sub
    End Class

    Public Class C1G2KillOpSpecResult
        Inherits Parameter

        Public Property Result As C1G2KillOpResult

        Public Sub New()
            MyBase.New(ParameterType.C1G2KillOpSpecResult)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            Result = CType(r.ReadU8(), C1G2KillOpResult)
            r.ReadU16() ' OpSpecID
        End Sub
    End Class

    ''' <summary>
    ''' A reader event: its timestamp and the event parameters (ConnectionAttemptEvent and others)
    ''' in SubParameters.
    ''' </summary>
    Public Class ReaderEventNotificationData
        Inherits Parameter

        Public Sub New()
            MyBase.New(ParameterType.ReaderEventNotificationData)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
        End Sub
    End Class

    ''' <summary>
    ''' The reader's answer to a connection: Success lets the client go on.
    ''' </summary>
    Public Class ConnectionAttemptEvent
        Inherits Parameter

        Public Property Status As ConnectionAttemptStatusType

        Public Sub New()
            MyBase.New(ParameterType.ConnectionAttemptEvent)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            Status = CType(r.ReadU16(), ConnectionAttemptStatusType)
        End Sub
    End Class

    ''' <summary>
    ''' The outcome of a request. FieldError and ParameterError details stay in SubParameters.
    ''' </summary>
    Public Class LLRPStatus
        Inherits Parameter

        Public Property StatusCode As LLRPStatusCode
        Public Property ErrorDescription As String = ""

        Public Sub New()
            MyBase.New(ParameterType.LLRPStatus)
        End Sub

        Friend Overrides Sub DecodeFields(ByVal r As LLRPReader)
            StatusCode = CType(r.ReadU16(), LLRPStatusCode)
            ErrorDescription = r.ReadUtf8()
        End Sub

        Public Overrides Function ToString() As String
            If String.IsNullOrEmpty(ErrorDescription) Then
                Return StatusCode.ToString()
            End If
            Return StatusCode.ToString() & ": " & ErrorDescription
        End Function
    End Class

End Namespace
