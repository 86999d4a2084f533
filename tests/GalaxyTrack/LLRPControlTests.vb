Imports System.Collections.Concurrent
Imports Galaxy_Track
Imports RenleTro.Logger
Imports RenleTro.RFID.EPCglobal.TDS
Imports Tests.Reader

Namespace GalaxyTrack
    ''' <summary>
    ''' LLRPControl's jobs against the reader stand-in, driven as the forms drive them.
    ''' </summary>
    <Collection("Reader")>
    Public Class LLRPControlTests
        ''' <summary>
        ''' EPC_A and EPC_B differ only in their last hex digit. Each is 24 hex digits, which is six
        ''' 16-bit words.
        ''' </summary>
        Private Const EPC_A As String = "3034257BF7194E4000001A85"
        Private Const EPC_B As String = "3034257BF7194E4000001A86"
        Private Const NEW_EPC As String = "308011112222333344445555"

        ''' <summary>
        ''' One ReaderFixture serves the whole "Reader" collection. xUnit runs a collection's tests
        ''' one at a time, so no other test changes the fixture's tags mid-test.
        ''' </summary>
        Private mReader As ReaderFixture

        Public Sub New(ByVal Reader As ReaderFixture)
            mReader = Reader
        End Sub

        Private Shared Function Epc(ByVal Hex As String) As EPCEncoding
            ' Cuts Hex into groups of four digits and parses each in base 16 into one UInt16. For
            ' example, "3034257B..." gives &H3034, &H257B and so on, so 24 digits make six words.
            ' Integer division drops any trailing digits short of a full group.
            Return EPCEncodingFactory.Create(0, 0US, Enumerable.Range(0, Hex.Length \ 4).Select(Function(i) Convert.ToUInt16(Hex.Substring(i * 4, 4), 16)).ToArray())
        End Function

        ''' <summary>
        ''' An LLRPControl set up as the forms set it up (antennas configured, then Start), with
        ''' every event it raises queued as {name, arguments...} and its log kept.
        ''' </summary>
        Private Class Control
            Inherits LLRPControl

            ''' <summary>
            ''' A BlockingCollection lets the test wait for an event with a timeout, whichever
            ''' thread raised it.
            ''' </summary>
            Public Events As New BlockingCollection(Of Object())
            ''' <summary>
            ''' LogLevel.ALL keeps every line; the rewrite test searches these lines for the
            ''' control's warning.
            ''' </summary>
            Public Log As New Library.ListLogger(LogLevel.ALL)

            Public Sub New(ByVal ParamArray Antennas() As Integer)
                MyBase.New("127.0.0.1")
                ' Cleared first so that only the antennas listed are configured; each one gets 30
                ' and 100 as its other two settings.
                ClearAntennaConfiguration()
                For Each Antenna As Integer In Antennas
                    SetAntennaConfiguration(Antenna, 30, 100)
                Next Antenna
                ' The handlers are attached before Start, so the first Initializing and connection
                ' events are queued too.
                AddHandler ConnectionStatusChanged, Sub(c) Events.Add({"Connection", c})
                AddHandler RFIDTagsRead, Sub(s, l) Events.Add({"Tags", l})
                ' A missing EPC is stored as Nothing, so a failed write queues {"Write", False,
                ' Nothing, message}.
                AddHandler WriteDataResponse, Sub(s, ok, d, m) Events.Add({"Write", ok, If(d Is Nothing, Nothing, d.ToString()), m})
                AddHandler KillTagResponse, Sub(s, t, ok, m) Events.Add({"Kill", ok, If(t Is Nothing, Nothing, t.ToString()), m})
                AddHandler StatusChange, Sub(s, st) Events.Add({"State", st})
                ' Added before Start so lines logged while connecting are kept. Close removes it,
                ' so later tests do not feed this list.
                AppLogger.Add(Log)
                Start()
            End Sub

            Public ReadOnly Property PowerLevels() As Integer
                Get
                    Return mTxPowerList.Count
                End Get
            End Property

            ''' <summary>
            ''' The next event called Name within Timeout_ms, dropping others before it; Nothing if
            ''' none comes.
            ''' </summary>
            Public Function Take(ByVal Name As String, Optional ByVal Timeout_ms As Integer = 5000) As Object()
                Dim Item As Object() = Nothing
                ' Any event taken that does not match is lost, so Takes must be asked for in the
                ' order the events arrive. Each TryTake restarts the timeout, so a stream of other
                ' events can stretch the wait past Timeout_ms.
                Do While Events.TryTake(Item, Timeout_ms)
                    If CStr(Item(0)) = Name Then Return Item
                Loop
                Return Nothing
            End Function

            Public Function ReadEpcs() As String()
                ReadTag(300)
                Return TakeEpcs()
            End Function

            ''' <summary>
            ''' The EPCs of the next RFIDTagsRead.
            ''' </summary>
            Public Function TakeEpcs() As String()
                ' If no RFIDTagsRead arrives within 5 s, Take returns Nothing and the indexing
                ' throws, failing the test.
                Return DirectCast(Take("Tags")(1), List(Of TagActivity)).Select(Function(t) t.EPCTag.ToString()).ToArray()
            End Function

            Public Sub Close()
                ShutdownWithWait(3000)
                AppLogger.Remove(Log)
            End Sub
        End Class

        <Fact>
        Public Sub ConnectsReadsTheReadersTablesAndReconnectsAfterARestart()
            ' Set before the control is built, so the first connection already finds one tag on
            ' antenna 1.
            mReader.SetTags("1 -50 " & EPC_A)
            Dim Ctrl As New Control(1)
            Try
                Assert.Equal({"State", LLRPControl.CtrlState.Initializing}, Ctrl.Take("State"))
                Assert.Equal({"Connection", True}, Ctrl.Take("Connection"))
                Assert.Equal({"State", LLRPControl.CtrlState.Idle}, Ctrl.Take("State"))
                Assert.Equal(4, Ctrl.NumAntennas)
                Assert.NotEqual("N/A", Ctrl.FirmwareVersion)
                Assert.Equal(21, Ctrl.PowerLevels)

                ' Restarting the reader drops the connection. The next ReadTag is expected to
                ' reconnect, report the connection again and still read the one tag.
                mReader.Stop()
                mReader.Start()
                Ctrl.ReadTag(300)
                Assert.Equal({"Connection", True}, Ctrl.Take("Connection"))
                Assert.Single(DirectCast(Ctrl.Take("Tags")(1), List(Of LLRPControl.TagActivity)))
            Finally
                Ctrl.Close()
            End Try
        End Sub

        <Fact>
        Public Sub ReadTagReportsEveryTagOnTheConfiguredAntennasOnly()
            ' Antenna 3 is not configured, so its tag must not appear in any report.
            mReader.SetTags("1 -50 " & EPC_A, "2 -60 " & EPC_B, "3 -70 30340242201D8840009EFCF7")
            Dim Ctrl As New Control(1, 2)
            Try
                Assert.Equal({EPC_A, EPC_B}, Ctrl.ReadEpcs())

                ' The trigger's inventory reads them too.
                Ctrl.StartReadTag(0)
                Assert.Equal({EPC_A, EPC_B}, Ctrl.TakeEpcs())
                Assert.True(Ctrl.StopReadTagWithWait())

                ' An empty field is no kill failure.
                mReader.SetTags()
                Ctrl.ReadTag(300)
                Assert.Null(Ctrl.Take("Kill", 1500))
            Finally
                Ctrl.Close()
            End Try
        End Sub

        ''' <summary>
        ''' One answer per write: success, then nothing more.
        ''' </summary>
        <Fact>
        Public Sub WriteTagWritesTheOneTagFoundAndRefusesNoneOrTwo()
            Dim Ctrl As New Control(1)
            Try
                mReader.SetTags("1 -50 " & EPC_A)
                Ctrl.StartWriteTag(1, 300, Epc(NEW_EPC))
                Assert.Equal({"Write", True, NEW_EPC, Nothing}, Ctrl.Take("Write"))
                Assert.Null(Ctrl.Take("Write", 500))
                ' The fixture keeps the tag's antenna and RSSI, and only the EPC has changed.
                Assert.Equal({"1 -50 " & NEW_EPC}, mReader.Tags())
                Assert.Equal({NEW_EPC}, Ctrl.ReadEpcs())

                mReader.SetTags()
                Ctrl.StartWriteTag(1, 300, Epc(NEW_EPC))
                ' With no tag in view, the failure carries no EPC and names the cause.
                Assert.Equal({"Write", False, Nothing, "No tag found"}, Ctrl.Take("Write"))

                mReader.SetTags("1 -50 " & EPC_A, "1 -60 " & EPC_B)
                Ctrl.StartWriteTag(1, 300, Epc(NEW_EPC))
                ' Two tags on antenna 1 are refused with a message of their own.
                Assert.Equal({"Write", False, Nothing, "More than one tag found"}, Ctrl.Take("Write"))
            Finally
                Ctrl.Close()
            End Try
        End Sub

        ''' <summary>
        ''' The rewrite targets the tag by its 96-bit EPC and writes the new EPC's words from the
        ''' third on at word 2: four words where the check expects eight, so it logs a warning and
        ''' answers nothing.
        ''' </summary>
        <Fact>
        Public Sub ReWriteTagWritesTheNewEpcsLaterWordsOverTheTagFound()
            Dim Ctrl As New Control(1)
            Try
                mReader.SetTags("1 -50 " & EPC_A)
                Ctrl.StartReWriteTag(1, 300, Epc(NEW_EPC))
                Assert.Null(Ctrl.Take("Write", 3000))
                ' Traced: NEW_EPC's words from the third on are 2222, 3333, 4444 and 5555. Written
                ' from word 2, they replace EPC_A's first four words, 3034 257B F719 4E40. Its
                ' last two words, 0000 1A85, which is EPC_A.Substring(16), stay.
                Assert.Equal({"1 -50 2222333344445555" & EPC_A.Substring(16)}, mReader.Tags())
                Assert.Contains(Ctrl.Log.Lines, Function(l) l.EndsWith("NumWordsWritten=4 but should be 8"))
            Finally
                Ctrl.Close()
            End Try
        End Sub

        <Fact>
        Public Sub KillTagKillsWithTheKillPasswordOnly()
            Dim Ctrl As New Control(1)
            Try
                mReader.SetTags("1 -50 " & EPC_A & " kill=DEADC0DE")
                ' StartKillTag takes 300 before 1, the reverse of StartWriteTag's order.
                Ctrl.StartKillTag(300, 1, Epc(EPC_A))
                Assert.Equal({"Kill", True, EPC_A, Nothing}, Ctrl.Take("Kill"))
                ' A killed tag is gone from the field.
                Assert.Empty(mReader.Tags())

                mReader.SetTags("1 -50 " & EPC_B & " kill=12345678")
                Ctrl.StartKillTag(300, 1, Epc(EPC_B))
                ' The tag's kill password differs from the one that worked above, so the kill
                ' fails and the tag stays.
                Assert.Equal({"Kill", False, Nothing, "No_Response_From_Tag"}, Ctrl.Take("Kill"))
                Assert.Single(mReader.Tags())

                mReader.SetTags()
                Ctrl.StartKillTag(300, 1, Epc(EPC_B))
                Assert.Equal({"Kill", False, Nothing, "No tag found"}, Ctrl.Take("Kill"))
            Finally
                Ctrl.Close()
            End Try
        End Sub

        <Fact>
        Public Sub StopsWithWaitReturnTrueFromAnotherThread()
            mReader.SetTags()
            Dim Ctrl As New Control(1)
            Try
                ' Waits for the connection first, so each operation starts against a connected
                ' control.
                Ctrl.Take("Connection")
                ' Each operation is started with 5000 and stopped at once; every Stop...WithWait
                ' must report True.
                Ctrl.ReadTag(5000)
                Assert.True(Ctrl.StopReadTagWithWait())
                Ctrl.StartWriteTag(1, 5000, Epc(NEW_EPC))
                Assert.True(Ctrl.StopWriteTagWithWait())
                Ctrl.StartKillTag(5000, 1, Epc(EPC_A))
                Assert.True(Ctrl.StopKillTagWithWait())
            Finally
                Ctrl.Close()
            End Try
        End Sub
    End Class
End Namespace
