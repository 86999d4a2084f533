' Runs an RFID trailer inventory screen: while the scanner trigger's second stage is held, tags
' reported by the reader are decoded into container IDs and collected as one entry per distinct
' ID, stamped with the trailer number, shipment number and date shown on the form. OnLoad wires
' the trigger, opens the database, loads the enabled antennas and starts the reader. Reader events
' can arrive off the UI thread and are re-posted with BeginInvoke before they touch controls.
' m_CanAddContainers gates collection and is flipped by trigger press and release. Collected
' entries are written to the database on Stop or when the form closes, and Stop then begins a
' fresh collection.
Option Compare Text

Imports Symbol
Imports Symbol.ResourceCoordination
Imports Symbol.Exceptions
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Logger
Imports Resources
Imports System.ComponentModel
Imports System.Text
Imports System.Net.Sockets

Namespace Galaxy_Track
Public Class frmInvTrl
    Inherits System.Windows.Forms.Form

    Private mgrTrigger As Trigger

    Private m_RfidDev As LLRPControl

    Private dbGT As DBManager

    ''' <summary>
    ''' Gate for collecting tags: set on trigger press, cleared on release and Stop, so tags
    ''' reported while the trigger is up are dropped.
    ''' </summary>
    Private m_CanAddContainers As Boolean = False

    ''' <summary>
    ''' Holds the header values typed into the form; AddContainer only consults its
    ''' CanProcessContainers and builds each entry from the controls directly.
    ''' </summary>
    Private m_InventoryObj As TrailerInv

    ''' <summary>
    ''' Collected entries keyed by container ID, so a tag read many times yields one entry; replaced
    ''' with an empty list after each Stop.
    ''' </summary>
    Private m_oContainerList As SortedList(Of String, TrailerInv)

    ''' <summary>
    ''' One flag per antenna, indexed from zero; OnLoad replaces this array with the flags parsed
    ''' from the settings.
    ''' </summary>
    Private m_Antennas(AppState.MaxAntennaSupported / 2 - 1) As Boolean

