Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports RenleTro.RFID.EPCglobal.LLRP

Namespace Llrp

    Public Class LlrpTests
        Private Const ROSPEC_ID As UInt32 = 14220UI
        Private Shared ReadOnly EPC As UInt16() = {&H3000US, &H1122US, &H3344US, &H5566US, &H7788US, &H99AAUS}

#Region " What LLRPControl builds "

        ''' <summary>
        ''' LLRPControl.BuildROSpec(ROSpecDuration_ms, AISpecDurationTime_ms) for antenna 1 at power
        ''' index 7 and sensitivity index 3.
        ''' </summary>
        Private Shared Function BuildROSpec() As ROSpec
            Dim Boundary As New ROBoundarySpec()
            Boundary.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Null)
            Boundary.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Duration, 3000UI)
            Dim Inventory As New C1G2InventoryCommand(False)
            Inventory.SubParameters.Add(New C1G2RFControl(2, 3))
            Inventory.SubParameters.Add(New C1G2SingulationControl(2, 1, 320))
            Dim InvPara As New InventoryParameterSpec(1010, AirProtocols.EPCGlobalClass1Gen2)
            Dim Cfg As New AntennaConfiguration(1US)
            Cfg.RFReceiver.Add(New RFReceiver(3US))
            Cfg.RFTransmitter.Add(New RFTransmitter(5, 1, 7US))
            Cfg.AirProtocolInventoryCommandSettings.Add(Inventory)
            InvPara.SubParameters.Add(Cfg)
            Dim Ai As New AISpec()
            Ai.AntennaIDs.Add(1US)
            Ai.SubParameters.Add(New AISpecStopTrigger(AISpecStopTriggerType.Duration, 1000UI))
            Ai.SubParameters.Add(InvPara)
            Dim Content As New TagReportContentSelector()
            Content.EnableAntennaID = True
            Content.EnablePeakRSSI = True
            Content.SubParameters.Add(New C1G2EPCMemorySelector(True, True))
            Dim Report As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_AISpec, 0)
            Report.SubParameters.Add(Content)
            Dim Spec As New ROSpec(ROSPEC_ID, 1, ROSpecState.Disabled)
            Spec.SubParameters.Add(Boundary)
            Spec.SubParameters.Add(Ai)
            Spec.SubParameters.Add(Report)
            Return Spec
        End Function

        ''' <summary>
        ''' BuildTagWriteAccessSpec (Kill False) or BuildKillAccessSpec (Kill True) for the 96-bit
        ''' tag EPC, whose full data is its EPC words and two zero words.
        ''' </summary>
        Private Shared Function BuildAccessSpec(ByVal Kill As Boolean) As AccessSpec
            Dim FullData As New List(Of UInt16)(EPC)
            FullData.AddRange({0US, 0US})
            Dim FullBytes As Byte() = FullData.SelectMany(Function(w) New Byte() {CByte(w >> 8), CByte(w And &HFF)}).ToArray()
            Dim Mask As Byte() = Enumerable.Repeat(CByte(&HFF), 14).ToArray()
            Dim TagSpec As New C1G2TagSpec()
            Dim Cmd As New AccessCommand()
            Cmd.SubParameters.Add(TagSpec)
            If Kill Then
                TagSpec.SubParameters.Add(New C1G2TargetTag(C1G2MemoryBank.PC__EPC_bits, False, &H20, 96, Mask, &H0, FullBytes))
                Cmd.SubParameters.Add(New C1G2Write(&H23, CUInt(0), C1G2MemoryBank.Reserved, 2, New List(Of UInt16)({0US, 0US})))
                Cmd.SubParameters.Add(New C1G2Kill(&H27, CUInt(0)))
            Else
                TagSpec.SubParameters.Add(New C1G2TargetTag(C1G2MemoryBank.PC__EPC_bits, False, &H20, 112, Mask, 112, FullBytes))
                Cmd.SubParameters.Add(New C1G2Write(&H23, CUInt(0), C1G2MemoryBank.PC__EPC_bits, 2, FullData))
            End If
            Dim Spec As New AccessSpec(0, 1, AirProtocols.EPCGlobalClass1Gen2, AccessSpecState.Disabled, ROSPEC_ID)
            Spec.SubParameters.Add(New AccessSpecStopTrigger(AccessSpecStopTriggerType.Operation_Count, 1))
            Spec.SubParameters.Add(Cmd)
            Spec.SubParameters.Add(New AccessReportSpec(AccessReportTriggerType.Whenever_AccessSpec_is_complete))
            Return Spec
        End Function

