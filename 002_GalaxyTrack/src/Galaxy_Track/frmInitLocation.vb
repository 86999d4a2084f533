' Lets the user pick a site or truck/van location and write it to an RFID tag as an EPC, through
' an LLRPControl reader at 127.0.0.1. On load it fills two location lists, closes if either is
' empty, and starts the reader; on close it shuts the reader down. Choosing a level fills the
' combo. Choosing a location builds the EPC and moves a small state machine to Ready, and the
' write button starts a write whose response re-enables the controls. Reader events may arrive on
' other threads, so each handler re-posts itself to the UI thread with BeginInvoke.
#Region " Imports "

Imports System.ComponentModel

Imports LogLevel = RenleTro.Logger.LogLevel
Imports RenleTro.Logger.AppLogger
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility

Imports Resources

#End Region

Namespace Galaxy_Track
Public Class frmInitLocation

#Region " Private Enumerations "


    ''' <summary>
    ''' States of the write flow; the write button is enabled only through Ready, and only when an
    ''' EPC has been built.
    ''' </summary>
    Private Enum WriteState As Integer
        None = 0
        Cleared = 1
        Ready = 2
    End Enum


#End Region

#Region " Private Variables "

    Private m_LLRPControl As LLRPControl

    ''' <summary>
    ''' Starts at None so the first updateScan(Cleared) is not skipped by the same-state check.
    ''' </summary>
    Private m_CurrentState As WriteState = WriteState.None
    ''' <summary>
    ''' Built by the location combo handler and set back to Nothing each time the state becomes
    ''' Cleared, so a stale location is never written after a level change or a successful write.
    ''' </summary>
    Private m_EpcToWrite As EPCEncoding = Nothing
    ''' <summary>
    ''' Decides which two-character type code the combo handler puts in front of the location name.
    ''' </summary>
    Private m_CurrentLevel As CodeHelper.CodeVersion = CodeHelper.CodeVersion.Level1
    Private m_AllLevel1Locations As List(Of String)
    Private m_AllLevel2Locations As List(Of String)


    ''' <summary>
    ''' Set only by the write button and cleared by the first write response that follows, so
    ''' responses that arrive when no write was requested are ignored.
    ''' </summary>
    Private bWriteLocation As Boolean = False

#End Region

#Region " Constants "

    'includes EPC header plus trailing zero.
    Private Const Desired_EPC_LEN As Integer = 15
    Private Const REQUIRED_TID_RAM_WORD_COUNT As UInt16 = 30720


#End Region

