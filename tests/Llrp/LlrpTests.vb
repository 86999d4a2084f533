Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports RenleTro.RFID.EPCglobal.LLRP

Namespace Llrp

    Public Class LlrpTests
        Private Shared ReadOnly EPC As UInt16() = {&H3000US, &H1122US, &H3344US, &H5566US, &H7788US, &H99AAUS}

#Region " Helpers "

        ''' <summary>
        ''' Strips spaces, then parses each pair of hex digits into one byte; with an odd count of
        ''' digits, integer division drops the last one.
        ''' </summary>
        Private Shared Function Bytes(ByVal HexText As String) As Byte()
            HexText = HexText.Replace(" ", "")
            Return Enumerable.Range(0, HexText.Length \ 2).Select(Function(i) Convert.ToByte(HexText.Substring(2 * i, 2), 16)).ToArray()
        End Function

        ''' <summary>
        ''' Stream.Read may return fewer bytes than asked, so it loops until Count bytes have
        ''' arrived. It returns Nothing if the stream ends first, which the reader thread treats as
        ''' the client having gone away.
        ''' </summary>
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

        ''' <summary>
        ''' A TLV parameter: type, length (header included), then the parts.
        ''' </summary>
        Private Shared Function Tlv(ByVal Type As Integer, ByVal ParamArray Parts As String()) As String
            Dim Body As String = String.Join("", Parts).Replace(" ", "")
            ' The length counts the 4-byte header plus the body's bytes, which is half its hex
            ' digits. For Tlv(350, "00 0023 0008") the body has 5 bytes, so the length is 9 and
            ' the header is 350 * &H10000 + 9, written as "015E0009".
            Return (Type * &H10000 + 4 + Body.Length \ 2).ToString("X8") & Body
        End Function

        ''' <summary>
        ''' A message: version 1 and type, length (header included), message ID, then the parts.
        ''' </summary>
        Private Shared Function Msg(ByVal Type As Integer, ByVal ID As UInt32, ByVal ParamArray Parts As String()) As Byte()
            Dim Body As String = String.Join("", Parts).Replace(" ", "")
            ' Adding &H400 puts version 1 above the 10-bit type, and the length counts the 10-byte
            ' header. Msg(62, 77) gives "043E", then "0000000A", then "0000004D", with no body.
            Return Bytes((&H400 + Type).ToString("X4") & (10 + Body.Length \ 2).ToString("X8") & ID.ToString("X8") & Body)
        End Function

#End Region

        <Fact>
        Public Sub ReportDecodesTagsAntennaRssiPcAndOpResults()
            ' The report holds two TagReportData (type 240). The first carries one-byte-typed
            ' parameters whose order the assertions below follow by index, plus a TLV 350 nested
            ' after them. The second carries an EPCData TLV with a 0x0080 (128) bit count, which
            ' is the eight words checked below, and a TLV 351.
            Dim Data As Byte() = Msg(61, 5,
                Tlv(240, "8D 3000 1122 3344 5566 7788 99AA", "81 0002", "86 C8", "8C 3000", "90 000003E9",
                    Tlv(350, "00 0023 0008")),
                Tlv(240, Tlv(241, "0080 3000 1122 3344 5566 7788 99AA BBCC DDEE"), Tlv(351, "01 0027")))
            ' DirectCast throws if Decode returns any other message class, so a wrong type number
            ' fails here.
            Dim Report As RO_ACCESS_REPORT = DirectCast(Message.Decode(Data), RO_ACCESS_REPORT)

            Assert.Equal(2, Report.TagReportData.Count)
            Dim Tag As List(Of Parameter) = Report.TagReportData(0).SubParameters
            Assert.Equal(EPC, DirectCast(Tag(0), EPC96).EPCAsWords)
            Assert.Equal(2US, DirectCast(Tag(1), AntennaID).AntennaID)
            ' The single byte C8 is 200 unsigned, which reads as 200 - 256 = -56 when taken as a
            ' signed byte.
            Assert.Equal(CSByte(-56), DirectCast(Tag(2), PeakRSSI).PeakRSSI)
            Assert.Equal(&H3000US, DirectCast(Tag(3), C1G2PC).PCBits)
            Assert.Equal(1001UI, DirectCast(Tag(4), AccessSpecID).AccessSpecID)
            Dim Write As C1G2WriteOpSpecResult = DirectCast(Tag(5), C1G2WriteOpSpecResult)
            Assert.Equal(C1G2WriteOpResult.Write_Success, Write.Result)
            Assert.Equal(8US, Write.NumWordsWritten)

            Tag = Report.TagReportData(1).SubParameters
            ' Unlike EPC96, which is fixed at six words, EPCData takes its word count from its bit
            ' count: 128 bits gives eight words, the two extra ones being BBCC and DDEE.
            Assert.Equal(New UInt16() {&H3000, &H1122, &H3344, &H5566, &H7788, &H99AA, &HBBCC, &HDDEE}, DirectCast(Tag(0), EPCData).EPCAsWords)
            Assert.Equal(C1G2KillOpResult.Zero_Kill_Password_Error, DirectCast(Tag(1), C1G2KillOpSpecResult).Result)
        End Sub

        <Fact>
        Public Sub UnknownParametersAreSkippedAndCustomOnesReadOnceRegistered()
            ' A FirstSeenTimestampUTC (TV 2) and a TLV of type 900 have no class; the EPC after them
            ' is still read.
            Dim Data As Byte() = Msg(61, 1, Tlv(240, "82 0000000000000001", Tlv(900, Tlv(287, "0000 0000")), "8D 3000 1122 3344 5566 7788 99AA"))
            ' The TV 2 parameter carries an 8-byte value that the decoder has to step over by its
            ' known size, and TLV 900 is stepped over by its header length. The EPC that follows
            ' both is only found if neither skip misaligns the rest.
            Dim Report As RO_ACCESS_REPORT = DirectCast(Message.Decode(Data), RO_ACCESS_REPORT)
            Dim Tag As List(Of Parameter) = Report.TagReportData(0).SubParameters
            Assert.Equal(GetType(Parameter), Tag(0).GetType())
            Assert.Equal(900, CInt(Tag(1).Type))
            ' The LLRPStatus TLV nested in the unknown parameter is not decoded, so an unknown TLV
            ' keeps no children.
            Assert.Empty(Tag(1).SubParameters)
            Assert.Equal(EPC, DirectCast(Tag(2), EPC96).EPCAsWords)

            ' Registration is global and affects every later Decode, so it comes after the checks
            ' that type 1023 is unknown.
            RenleTro.RFID.Motorola.LLRP.MessageFactory.Register()
            RenleTro.RFID.Motorola.LLRP.ParameterFactory.Register()
            ' The body is a 4-byte vendor number, a 1-byte subtype and data bytes.
            Assert.IsType(Of CUSTOM_MESSAGE)(Message.Decode(Msg(1023, 2, "000000A1 05 ABCD")))
            Report = DirectCast(Message.Decode(Msg(61, 3, Tlv(240, Tlv(1023, "000000A1 00000007 EE"), "8D 3000 1122 3344 5566 7788 99AA"))), RO_ACCESS_REPORT)
            Assert.IsType(Of Custom)(Report.TagReportData(0).SubParameters(0))
            Assert.Equal(EPC, DirectCast(Report.TagReportData(0).SubParameters(1), EPC96).EPCAsWords)
        End Sub

        ''' <summary>
        ''' A reader on a loopback port greets the client, sends a KEEPALIVE, answers DELETE_ROSPEC
        ''' first with a response under another message ID and then with an ERROR_MESSAGE under the
        ''' request's, and answers CLOSE_CONNECTION.
        ''' </summary>
        <Fact>
        Public Sub ErrorMessageAnswersTheRequestWithItsMessageID()
            ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint so
            ' the client can connect to it.
            Dim Listener As New TcpListener(IPAddress.Loopback, 0)
            Listener.Start()
            Dim Port As Integer = DirectCast(Listener.LocalEndpoint, IPEndPoint).Port
            ' Set only by the reader thread, when the client answers the KEEPALIVE.
            Dim AckID As UInt32 = 0
            Dim Reader As New Thread(
                Sub()
                    Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream()
                        Dim Send As Action(Of Byte()) = Sub(b) Stream.Write(b, 0, b.Length)
                        ' Both messages go out before the first read, so the client has the
                        ' greeting and the KEEPALIVE with ID 77 before it sends its first request.
                        Send(Msg(63, 1, Tlv(246, Tlv(128, "0000000000000001"), Tlv(256, "0000"))))
                        Send(Msg(62, 77))
                        Do
                            Dim Header As Byte() = ReadAll(Stream, 10)
                            ' Bytes 4 and 5 are the low half of the 4-byte length, and the body is
                            ' read and discarded. A message of exactly 10 bytes gives Count 0, and
                            ' ReadAll returns an empty array, not Nothing.
                            If Header Is Nothing OrElse ReadAll(Stream, Header(5) + 256 * Header(4) - 10) Is Nothing Then Return
                            ' Only the low 2 bits of byte 0 belong to the type, so the version
                            ' bits drop out. For "043E", 0x04 And 3 is 0, and the type is 0x3E,
                            ' which is 62.
                            Dim Type As Integer = (Header(0) And 3) * 256 + Header(1)
                            ' Only the ID's low two bytes are kept, which is enough for the small
                            ' IDs in this exchange.
                            Dim ID As UInt32 = CUInt(Header(8)) * 256UI + Header(9)
                            Select Case Type
                                Case 72
                                    AckID = ID
                                Case 21
                                    ' This response carries ID + 1000, so it matches no pending
                                    ' request, and the client must not treat it as the answer.
                                    Send(Msg(31, ID + 1000UI, Tlv(287, "0000 0000")))
                                    ' Sent under the request's own ID; the test expects it to
                                    ' decode as M_UnsupportedMessage with the description "no".
                                    Send(Msg(100, ID, Tlv(287, "006D 0002 6E6F")))
                                Case 14
                                    Send(Msg(4, ID, Tlv(287, "0000 0000")))
                                    ' Returning ends the thread after it answers CLOSE_CONNECTION,
                                    ' which is what lets Join succeed.
                                    Return
                            End Select
                        Loop
                    End Using
                End Sub)
            ' As a background thread, a reader stuck in Accept or Read does not keep the test
            ' process alive.
            Reader.IsBackground = True
            Reader.Start()

            Dim Comm As New LLRPComm()
            Dim KeepAlives As Integer = 0
            ' Interlocked keeps the count atomic, whichever thread raises the event.
            AddHandler Comm.OnKeepAlive, Sub(s) Interlocked.Increment(KeepAlives)
            Comm.Timeout_ms = 2000
            Try
                Assert.True(Comm.ConnectAndWait("127.0.0.1:" & Port))
                Dim Request As New SpecIDMessage(MessageType.DELETE_ROSPEC, 0)
                Dim Response As Message = Nothing
                Dim ErrorMessage As ERROR_MESSAGE = Nothing
                ' SendMessage returns False because the only reply under the request's ID is the
                ' ERROR_MESSAGE; the mismatched response leaves Response as Nothing.
                Assert.False(Comm.SendMessage(Of Message)(Request, Response, ErrorMessage))
                Assert.Null(Response)
                Assert.Equal(Request.MessageID, ErrorMessage.MessageID)
                Assert.Equal(LLRPStatusCode.M_UnsupportedMessage, ErrorMessage.LLRPStatus.StatusCode)
                Assert.Equal("no", ErrorMessage.LLRPStatus.ErrorDescription)
                ' The reader answers every DELETE_ROSPEC the same way, so the wrapper also returns
                ' False.
                Assert.False(Comm.DeleteROSpec(0))
                Assert.Equal(1, KeepAlives)
                ' The client acknowledges the KEEPALIVE under that KEEPALIVE's own ID.
                Assert.Equal(77UI, AckID)
                Comm.Disconnect()
                Assert.False(Comm.IsConnected)
                ' A Join within 2 s shows the reader received CLOSE_CONNECTION and returned.
                Assert.True(Reader.Join(2000))
            Finally
                ' Runs even when an assertion fails, so the connection and the listener are always
                ' released.
                Comm.Disconnect()
                Listener.Stop()
            End Try
        End Sub

    End Class

End Namespace
