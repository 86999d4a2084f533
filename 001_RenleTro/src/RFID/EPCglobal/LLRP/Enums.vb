Namespace RFID.EPCglobal.LLRP

    ''' <summary>
    ''' These are the codes an LLRPStatus carries. SendAndCheck accepts only M_Success and logs any
    ''' other code as a failure. The prefixes group the codes by hundreds: M_ in the 100s, P_ in the
    ''' 200s, A_ in the 300s and R_ in the 400s.
    ''' </summary>
    Public Enum LLRPStatusCode As UInt16
        M_Success = 0
        M_ParameterError = 100
        M_FieldError = 101
        M_UnexpectedParameter = 102
        M_MissingParameter = 103
        M_DuplicateParameter = 104
        M_OverflowParameter = 105
        M_OverflowField = 106
        M_UnknownParameter = 107
        M_UnknownField = 108
        M_UnsupportedMessage = 109
        M_UnsupportedVersion = 110
        M_UnsupportedParameter = 111
        P_ParameterError = 200
        P_FieldError = 201
        P_UnexpectedParameter = 202
        P_MissingParameter = 203
        P_DuplicateParameter = 204
        P_OverflowParameter = 205
        P_OverflowField = 206
        P_UnknownParameter = 207
        P_UnknownField = 208
        P_UnsupportedParameter = 209
        A_Invalid = 300
        A_OutOfRange = 301
        R_DeviceError = 401
    End Enum

    ''' <summary>
    ''' GET_READER_CAPABILITIES sends this value as its RequestedData byte. All (0) asks for every
    ''' capability group.
    ''' </summary>
    Public Enum GetReaderCapabilitiesRequestedData As Byte
        All = 0
        General_Device_Capabilities = 1
        LLRP_Capabilities = 2
        Regulatory_Capabilities = 3
        LLRP_Air_Protocol_Capabilities = 4
    End Enum

    ''' <summary>
    ''' This is GET_READER_CONFIG's RequestedData. GetReaderConfig sends it together with the
    ''' antenna ID and the GPI and GPO port numbers it is given.
    ''' </summary>
    Public Enum GetReaderConfigRequestedData As Byte
        All = 0
        Identification = 1
        AntennaProperties = 2
        AntennaConfiguration = 3
        ROReportSpec = 4
        ReaderEventNotificationSpec = 5
        AccessReportSpec = 6
        LLRPConfigurationStateValue = 7
        KeepaliveSpec = 8
        GPIPortCurrentState = 9
        GPOWriteData = 10
        EventsAndReports = 11
    End Enum

    ''' <summary>
    ''' Identification.DecodeFields casts its first byte to this type without checking the range.
    ''' </summary>
    Public Enum IdentificationType As Byte
        MACAddress = 0
        EPC = 1
    End Enum

    ''' <summary>
    ''' This is the status of a ConnectionAttemptEvent. Start presets
    ''' Failed_Reason_Other_Than_A_Connection_Already_Exists, so a timeout or a dropped link reports
    ''' that value, and it returns True only on Success.
    ''' </summary>
    Public Enum ConnectionAttemptStatusType As UInt16
        Success = 0
        Failed_A_Reader_Initiated_Connection_Already_Exists = 1
        Failed_A_Client_Initiated_Connection_Already_Exists = 2
        Failed_Reason_Other_Than_A_Connection_Already_Exists = 3
        Another_Connection_Attempted = 4
    End Enum

    ''' <summary>
    ''' EventNotificationState's event types.
    ''' </summary>
    Public Enum NotificationEventType As UInt16
        HoppingEvent = 0
        GPIEvent = 1
        ROSpecEvent = 2
        ReportBufferFillWarning = 3
        ReaderExceptionEvent = 4
        RFSurveyEvent = 5
        AISpecEvent = 6
        AISpecEventWithDetails = 7
        AntennaEvent = 8
    End Enum

    Public Enum ROSpecState As Byte
        Disabled = 0
        Inactive = 1
        Active = 2
    End Enum

    Public Enum ROSpecStartTriggerType As Byte
        Null = 0
        Immediate = 1
        Periodic = 2
        GPI = 3
    End Enum

    Public Enum ROSpecStopTriggerType As Byte
        Null = 0
        Duration = 1
        GPI_With_Timeout = 2
    End Enum

    Public Enum AISpecStopTriggerType As Byte
        Null = 0
        Duration = 1
        GPI_With_Timeout = 2
        Tag_Observation = 3
    End Enum

    Public Enum AirProtocols As Byte
        Unspecified = 0
        EPCGlobalClass1Gen2 = 1
    End Enum

    Public Enum ROReportTriggerType As Byte
        None = 0
        Upon_N_Tags_Or_End_Of_AISpec = 1
        Upon_N_Tags_Or_End_Of_ROSpec = 2
    End Enum

    ''' <summary>
    ''' AccessSpec.EncodeFields shifts this value left by 7. Active (1) becomes &amp;H80, the top
    ''' bit of its byte, and Disabled stays 0.
    ''' </summary>
    Public Enum AccessSpecState As Byte
        Disabled = 0
        Active = 1
    End Enum

    ''' <summary>
    ''' AccessSpecStopTrigger writes this as one byte, followed by its 16-bit OperationCountValue.
    ''' </summary>
    Public Enum AccessSpecStopTriggerType As Byte
        Null = 0
        Operation_Count = 1
    End Enum

    ''' <summary>
    ''' AccessReportSpec writes this value as a single byte.
    ''' </summary>
    Public Enum AccessReportTriggerType As Byte
        Whenever_ROReport_Is_Generated = 0
        Whenever_AccessSpec_is_complete = 1
    End Enum

    ''' <summary>
    ''' Gen2 memory banks: reserved (passwords), EPC (CRC, PC bits, EPC), TID and user.
    ''' </summary>
    Public Enum C1G2MemoryBank As Byte
        ''' <summary>
        ''' The value is shifted into the top two bits of a byte (MB &lt;&lt; 6). User (3) becomes
        ''' &amp;HC0 and PC__EPC_bits (1) becomes &amp;H40. C1G2TargetTag then ORs &amp;H20 into
        ''' that byte for Match.
        ''' </summary>
        Reserved = 0
        PC__EPC_bits = 1
        TID = 2
        User = 3
    End Enum

    Public Enum C1G2TruncateAction As Byte
        Unspecified = 0
        Do_Not_Truncate = 1
        Truncate = 2
    End Enum

    ''' <summary>
    ''' State-unaware Select actions: what happens to SL for matching and for non-matching tags.
    ''' </summary>
    Public Enum C1G2StateUnawareAction As Byte
        SL_Assert_Deassert = 0
        SL_Assert_Nothing = 1
        Nothing_SL_Deassert = 2
        SL_Deassert_Nothing = 3
        SL_Deassert_Assert = 4
        Nothing_SL_Assert = 5
    End Enum

    ''' <summary>
    ''' These are write results. Their numbers differ from the kill results: Insufficient_Power is 3
    ''' here but 2 in C1G2KillOpResult, so the two enums must not be compared by value.
    ''' </summary>
    Public Enum C1G2WriteOpResult As Byte
        Write_Success = 0
        Tag_Memory_Overrun_Error = 1
        Tag_Memory_Locked_Error = 2
        Insufficient_Power = 3
        Nonspecific_Tag_Error = 4
        No_Response_From_Tag = 5
        Nonspecific_Reader_Error = 6
    End Enum

    ''' <summary>
    ''' The numbering here is one lower than the write results from Insufficient_Power onward,
    ''' because Zero_Kill_Password_Error takes the slot that the two memory errors use there.
    ''' </summary>
    Public Enum C1G2KillOpResult As Byte
        Kill_Success = 0
        Zero_Kill_Password_Error = 1
        Insufficient_Power = 2
        Nonspecific_Tag_Error = 3
        No_Response_From_Tag = 4
        Nonspecific_Reader_Error = 5
    End Enum

End Namespace