#Region "FormDesignerOverrides"
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        MyBase.OnLoad(e)

        mgrTrigger = New Trigger(TriggerDevice.AvailableTriggers(TriggerType.Scanner))

        ' When the trigger is held exclusively elsewhere, setup ends here, so the database, the
        ' collection and the reader are never created.
        If mgrTrigger.IsExclusive Then
            AppLogger.LogMsg(LogLevel.Error, AppState.EnumErrCode.ERR_DEVICE_TRIGGER_EXCLUSIVE)
            Exit Sub
        End If

        If mgrTrigger.IsStage2Supported Then
            If mgrTrigger.IsStage2InUse = True Then
                AppLogger.LogMsg(LogLevel.Error, AppState.EnumErrCode.ERR_SCANNER_TRIGGER_STAGE2_INUSE)
            Else
                AppLogger.LogMsg(LogLevel.Info, AppState.EnumErrCode.INFO_CREATING_DEVICE_TRIGGER)

                ' Enable Stage 2 state change notifications
                AddHandler mgrTrigger.Stage2Notify, AddressOf OnMgrTriggerStage2

            End If
        Else
            AppLogger.LogMsg(LogLevel.Error, AppState.EnumErrCode.ERR_DEVICE_TRIGGER_STAGE2_NOT_SUPPORTED)
        End If

        dbGT = New DBManager

        dbGT.Open()

        ' Flag 0 stands for reader antenna 1, flag 1 for antenna 2, and so on, as the loops below
        ' apply them.
        m_Antennas = CodeHelper.ParseBitString(SettingsModule.Settings.AntennaData)

        m_InventoryObj = New TrailerInv

        m_InventoryObj.InventoryDate = Now

        m_oContainerList = New SortedList(Of String, TrailerInv)

        _lblCount.Text = 0

        _dtpDate.Value = Now

        InitRfidSdkDevice()

    End Sub

    Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)

        MyBase.OnClosing(e)

        If mgrTrigger Is Nothing = False Then
            mgrTrigger.Dispose()
        End If

        ' The trigger and reader are shut down before saving so no new tags can be added while the
        ' entries are written.
        CloseDriver()

        m_CanAddContainers = True

        Try
            SaveAllTrailers()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, AppState.EnumErrCode.ERR_EXCEPTION, ex.Message)
            MessageBox.Show("Exception: " & ex.Message, "Close App", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try

        ' Close the databases
        If dbGT Is Nothing = False Then
            dbGT.Close()
            dbGT = Nothing
        End If

    End Sub

#End Region

#Region "Form Methods"

    Private Sub InitRfidSdkDevice()

        ' The reader control is created once and reused if this runs again.
        If m_RfidDev Is Nothing Then m_RfidDev = New LLRPControl("127.0.0.1")

        m_RfidDev.ClearAntennaConfiguration()

        ' Antennas are numbered from one on the reader, so index iAnt configures antenna iAnt + 1;
        ' after the clear, disabled antennas are simply not configured.
        For iAnt As Integer = 0 To AppState.MaxAntennaSupported / 2 - 1

            If m_Antennas(iAnt) = True Then
                m_RfidDev.SetAntennaConfiguration(iAnt + 1, SettingsModule.Settings.InventoryPower, AntennaState.enable)
            End If

        Next

        ' Start reader operations
        AddHandler m_RfidDev.ConnectionStatusChanged, AddressOf OnDeviceConnectStatusChange

        ' The same three handlers are detached in CloseDriver after shutdown.
        AddHandler m_RfidDev.RFIDTagsRead, AddressOf OnTagsReported

        ' Add status change to state machine
        AddHandler m_RfidDev.StatusChange, AddressOf OnDeviceStateChange

        ' Start the RFID system
        m_RfidDev.Start()

    End Sub

    Private Sub CloseDriver()

        If Not m_RfidDev Is Nothing Then

            ' The reader is shut down, with 3000 passed as the wait, before its handlers are
            ' removed.
            m_RfidDev.ShutdownWithWait(3000)

            RemoveHandler m_RfidDev.ConnectionStatusChanged, AddressOf OnDeviceConnectStatusChange

            RemoveHandler m_RfidDev.RFIDTagsRead, AddressOf OnTagsReported

            RemoveHandler m_RfidDev.StatusChange, AddressOf OnDeviceStateChange

        End If

    End Sub

    Private Sub OnMgrTriggerStage2(ByVal sender As Object, ByVal e As TriggerEventArgs)

        Select Case e.NewState

            Case TriggerState.Pressed ' Start reading

                ' Collection is enabled before reading starts so the first reported tags are kept,
                ' and the config dialog is blocked while reading.
                m_CanAddContainers = True

                _mnuConfig.Enabled = False

                _lblReaderStatus.BackColor = Color.LimeGreen

                ' Antenna setup is reapplied on each press so the current InventoryPower setting
                ' is used; the m_Antennas flags themselves are not reloaded.
                m_RfidDev.ClearAntennaConfiguration()

                For iAnt As Integer = 0 To AppState.MaxAntennaSupported / 2 - 1

                    If m_Antennas(iAnt) = True Then
                        m_RfidDev.SetAntennaConfiguration(iAnt + 1, SettingsModule.Settings.InventoryPower, AntennaState.enable)
                    End If

                Next

                m_RfidDev.StartReadTag(0)

            Case TriggerState.Released ' Stop reading

                m_RfidDev.StopReadTag()

                _mnuConfig.Enabled = True

                _lblReaderStatus.BackColor = Color.DarkGreen

                m_CanAddContainers = False

        End Select

    End Sub

    Private Sub OnDeviceConnectStatusChange(ByVal isConnected As Boolean)

        Try
            ' Off the UI thread, the call is queued to the UI thread with the same argument and
            ' this invocation returns; the queued call passes this check and sets the label: dark
            ' green connected and idle, red disconnected, lime green while reading.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New LLRPControl.ConnectionStatusChangedDelegate(AddressOf OnDeviceConnectStatusChange), New Object() {isConnected})
                Return
            End If

            If isConnected Then
                Me._lblReaderStatus.BackColor = Color.DarkGreen
            Else
                Me._lblReaderStatus.BackColor = Color.Red
            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, AppState.EnumErrCode.ERR_EXCEPTION, ex.Message)
        End Try

    End Sub

    Private Sub OnTagsReported(ByVal llrp As LLRPControl, ByVal tagData As List(Of LLRPControl.TagActivity))

        Try

            ' Same re-posting as the connection handler, passing both the reader and the tag list
            ' through.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New LLRPControl.RFIDTagsReadDelegate(AddressOf OnTagsReported), New Object() {llrp, tagData})
                Return
            End If

            AppLogger.LogMsg(LogLevel.Debug, "RFID read complete: reported {0}", tagData.Count.ToString)

            If tagData Is Nothing = False Then

                ' Empty reports are ignored, as are tags reported while the trigger is not held.
                If tagData.Count > 0 AndAlso m_CanAddContainers Then

                    SaveContainerId(tagData)

                End If

            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, AppState.EnumErrCode.ERR_EXCEPTION, ex.Message)
        End Try

    End Sub

    Private Sub OnDeviceStateChange(ByVal llrp As LLRPControl, ByVal newState As LLRPControl.CtrlState)

        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New LLRPControl.StatusChangeDelegate(AddressOf OnDeviceStateChange), New Object() {llrp, newState})
                Return
            End If

            AppLogger.LogMsg(LogLevel.Debug, "Rfid control state changed to " & newState.ToString)

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, AppState.EnumErrCode.ERR_EXCEPTION, ex.Message)
        End Try

    End Sub

    Private Sub SaveContainerId(ByVal tagData As List(Of LLRPControl.TagActivity))

        Dim oActivity As LLRPControl.TagActivity = Nothing

        Dim sContainerId As String = Nothing

        ' An exception stops processing of the rest of this report; it is logged and not rethrown.
        Try
            For Each oActivity In tagData

                ' This should be our GT tag.  Search for Protocol control of 1.
                If oActivity.EPCTag.ProtocolControl = 1 Then

                    ' Decodes NumWords 16-bit words as UTF-8; for example, NumWords 6 gives 12
                    ' bytes.
                    sContainerId = Encoding.UTF8.GetString(oActivity.EPCTag.GetEPCDataAsBytes, 0, oActivity.EPCTag.NumWords * 2)

                    ' Only the CodeVersion.None case falls through to AddContainer; it drops the
                    ' first two characters and trims leading null characters. Every recognised
                    ' version and any other value skips the tag.
                    Select Case CodeHelper.GetCodeVersion(sContainerId)

                        Case CodeHelper.CodeVersion.None
                            sContainerId = sContainerId.Substring(2).TrimStart(ControlChars.NullChar)

                        Case CodeHelper.CodeVersion.Version0
                            Continue For
                        Case CodeHelper.CodeVersion.Version1
                            Continue For
                        Case CodeHelper.CodeVersion.Version2
                            Continue For

                        Case Else
                            Continue For

                    End Select

                    ' Add the container to our collection
                    AddContainer(sContainerId, oActivity)

                End If ' protocol = 1

            Next

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, AppState.EnumErrCode.ERR_EXCEPTION, ex.Message)
        End Try

    End Sub

    Private Sub AddContainer(ByVal psContainerId As String, ByVal poActivity As LLRPControl.TagActivity)

        ' Nothing is added while the inventory object refuses containers, and repeated IDs are
        ' skipped, so the count and the list show distinct IDs only.
        If m_InventoryObj.CanProcessContainers Then

            If Not m_oContainerList.ContainsKey(psContainerId) Then ' If container not in the collection, add it

                ' Trailer, shipment and date are copied at the first read of an ID; later edits to
                ' the form do not change entries already collected.
                m_oContainerList.Add(psContainerId, New TrailerInv(_txtTrailerNbr.Text, _txtShipmentNbr.Text, psContainerId, _dtpDate.Value))

                _lblCount.Text = m_oContainerList.Count.ToString

                Me._lsvTagList.Items.Add(New System.Windows.Forms.ListViewItem(New String() {psContainerId}))

            End If

        End If

    End Sub

    ''' <summary>
    ''' Stops reading, saves everything collected, then resets for the next trailer.
    ''' </summary>
    Private Sub mnuStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _mnuStop.Click

        If m_RfidDev IsNot Nothing Then m_RfidDev.StopReadTag()

        _lblReaderStatus.BackColor = Color.DarkGreen

        m_CanAddContainers = False

        _mnuConfig.Enabled = True

        Try
            SaveAllTrailers()

        Catch ex As Exception

            AppLogger.LogMsg(LogLevel.Error, AppState.EnumErrCode.ERR_EXCEPTION, ex.Message)

            MessageBox.Show("Exception: " & ex.Message, "Close App", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)

        End Try

        ' Trailer and shipment text boxes keep their values; resetting the date raises
        ' dtpDate_ValueChanged when the value differs, which updates the new inventory object.
        m_InventoryObj = New TrailerInv

        m_oContainerList = New SortedList(Of String, TrailerInv)

        _dtpDate.Value = Now

        _lsvTagList.Items.Clear()

        _lblCount.Text = 0

    End Sub

    Private Sub mnuConfig_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _mnuConfig.Click

        ' Using disposes the dialog once it is closed.
        Using f As New frmConfig

            f.ShowDialog()

        End Using

    End Sub

    Private Sub SaveAllTrailers()

        Dim oTrailer As TrailerInv = Nothing

        ' Nothing was listed if OnLoad stopped before the list was made.
        If m_oContainerList Is Nothing Then Exit Sub

        Try

            ' A save that returns False is logged with the entry's fields and the loop continues;
            ' an exception ends the loop, leaving later entries unsaved.
            For Each oTrailer In m_oContainerList.Values

                If Not dbGT.SaveTrailerInventory(oTrailer) Then

                    AppLogger.LogMsg(LogLevel.Error, AppState.EnumErrCode.ERR_DB_EXCEPTION, oTrailer.TrailerNbr & " " & oTrailer.ShipmentNbr & " " & oTrailer.ContainerID & " " & oTrailer.InventoryDate.ToShortDateString)

                End If

            Next

        Catch ex As Exception

            AppLogger.LogMsg(LogLevel.Error, AppState.EnumErrCode.ERR_EXCEPTION, ex.Message)

            MessageBox.Show("Error saving trailer info: " & ex.Message, "Close App", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)

        End Try

    End Sub

#End Region

#Region "Form Events"

    Private Sub txtTrailerNbr_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _txtTrailerNbr.TextChanged

        ' Blank or whitespace-only text is ignored, so the inventory object keeps its previous
        ' trailer number.
        If _txtTrailerNbr.Text.Trim <> "" Then
            If m_InventoryObj Is Nothing = False Then
                m_InventoryObj.TrailerNbr = _txtTrailerNbr.Text.Trim()
            End If
        End If

    End Sub

    Private Sub txtShipmentNbr_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _txtShipmentNbr.TextChanged

        ' Same rule as the trailer number: blank input leaves the stored shipment number
        ' unchanged.
        If _txtShipmentNbr.Text.Trim <> "" Then
            If m_InventoryObj Is Nothing = False Then
                m_InventoryObj.ShipmentNbr = _txtShipmentNbr.Text.Trim
            End If
        End If

    End Sub

    Private Sub dtpDate_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _dtpDate.ValueChanged

        ' The guard covers changes raised before OnLoad creates the inventory object.
        If m_InventoryObj Is Nothing = False Then
            m_InventoryObj.InventoryDate = _dtpDate.Value
        End If

    End Sub

#End Region

End Class
End Namespace
