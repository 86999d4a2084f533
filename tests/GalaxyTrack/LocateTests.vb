Imports Galaxy_Track
Imports Tests.Reader

Namespace GalaxyTrack
    ''' <summary>
    ''' Shares the "Reader" collection, so these tests run one at a time with the other reader tests
    ''' and use the same fixture.
    ''' </summary>
    <Collection("Reader")>
    Public Class LocateTests
        ' The tag of container "TYH12345" as frmLocate.ConvertTagID names it: ASCII "11000000TYH12345".
        Private Const TagEPC As String = "31313030303030305459483132333435"

        Private mReader As ReaderFixture

        Public Sub New(ByVal Fixture As ReaderFixture)
            mReader = Fixture
        End Sub

        ''' <summary>
        ''' Pumps the form's messages until Done holds or Ms milliseconds pass.
        ''' </summary>
        Private Shared Function WaitFor(ByVal Done As Func(Of Boolean), ByVal Ms As Integer) As Boolean
            Dim Watch As Stopwatch = Stopwatch.StartNew()
            ' DoEvents lets the form handle its queued messages while the test polls every 20 ms.
            ' The function returns False once Ms has passed without Done.
            Do Until Done()
                If Watch.ElapsedMilliseconds > Ms Then Return False
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
            Return True
        End Function

        <Fact>
        Public Sub LocateMovesTheBarWithTheTagsRssiBeepsAndStops()
            mReader.SetTags("1 -40 " & TagEPC)
            Dim Speaker As New IO.StringWriter
            Dim Previous As IO.TextWriter = Console.Out
            ' The form's sounds show up as writes to Console.Out naming the file, so output is
            ' captured here. Synchronized serializes writes that come from other threads.
            Console.SetOut(IO.TextWriter.Synchronized(Speaker))
            Dim Form As New frmLocate
            Try
                Form.Show()
                System.Windows.Forms.Application.DoEvents()

                ' An empty container ID does nothing.
                Form.LocateButton.PerformClick()
                ' The click is ignored, so the button never switches to Stop.
                Assert.Equal("Locate", Form.LocateButton.Text)

                Form.ContainerIdBox.Text = "TYH12345"
                Form.LocateButton.PerformClick()
                Assert.Equal("Stop", Form.LocateButton.Text)
                ' RelativeDistance is 100 + RSSI dBm: -40 gives 60, then -20 gives 80.
                Assert.True(WaitFor(Function() Form.SignalBar.Value = 60, 10000), "bar at " & Form.SignalBar.Value)
                mReader.SetTags("1 -20 " & TagEPC)
                Assert.True(WaitFor(Function() Form.SignalBar.Value = 80, 10000), "bar at " & Form.SignalBar.Value)

                ' Distances up to 100 give the code's longest period, 20 s between sounds.
                Assert.True(WaitFor(Function() Speaker.ToString().Contains("success.wav"), 25000), "no sound while locating")

                Form.LocateButton.PerformClick()
                Assert.Equal("Locate", Form.LocateButton.Text)
                mReader.SetTags("1 -10 " & TagEPC)
                ' A reading of -10 would put the bar at 90; after Stop it must not get there
                ' within 1.5 s.
                Assert.False(WaitFor(Function() Form.SignalBar.Value = 90, 1500), "reads after Stop")
            Finally
                Form.Close()
                Form.Dispose()
                ' Restored in Finally so later tests write to the real console.
                Console.SetOut(Previous)
            End Try
        End Sub

        <Fact>
        Public Sub LocateIsOffWhenNoReaderAnswers()
            ' Stopped before the form loads, and restarted in Finally so the next reader test has
            ' it.
            mReader.Stop()
            Dim Form As New frmLocate
            Try
                Form.Show()
                System.Windows.Forms.Application.DoEvents()
                Assert.False(Form.LocateButton.Enabled)
            Finally
                Form.Close()
                Form.Dispose()
                mReader.Start()
            End Try
        End Sub
    End Class
End Namespace