#Region " Form Load and Close Logic "

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        'get site locations
        Me.m_AllLevel1Locations = CodeHelper.LoadLines("Site Locations")
        Me.m_AllLevel2Locations = CodeHelper.LoadLines("Truck / Van Locations")

        ' Both lists are needed, because switching levels later repopulates the combo from either
        ' one; Exit Sub keeps the reader from being set up on a form that is closing.
        If Me.m_AllLevel1Locations Is Nothing OrElse m_AllLevel1Locations.Count = 0 Then
            MessageBox.Show("No Site Locations found in database.  Please download system data and try again.", _
                            "Writing Locations Error", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1)

            Me.Close()
            Exit Sub
        ElseIf Me.m_AllLevel2Locations Is Nothing OrElse m_AllLevel2Locations.Count = 0 Then
            MessageBox.Show("No Truck / Van Locations found in database.  Please download system data and try again.", _
                            "Writing Locations Error", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1)
            Me.Close()
            Exit Sub
        End If

        ' Checking a radio can raise CheckedChanged, which fills the combo with site locations and
        ' clears the state; the updateScan call below is then a no-op because the state is already
        ' Cleared.
        Me.Level1Radio.Checked = True

        'set up state machine.
        updateScan(WriteState.Cleared)

        Me.setupReaderControl()
    End Sub

    ''' <summary>
    ''' The reader is shut down after the base handler runs, whether or not the close goes ahead.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)
        MyBase.OnClosing(e)
        Me.teardownReaderControl()
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Reuses an existing control and resets antenna 1 to the configured power before any events
    ''' are wired.
    ''' </summary>
    Private Sub setupReaderControl()
        If Me.m_LLRPControl Is Nothing Then
            Me.m_LLRPControl = New LLRPControl("127.0.0.1")
        End If

        m_LLRPControl.ClearAntennaConfiguration()
        m_LLRPControl.SetAntennaConfiguration(1, SettingsModule.Settings.InitalPower, 100)
        'start the control.

        AddHandler Me.m_LLRPControl.ConnectionStatusChanged, AddressOf Me.OnReaderConnectionStatusChanged
        ' Handlers are attached before Start so that events raised while the reader starts still
        ' reach the form.
        AddHandler Me.m_LLRPControl.RFIDTagsRead, AddressOf Me.OnTagsRead
        AddHandler Me.m_LLRPControl.WriteDataResponse, AddressOf Me.OnWriteDataResponse
        AddHandler Me.m_LLRPControl.StatusChange, AddressOf Me.OnStateChange
        Me.m_LLRPControl.Start()
    End Sub

    ''' <summary>
    ''' Waits for the reader to shut down before detaching handlers, so events raised during
    ''' shutdown are still handled.
    ''' </summary>
    Private Sub teardownReaderControl()
        If Me.m_LLRPControl IsNot Nothing Then
            Me.m_LLRPControl.ShutdownWithWait(60)

            RemoveHandler Me.m_LLRPControl.ConnectionStatusChanged, AddressOf Me.OnReaderConnectionStatusChanged
            RemoveHandler Me.m_LLRPControl.RFIDTagsRead, AddressOf Me.OnTagsRead
            RemoveHandler Me.m_LLRPControl.WriteDataResponse, AddressOf Me.OnWriteDataResponse
            RemoveHandler Me.m_LLRPControl.StatusChange, AddressOf Me.OnStateChange
        End If
    End Sub

    ''' <summary>
    ''' Clearing the items resets the combo selection; the guard on SelectedIndex = -1 in the
    ''' selection handler stops an empty selection from building an EPC.
    ''' </summary>
    Private Sub populateLocations(ByVal availableLocations As List(Of String))
        Me.LocationsCombo.Items.Clear()
        For Each location As String In availableLocations
            LocationsCombo.Items.Add(location)
        Next
    End Sub

#End Region