#End Region

#Region " Helpers "

        Private Shared Function Bytes(ByVal HexText As String) As Byte()
            HexText = HexText.Replace(" ", "")
            Return Enumerable.Range(0, HexText.Length \ 2).Select(Function(i) Convert.ToByte(HexText.Substring(2 * i, 2), 16)).ToArray()
        End Function

        Private Shared Function ReadAll(ByVal Stream As IO.Stream, ByVal Count As Integer) As Byte()
            Dim Data As Byte() = New Byte(Count - 1) {}
            Dim n As Integer = 0
            Do While n < Count
                Dim r As Integer = Stream.Read(Data, n, Count - n)
                If r = 0 Then Return Nothing
                n += r
            Loop
            Return Data
        End Function

        Private Shared Function Hex(ByVal Data As Byte()) As String
            Return BitConverter.ToString(Data).Replace("-", "")
        End Function

        ''' <summary>
        ''' A TLV parameter: type, length (header included), then the parts.
        ''' </summary>
        Private Shared Function Tlv(ByVal Type As Integer, ByVal ParamArray Parts As String()) As String
            Dim Body As String = String.Join("", Parts).Replace(" ", "")
            Return (Type * &H10000 + 4 + Body.Length \ 2).ToString("X8") & Body
        End Function

        ''' <summary>
        ''' A message: version 1 and type, length (header included), message ID, then the parts.
        ''' </summary>
        Private Shared Function Msg(ByVal Type As Integer, ByVal ID As UInt32, ByVal ParamArray Parts As String()) As Byte()
            Dim Body As String = String.Join("", Parts).Replace(" ", "")
            Return Bytes((&H400 + Type).ToString("X4") & (10 + Body.Length \ 2).ToString("X8") & ID.ToString("X8") & Body)
        End Function

        ''' <summary>
        ''' Asserts that two decoded trees hold the same classes and the same public values.
        ''' </summary>
        Private Shared Sub AssertSameTree(ByVal Expected As Object, ByVal Actual As Object)
            If TypeOf Expected Is Parameter OrElse TypeOf Expected Is Message Then
                Assert.Equal(Expected.GetType(), Actual.GetType())
                For Each p As Reflection.PropertyInfo In Expected.GetType().GetProperties()
                    AssertSameTree(p.GetValue(Expected), p.GetValue(Actual))
                Next
            ElseIf TypeOf Expected Is IEnumerable AndAlso TypeOf Expected IsNot String Then
                Dim e As List(Of Object) = DirectCast(Expected, IEnumerable).Cast(Of Object)().ToList()
                Dim a As List(Of Object) = DirectCast(Actual, IEnumerable).Cast(Of Object)().ToList()
                Assert.Equal(e.Count, a.Count)
                For i As Integer = 0 To e.Count - 1
                    AssertSameTree(e(i), a(i))
                Next
            Else
                Assert.Equal(Expected, Actual)
            End If
        End Sub

        Private Shared Function RoundTrip(ByVal Type As MessageType, ByVal Spec As Parameter, ByVal Golden As String) As Message
            Dim Request As New Message(Type)
            Request.MessageID = 7
            Request.SubParameters.Add(Spec)
            Dim Data As Byte() = Request.Encode()
            If Golden IsNot Nothing Then Assert.Equal(Golden, Hex(Data))
            Dim Decoded As Message = Message.Decode(Data)
            AssertSameTree(Request, Decoded)
            Return Decoded
        End Function

#End Region

        ' The expected bytes were checked field by field against an independent LLRP dissector.
        <Fact>
        Public Sub ROSpecEncodesToTheStandardLayoutAndDecodesBack()
            RoundTrip(MessageType.ADD_ROSPEC, BuildROSpec(),
                "04140000007E0000000700B100740000378C010000B2001200B300050000B60009010000" &
                "0BB800B700460001000100B8000901000003E800BA003503F20100DE002E000100DF0006" &
                "000300E0000A000500010007014A001800014F0008000200030150000B80000100000140" &
                "00ED001201000000EE000B1400015C0005C0")
        End Sub

        <Fact>
        Public Sub WriteAndKillAccessSpecsEncodeToTheStandardLayoutAndDecodeBack()
            ' C1G2TargetTag: EPC bank, Match bit set, pointer 32, 112-bit mask and 112 bits of data
            ' (the EPC and one zero word); then C1G2Write of 8 words at word 2.
            Dim Written As Message = RoundTrip(MessageType.ADD_ACCESSSPEC, BuildAccessSpec(False),
                "0428000000740000000700CF006A00000000000101000000378C00D0000701000100D100" &
                "4E0152002B015300276000200070FFFFFFFFFFFFFFFFFFFFFFFFFFFF0070300011223344" &
                "5566778899AA00000156001F00230000000040000200083000112233445566778899AA00" &
                "00000000EF000501")
            Dim Target As C1G2TargetTag = DirectCast(Written.SubParameters(0).SubParameters(1).SubParameters(0).SubParameters(0), C1G2TargetTag)
            Assert.True(Target.Match)
            Dim Killed As Message = RoundTrip(MessageType.ADD_ACCESSSPEC, BuildAccessSpec(True), Nothing)
            Assert.IsType(Of C1G2Kill)(Killed.SubParameters(0).SubParameters(1).SubParameters(2))
        End Sub

        <Fact>
        Public Sub ReportDecodesTagsAntennaRssiPcAndOpResults()
            Dim Data As Byte() = Msg(61, 5,
                Tlv(240, "8D 3000 1122 3344 5566 7788 99AA", "81 0002", "86 C8", "8C 3000", "90 000003E9",
                    Tlv(350, "00 0023 0008")),
                Tlv(240, Tlv(241, "0080 3000 1122 3344 5566 7788 99AA BBCC DDEE"), Tlv(351, "01 0027")))
            Dim Report As RO_ACCESS_REPORT = DirectCast(Message.Decode(Data), RO_ACCESS_REPORT)

            Assert.Equal(2, Report.TagReportData.Count)
            Dim Tag As List(Of Parameter) = Report.TagReportData(0).SubParameters
            Assert.Equal(EPC, DirectCast(Tag(0), EPC96).EPCAsWords)
            Assert.Equal(2US, DirectCast(Tag(1), AntennaID).AntennaID)
            Assert.Equal(CSByte(-56), DirectCast(Tag(2), PeakRSSI).PeakRSSI)
            Assert.Equal(&H3000US, DirectCast(Tag(3), C1G2PC).PCBits)
            Assert.Equal(1001UI, DirectCast(Tag(4), AccessSpecID).AccessSpecID)
            Dim Write As C1G2WriteOpSpecResult = DirectCast(Tag(5), C1G2WriteOpSpecResult)
            Assert.Equal(C1G2WriteOpResult.Write_Success, Write.Result)
            Assert.Equal(&H23US, Write.OpSpecID)
            Assert.Equal(8US, Write.NumWordsWritten)

            Tag = Report.TagReportData(1).SubParameters
            Assert.Equal(New UInt16() {&H3000, &H1122, &H3344, &H5566, &H7788, &H99AA, &HBBCC, &HDDEE}, DirectCast(Tag(0), EPCData).EPCAsWords)
            Assert.Equal(C1G2KillOpResult.Zero_Kill_Password_Error, DirectCast(Tag(1), C1G2KillOpSpecResult).Result)
        End Sub

        <Fact>
        Public Sub UnknownParametersAreSkippedAndCustomOnesReadOnceRegistered()
            ' A FirstSeenTimestampUTC (TV 2) and a TLV of type 900 have no class; the EPC after them
            ' is still read, and the message encodes back unchanged.
            Dim Data As Byte() = Msg(61, 1, Tlv(240, "82 0000000000000001", Tlv(900, Tlv(287, "0000 0000")), "8D 3000 1122 3344 5566 7788 99AA"))
            Dim Report As RO_ACCESS_REPORT = DirectCast(Message.Decode(Data), RO_ACCESS_REPORT)
            Dim Tag As List(Of Parameter) = Report.TagReportData(0).SubParameters
            Assert.Equal(GetType(Parameter), Tag(0).GetType())
            Assert.Equal(900, CInt(Tag(1).Type))
            Assert.Empty(Tag(1).SubParameters)
            Assert.Equal(EPC, DirectCast(Tag(2), EPC96).EPCAsWords)
            Assert.Equal(Hex(Data), Hex(Report.Encode()))

            RenleTro.RFID.Motorola.LLRP.MessageFactory.Register()
            RenleTro.RFID.Motorola.LLRP.ParameterFactory.Register()
            Dim Custom As CUSTOM_MESSAGE = DirectCast(Message.Decode(Msg(1023, 2, "000000A1 05 ABCD")), CUSTOM_MESSAGE)
            Assert.Equal(161UI, Custom.VendorIdentifier)
            Assert.Equal(CByte(5), Custom.MessageSubtype)
            Assert.Equal(New Byte() {&HAB, &HCD}, Custom.Data)
            Report = DirectCast(Message.Decode(Msg(61, 3, Tlv(240, Tlv(1023, "000000A1 00000007 EE"), "8D 3000 1122 3344 5566 7788 99AA"))), RO_ACCESS_REPORT)
            Dim Param As Custom = DirectCast(Report.TagReportData(0).SubParameters(0), Custom)
            Assert.Equal(7UI, Param.ParameterSubtype)
            Assert.Equal(New Byte() {&HEE}, Param.Data)
        End Sub

        ''' <summary>
        ''' A reader on a loopback port greets the client, sends a KEEPALIVE, answers DELETE_ROSPEC
        ''' first with a response under another message ID and then with an ERROR_MESSAGE under the
        ''' request's, and answers CLOSE_CONNECTION.
        ''' </summary>
        <Fact>
        Public Sub ErrorMessageAnswersTheRequestWithItsMessageID()
            Dim Listener As New TcpListener(IPAddress.Loopback, 0)
            Listener.Start()
            Dim Port As Integer = DirectCast(Listener.LocalEndpoint, IPEndPoint).Port
            Dim AckID As UInt32 = 0
            Dim Reader As New Thread(
                Sub()
                    Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream()
                        Dim Send As Action(Of Byte()) = Sub(b) Stream.Write(b, 0, b.Length)
                        Send(Msg(63, 1, Tlv(246, Tlv(128, "0000000000000001"), Tlv(256, "0000"))))
                        Send(Msg(62, 77))
                        Do
                            Dim Header As Byte() = ReadAll(Stream, 10)
                            If Header Is Nothing OrElse ReadAll(Stream, Header(5) + 256 * Header(4) - 10) Is Nothing Then Return
                            Dim Type As Integer = (Header(0) And 3) * 256 + Header(1)
                            Dim ID As UInt32 = CUInt(Header(8)) * 256UI + Header(9)
                            Select Case Type
                                Case 72
                                    AckID = ID
                                Case 21
                                    Send(Msg(31, ID + 1000UI, Tlv(287, "0000 0000")))
                                    Send(Msg(100, ID, Tlv(287, "006D 0002 6E6F")))
                                Case 14
                                    Send(Msg(4, ID, Tlv(287, "0000 0000")))
                                    Return
                            End Select
                        Loop
                    End Using
                End Sub)
            Reader.IsBackground = True
            Reader.Start()

            Dim Comm As New LLRPComm()
            Dim KeepAlives As Integer = 0
            AddHandler Comm.OnKeepAlive, Sub(s) Interlocked.Increment(KeepAlives)
            Comm.Timeout_ms = 2000
            Try
                Assert.True(Comm.ConnectAndWait("127.0.0.1:" & Port))
                Dim Request As New SpecIDMessage(MessageType.DELETE_ROSPEC, 0)
                Dim Response As Message = Nothing
                Dim ErrorMessage As ERROR_MESSAGE = Nothing
                Assert.False(Comm.SendMessage(Of Message)(Request, Response, ErrorMessage))
                Assert.Null(Response)
                Assert.Equal(Request.MessageID, ErrorMessage.MessageID)
                Assert.Equal(LLRPStatusCode.M_UnsupportedMessage, ErrorMessage.LLRPStatus.StatusCode)
                Assert.Equal("no", ErrorMessage.LLRPStatus.ErrorDescription)
                Assert.False(Comm.DeleteROSpec(0))
                Assert.Equal(1, KeepAlives)
                Assert.Equal(77UI, AckID)
                Comm.Disconnect()
                Assert.False(Comm.IsConnected)
                Assert.True(Reader.Join(2000))
            Finally
                Comm.Disconnect()
                Listener.Stop()
            End Try
        End Sub

    End Class

End Namespace
