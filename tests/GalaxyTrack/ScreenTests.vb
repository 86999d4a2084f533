Imports System.Reflection
Imports System.Windows.Forms
Imports Galaxy_Track
Imports Resources
Imports RenleTro.Logger

Namespace GalaxyTrack
    ''' <summary>
    ''' The program's screens as frmMain opens them, against the reader stand-in.
    ''' </summary>
    <Collection("Reader")>
    Public Class ScreenTests
        Private Const TAG As String = "3034257BF7194E4000001A85"
        Private Const OTHER As String = "30340242201D8840009EFCF7"
        Private Const POWER_MESSAGE As String = "Max Initialization Power is out of range.  Must be from 0.0 to 30.0 with two decimal places."
        ''' <summary>
        ''' Both names are padded to 28 characters, the length a list line's code needs after its "1
        ''' " or "2 " prefix.
        ''' </summary>
        Private Shared ReadOnly Site As String = "SITE0001 MAIN YARD".PadRight(28)
        Private Shared ReadOnly Van As String = "TRK00042 VAN 42".PadRight(28)
        ''' <summary>
        ''' "00" (truck / van level) and the name's characters 4 to 13, "0042 VAN 4", as hex.
        ''' </summary>
        Private Const VAN_EPC As String = "3030303034322056414E2034"

        Private mReader As Reader.ReaderFixture

        Public Sub New(ByVal Reader As Reader.ReaderFixture)
            mReader = Reader
        End Sub

        Private Shared Function Pump(ByVal Done As Func(Of Boolean)) As Boolean
            Dim Deadline As Date = Now.AddSeconds(10)
            ' Waits ten seconds at most, with DoEvents so the screen's own messages run during the
            ' wait.
            Do Until Done() OrElse Now > Deadline
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
            ' Done is checked once more, so a condition met right at the deadline still counts.
            Return Done()
        End Function

        ''' <summary>
        ''' Runs Body while a UI timer hands each tick to Tick, so a test can act inside the modal
        ''' loop (MessageBox, ShowDialog) that Body waits in. After 10 s every open form is closed.
        ''' </summary>
        Private Shared Sub WhileModal(ByVal Body As Action, ByVal Tick As Action)
            Dim Ticks As Integer = 0
            ' This is a Forms timer, so its ticks arrive through the modal loop's message pump on
            ' this thread.
            Dim Ticker As New Timer With {.Interval = 100}
            AddHandler Ticker.Tick,
                Sub()
                    Ticks += 1
                    ' One hundred ticks of 100 ms make the 10 s limit. From then on, each tick
                    ' closes every open form, copied to an array first because closing changes
                    ' OpenForms.
                    If Ticks < 100 Then
                        Tick()
                    Else
                        For Each Open As Form In Application.OpenForms.Cast(Of Form).ToArray()
                            Open.Close()
                        Next
                    End If
                End Sub
            Ticker.Start()
            Try
                Body()
            Finally
                ' Disposing the timer stops further ticks once Body returns.
                Ticker.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Closes the open message box, if any, and returns its text (Mono keeps it in the
        ''' MessageBoxForm's msgbox_text).
        ''' </summary>
        Private Shared Function DismissMessage() As String
            For Each Box As Form In Application.OpenForms
                ' Forms without this private field give Nothing and are passed over.
                Dim Text As FieldInfo = Box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                If Text IsNot Nothing Then
                    ' It returns straight after Close, so the loop never continues over a changed
                    ' OpenForms collection.
                    Box.Close()
                    Return CStr(Text.GetValue(Box))
                End If
            Next
            Return Nothing
        End Function

        Private Shared Sub WithLocationLists(ByVal Body As Action, Optional ByVal VanList As Boolean = True)
            AppRulesTests.InDataFolder(
                Sub()
                    IO.Directory.CreateDirectory(IO.Path.Combine("App", "Truck "))
                    ' One site at version 1. The van list repeats one van at version 2, giving
                    ' indexes 0 and 1 to pick from.
                    IO.File.WriteAllLines(IO.Path.Combine("App", "Site Locations"), New String() {"1 " & Site})
                    ' With VanList False the van file is left out, which the missing-list test
                    ' needs.
                    If VanList Then IO.File.WriteAllLines(IO.Path.Combine("App", "Truck / Van Locations"), New String() {"2 " & Van, "2 " & Van})
                    Body()
                End Sub)
        End Sub

        ''' <summary>
        ''' Shows the screen until its reader is connected.
        ''' </summary>
        Private Shared Function ShowLocations() As frmInitLocation
            Dim Screen As New frmInitLocation
            Screen.Show()
            Assert.True(Pump(Function() Screen.ReaderStatusLabel.Text = "Initializing"))
            Return Screen
        End Function

        ''' <summary>
        ''' Picks a truck / van location, presses Set Locations and returns "write box|status" once
        ''' the write has answered.
        ''' </summary>
        Private Shared Function SetLocation(ByVal Screen As frmInitLocation, ByVal Index As Integer) As String
            Screen.Level2Radio.Checked = True
            Screen.LocationsCombo.SelectedIndex = Index
            Screen.WriteTagButton.PerformClick()
            ' The wait ends when the button is enabled again or the write box shows "0"; the
            ' refused write in these tests leaves the box empty.
            Assert.True(Pump(Function() Screen.WriteTagButton.Enabled OrElse Screen.WriteStatusBox.Text = "0"))
            ' For example, "0|" means a write that succeeded with no status text.
            Return Screen.WriteStatusBox.Text & "|" & Screen.ReaderStatusLabel.Text
        End Function

        <Fact>
        Public Sub MainMenuOffersFiveScreensAndLogsToTheDataFolder()
            AppRulesTests.InDataFolder(
                Sub()
                    Using Main As New frmMain
                        Try
                            Main.Show()
                            Application.DoEvents()
                            Assert.Equal(New String() {"1. Initialize Container Tag", "2. Initialize Location Tag", "3. Conduct Inventory", "Quick Locate", "Inventory Trailer (Dock Door Test)"},
                                         Main.Controls.Cast(Of Control).OrderBy(Function(c) c.Top).Select(Function(c) c.Text).ToArray())
                            ' Nothing logs at Notify or above while starting: the file comes with the first such line.
                            Dim Log As String = IO.Path.Combine("App", DebugFileName)
                            Assert.False(IO.File.Exists(Log))
                            ' Info is below Notify, so it stays out of the file.
                            AppLogger.LogMsg(LogLevel.Info, "not in the file")
                            AppLogger.LogMsg(LogLevel.Notify, "Location written.")
                            ' The file now exists with exactly one line, ending with the message
                            ' after its prefix.
                            Assert.EndsWith(" Location written.", Assert.Single(IO.File.ReadAllLines(Log)))
                            Main.Close()
                        Finally
                            ' Back to the one DebugLogger every process starts with.
                            AppLogger.Clear()
                            AppLogger.Add(New DebugLogger(LogLevel.ALL))
                        End Try
                    End Using
                End Sub)
        End Sub

        <Fact>
        Public Sub SetLocationsWritesTheOneTagInTheFieldAndRefusesTwo()
            ' The default antenna flags set only antenna 1. TAG is the tag written, and OTHER on
            ' antenna 2 is left untouched.
            mReader.SetTags("1 -52 " & TAG, "2 -61 " & OTHER)
            WithLocationLists(
                Sub()
                    Using Screen As frmInitLocation = ShowLocations()
                        Assert.Equal("0|", SetLocation(Screen, 0))
                        ' TAG now carries VAN_EPC at the same antenna and RSSI, and OTHER is
                        ' unchanged.
                        Assert.Equal(New String() {"1 -52 " & VAN_EPC, "2 -61 " & OTHER}, mReader.Tags())

                        mReader.SetTags("1 -52 " & TAG, "1 -61 " & OTHER)
                        ' With both tags on antenna 1 the write is refused. The box stays empty,
                        ' and the two status texts run together with no separator.
                        Assert.Equal("|Cannot write; scan new tag.More than one tag found", SetLocation(Screen, 1))
                        Assert.Equal(New String() {"1 -52 " & TAG, "1 -61 " & OTHER}, mReader.Tags())
                        Screen.Close()
                    End Using
                End Sub)
        End Sub

        <Fact>
        Public Sub MissingLocationListIsReportedAndClosesTheScreen()
            WithLocationLists(
                Sub()
                    Dim Message As String = Nothing
                    Using Screen As New frmInitLocation
                        ' If(Message, ...) calls DismissMessage only until a message has been
                        ' kept.
                        WhileModal(Sub() Screen.ShowDialog(), Sub() Message = If(Message, DismissMessage()))
                        ' The screen has closed itself after the message.
                        Assert.False(Screen.Visible)
                    End Using
                    Assert.Equal("No Truck / Van Locations found in database.  Please download system data and try again.", Message)
                End Sub, False)
        End Sub

        <Fact>
        Public Sub ConfigurationRefusesBadPowersAndKeepsTheGoodOneForWritesAndRestarts()
            mReader.SetTags("1 -52 " & TAG)
            WithLocationLists(
                Sub()
                    Using Screen As frmInitLocation = ShowLocations()
                        Dim Messages As New List(Of String)
                        ' 31 is above the 30.0 limit and "abc" is no number; both must draw the
                        ' same message, and 25.5 is accepted.
                        Dim Powers As New Queue(Of String)(New String() {"31", "abc", "25.5"})
                        ' One step a tick: dismiss a message, or enter the next power and close.
                        WhileModal(AddressOf Screen.ConfigMenuItem.PerformClick,
                                   Sub()
                                       Dim Message As String = DismissMessage()
                                       Dim Config As frmConfig = Application.OpenForms.OfType(Of frmConfig)().FirstOrDefault()
                                       If Message IsNot Nothing Then
                                           Messages.Add(Message)
                                       ElseIf Config IsNot Nothing AndAlso Powers.Count > 0 Then
                                           Config.InitPowerBox.Text = Powers.Dequeue()
                                           ' BeginInvoke closes the config screen after this
                                           ' tick's handler returns. A bad power keeps the screen
                                           ' open with a message, which the next tick dismisses
                                           ' before entering the next power.
                                           Config.BeginInvoke(New Action(AddressOf Config.Close))
                                       End If
                                   End Sub)
                        Try
                            Assert.Equal(New String() {POWER_MESSAGE, POWER_MESSAGE}, Messages)
                            Assert.Equal(25.5, Settings.InitalPower)
                            Dim Restarted As New PersistentSettings
                            Restarted.Load()
                            ' A fresh PersistentSettings must load the accepted power from the
                            ' file, not only from the shared Settings.
                            Assert.Equal(25.5, Restarted.InitalPower)

                            Assert.Equal("0|", SetLocation(Screen, 0))
                            ' m_LLRPControl is private, so it is read by reflection to check the
                            ' power the write used on antenna 1.
                            Dim ReaderControl As LLRPControl = CType(GetType(frmInitLocation).GetField("m_LLRPControl", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Screen), LLRPControl)
                            Assert.Equal(25.5, ReaderControl.GetAntennaTxPower(1))
                        Finally
                            ' Settings is shared by the whole process, so the default of 30 is put
                            ' back for later tests.
                            Settings.InitalPower = 30.0
                            Screen.Close()
                        End Try
                    End Using
                End Sub)
        End Sub

        ''' <summary>
        ''' The three screens fail in OnLoad at New DBManager, whose file name is hidden (Nothing).
        ''' Mono hands the exception to Application.ThreadException; the screen then closes without
        ''' a message about saving what it never read.
        ''' </summary>
        <Fact>
        Public Sub DatabaseScreensStopAtTheHiddenDatabaseName()
            Dim Failures As New List(Of Exception)
            Dim Messages As New List(Of String)
            Dim Handler As New Threading.ThreadExceptionEventHandler(Sub(s, e) Failures.Add(e.Exception))
            AddHandler Application.ThreadException, Handler
            Try
                ' Each factory builds a new screen, so every pass starts from an unloaded form.
                For Each Make As Func(Of Form) In New Func(Of Form)() {Function() New frmInitContainer, Function() New frmInventory, Function() New frmInvTrl}
                    ' Failures is cleared per screen so that Single checks that screen's failures
                    ' alone. Messages is never cleared, so no screen may show any message.
                    Failures.Clear()
                    AppRulesTests.InDataFolder(
                        Sub()
                            Using Screen As Form = Make()
                                Dim Closing As Boolean = False
                                ' Each tick either records a message or, once, asks the screen to
                                ' close; Closing keeps Close from being queued again on every
                                ' later tick.
                                WhileModal(Sub() Screen.ShowDialog(),
                                           Sub()
                                               Dim Message As String = DismissMessage()
                                               If Message IsNot Nothing Then
                                                   Messages.Add(Message)
                                               ElseIf Not Closing Then
                                                   Closing = True
                                                   Screen.BeginInvoke(New Action(AddressOf Screen.Close))
                                               End If
                                           End Sub)
                            End Using
                        End Sub)
                    Dim Failure As ArgumentNullException = Assert.IsType(Of ArgumentNullException)(Assert.Single(Failures))
                    ' The stack trace shows that the one exception per screen came from
                    ' DBManager's constructor.
                    Assert.Contains("Galaxy_Track.DBManager..ctor", Failure.StackTrace)
                    Assert.Empty(Messages)
                Next
            Finally
                ' Removed so that later tests' exceptions are not collected here.
                RemoveHandler Application.ThreadException, Handler
            End Try
        End Sub

    End Class
End Namespace