#Region " Reader Event Handler "

    Private Sub OnReaderConnectionStatusChanged(ByVal connectionStatus As Boolean)
        Try
            ' When called off the UI thread, the same method is queued on the UI thread with the
            ' same argument and this call returns; the queued call then finds InvokeRequired
            ' False.
            If Me.InvokeRequired = True Then
                Me.BeginInvoke(New LLRPControl.ConnectionStatusChangedDelegate(AddressOf OnReaderConnectionStatusChanged), _
                    connectionStatus)
                Exit Sub
            End If

            If connectionStatus = True Then
                Me.ReaderStatusLabel.Text = "Initializing"
            Else
                Me.ReaderStatusLabel.Text = "Disconnecting"
            End If

        Catch ex As Exception
            LogMsg(LogLevel.ERROR, "OnReaderConnectionStatusChanged Error: {0}", ex.Message)

        End Try

    End Sub

    Private Sub OnTagsRead(ByVal sender As LLRPControl, ByVal tagList As System.Collections.Generic.List(Of LLRPControl.TagActivity))
        Try
            If Me.InvokeRequired = True Then
                Me.BeginInvoke(New LLRPControl.RFIDTagsReadDelegate(AddressOf OnTagsRead), _
                                sender, _
                                tagList)
                Exit Sub

            End If

            LogMsg(LogLevel.STATUS, "count={0}", tagList(0).ToString)

        Catch ex As Exception
            LogMsg(LogLevel.ERROR, "Write Tag OnTagsRead Error: {0}", ex.Message)

        End Try

    End Sub

    Private Sub OnStateChange(ByVal sender As LLRPControl, ByVal newState As LLRPControl.CtrlState)
        Try
            If Me.InvokeRequired = True Then
                Me.BeginInvoke(New LLRPControl.StatusChangeDelegate(AddressOf OnStateChange), _
                    sender, _
                    newState)
                Exit Sub
            End If

            ' Every state change is logged, but none of the listed states changes the form.
            LogMsg(LogLevel.STATUS, "Reader State: " & newState.ToString)

            Select Case newState
                Case LLRPControl.CtrlState.Idle
                Case LLRPControl.CtrlState.Faulted
                Case LLRPControl.CtrlState.Stopped
            End Select

        Catch ex As Exception
            LogMsg(LogLevel.ERROR, "OnStateChange Error: {0}", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other reader handlers there is no Try/Catch here, so an exception in the
    ''' UI-thread part reaches the caller of the queued delegate.
    ''' </summary>
    Private Sub OnWriteDataResponse(ByVal sender As LLRPControl, _
                                     ByVal success As Boolean, _
                                     ByVal writtenEpc As EPCEncoding, _
                                     ByVal resultMsg As String)
        If Me.InvokeRequired = True Then
            Me.BeginInvoke(New LLRPControl.WriteDataResponseDelegate(AddressOf Me.OnWriteDataResponse), _
                            sender, _
                            success, _
                            writtenEpc, _
                            resultMsg)
            Exit Sub
        End If

        If bWriteLocation = False Then Exit Sub

        Me.bWriteLocation = False

        ' Stops the write on every handled response, successful or not, before the controls that
        ' were locked by the write button are unlocked.
        Me.m_LLRPControl.StopWriteTag()
        Me.WriteTagButton.Enabled = True
        Me.ConfigMenuItem.Enabled = True

        Me.LocationsCombo.Enabled = True
        Me.Level1Radio.Enabled = True
        Me.Level2Radio.Enabled = True

        ' On success, updateScan(Cleared) moves the state from Ready, discards the EPC and
        ' disables the write button that was just enabled, so the user must select a location
        ' again. On failure the state stays Ready, so the same EPC can be written to another tag.
        If success Then
            ' The timer clears the status label once, on its first tick.
            Me.LabelClearTimer.Enabled = True
            updateScan(WriteState.Cleared)

            Me.WriteStatusBox.Text = "0"

            LogMsg(LogLevel.NOTIFY, _
                   "Location written.", _
                   New Object() {})

        Else
            Me.ReaderStatusLabel.Text = "Cannot write; scan new tag." & resultMsg

            LogMsg(LogLevel.ERROR, _
                   "Cannot write location; scan new tag: {0}", _
                   resultMsg)

        End If

    End Sub


#End Region

#Region " Form Event Handlers "

    Private Sub ResetWriteState(ByVal sender As System.Object, ByVal e As System.EventArgs)
        updateScan(WriteState.Cleared)
    End Sub

    ''' <summary>
    ''' Disabling the timer first makes it a one-shot clear of the status label.
    ''' </summary>
    Private Sub tmrLabelClear_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LabelClearTimer.Tick
        LabelClearTimer.Enabled = False
        ReaderStatusLabel.Text = Nothing
    End Sub

    ''' <summary>
    ''' Both radios share this handler, so one toggle can call it twice; each call reads
    ''' Level2Radio.Checked, so both calls reach the same level and list.
    ''' </summary>
    Private Sub rdoLevelLocation_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Level1Radio.CheckedChanged, Level2Radio.CheckedChanged
        updateScan(WriteState.Cleared)

        If Level2Radio.Checked Then
            Me.m_CurrentLevel = CodeHelper.CodeVersion.Level2
            populateLocations(Me.m_AllLevel2Locations)
        Else
            Me.m_CurrentLevel = CodeHelper.CodeVersion.Level1
            populateLocations(Me.m_AllLevel1Locations)
        End If
    End Sub

    Private Sub btnWriteTag_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WriteTagButton.Click
        ' Setting the flag before starting the write lets OnWriteDataResponse act on the response
        ' that follows.
        Me.bWriteLocation = True

        WriteTagButton.Enabled = False
        Me.ConfigMenuItem.Enabled = False

        ' Level and location inputs stay locked until the write response, so m_EpcToWrite and
        ' m_CurrentLevel cannot change mid-write.
        Me.LocationsCombo.Enabled = False
        Me.Level1Radio.Enabled = False
        Me.Level2Radio.Enabled = False

        Me.WriteStatusBox.Text = Nothing
        Me.ReaderStatusLabel.Text = Nothing

        ' The antenna is reconfigured with the same settings as at startup, so a power change made
        ' in the config dialog since then is used for this write.
        Me.m_LLRPControl.ClearAntennaConfiguration()
        Me.m_LLRPControl.SetAntennaConfiguration(1, SettingsModule.Settings.InitalPower, 100)

        Me.m_LLRPControl.StartWriteTag(1, Desired_EPC_LEN, Me.m_EpcToWrite)
    End Sub

    Private Sub cboLocations_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LocationsCombo.SelectedIndexChanged
        ' Clearing or repopulating the combo leaves no selection, and no EPC is built from it.
        If LocationsCombo.SelectedIndex = -1 Then
            Exit Sub
        End If

        Dim locationName As String = LocationsCombo.Text

        ' The name becomes 12 characters: PadLeft(14) then Substring(2, 12) keeps a 12-character
        ' window, and the two-character location type code replaces its first two. Names of up to
        ' 10 characters are kept whole, left-padded with null characters. For example, "A1"
        ' becomes "05" plus 8 nulls plus "A1". From 11 to 14 characters only the last 10 are kept,
        ' and longer names keep characters 4 to 13.
        ' Create bytes and biwordreader.
        locationName = locationName.PadLeft(14, ControlChars.NullChar).Substring(2, 12)
        If Me.m_CurrentLevel = CodeHelper.CodeVersion.Level1 Then
            'location type code for site level1
            locationName = "05" + locationName.Substring(2)
        Else
            'location type code for truck/van level2
            locationName = "00" + locationName.Substring(2)
        End If

        ' Null characters and ASCII characters each encode to one UTF-8 byte, so a 12-character
        ' ASCII name gives exactly 12 bytes.
        Dim locationNameBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(locationName)
        Dim biwordReaderLocation As ByteReader = New ByteReader(locationNameBytes)
        ' Six 16-bit words cover those 12 bytes; for a name with non-ASCII characters the encoding
        ' is longer and only its first 12 bytes fit in these words.
        Dim locationWords As UInt16() = biwordReaderLocation.ReadUInt16Array(6)

        Me.m_EpcToWrite = EPCEncodingFactory.Create(0, CUShort(0), locationWords)
        ' Selecting another location while already Ready leaves the state unchanged and the button
        ' enabled, and the new EPC replaces the old one.
        updateScan(WriteState.Ready)

    End Sub

    ''' <summary>
    ''' The dialog is modal; the Using block disposes it after it closes.
    ''' </summary>
    Private Sub mnuConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConfigMenuItem.Click
        Using fConfig As frmConfig = New frmConfig()
            fConfig.ShowDialog()
        End Using
    End Sub

#End Region

#Region " State Machine "


    ''' <summary>
    ''' Repeated requests for the current state return at once, so entering Cleared from Cleared
    ''' does not touch the button.
    ''' </summary>
    Private Sub updateScan(ByVal newState As WriteState)
        If Me.m_CurrentState = newState Then
            Exit Sub
        End If
        Me.m_CurrentState = newState

        Select Case Me.m_CurrentState
            Case WriteState.Cleared
                Me.m_EpcToWrite = Nothing
                ' The EPC has just been set to Nothing, so this always disables the write button.
                Me.WriteTagButton.Enabled = (Me.m_EpcToWrite IsNot Nothing)

            Case WriteState.Ready
                ' Enables the write button only if the combo handler has built an EPC before
                ' asking for Ready.
                Me.WriteTagButton.Enabled = (Me.m_EpcToWrite IsNot Nothing)

            Case WriteState.None
        End Select

    End Sub

#End Region

End Class
End Namespace
