Imports RenleTro.RFID.EPCglobal.TDS
Imports System.Text
Imports RenleTro.Logger
Imports Symbol.ResourceCoordination
Imports Resources

Namespace Galaxy_Track
''' <summary>
''' Inventory screen. Tags are read only while the trigger is active, and counted containers are
''' kept in memory until Stop or close writes them to the database.
''' </summary>
Public Class frmInventory
    Inherits System.Windows.Forms.Form

    Private mTriggerInventory As Trigger
    Private mLLRPControl As LLRPControl
    Private mDBMgr As DBManager
    ''' <summary>
    ''' True only between trigger UP and trigger DOWN, Stop or close. Tag batches that arrive while
    ''' it is False are dropped.
    ''' </summary>
    Private mEnableTrigger As Boolean = False
    Private mLocationInventory As LocationInventory
    ''' <summary>
    ''' Four entries. Index i is antenna i + 1. OnLoad replaces the array with the parsed setting.
    ''' </summary>
    Private mAntennaConfig(AppState.MaxAntennaSupported - 1) As Boolean

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region "FormEventHandlers"

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        mTriggerInventory = New Trigger(TriggerDevice.AvailableTriggers(TriggerType.Scanner))

        ' Returning here skips opening the database and starting the reader, so the form stays up
        ' with no reading.
        If mTriggerInventory.IsExclusive Then
            AppLogger.LogMsg(LogLevel.Info, "Trigger is Exclusive.")
            Return
        End If

        If mTriggerInventory.IsStage2Supported Then
            If mTriggerInventory.IsStage2InUse Then
                AppLogger.LogMsg(LogLevel.Info, "Trigger is in use by another application.")
            Else
                AppLogger.LogMsg(LogLevel.Info, "Begin Initialize Trigger Inventory.")
                ' Without this handler the trigger never starts a read, so the screen counts
                ' nothing.
                AddHandler mTriggerInventory.Stage2Notify, AddressOf Me.TriggerNotification_Stage2
            End If
        Else
            AppLogger.LogMsg(LogLevel.Warning, "Trigger does not support Stage 2 notifications")
        End If

        mDBMgr = New DBManager
        mDBMgr.Open()

        ' The parsed result must have at least four entries, because the antenna loops index 0 to
        ' 3.
        mAntennaConfig = CodeHelper.ParseBitString(SettingsModule.Settings.AntennaData)
        mLocationInventory = New LocationInventory

        CountLabel.Text = "None Found"
        LocationLevel1Label.Text = Nothing
        LocationLevel2Label.Text = Nothing

        '' Startup LLRP Reader Control
        StartLLRPReader()

    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)

        ' The trigger is released before the reader shuts down, so a trigger press cannot start a
        ' read mid-shutdown.
        If mTriggerInventory IsNot Nothing Then
            mTriggerInventory.Dispose()
        End If

        'Shutdown reader control
        ShutdownLLRPReader()

        ' Batches already queued through BeginInvoke are ignored by CtrlTagActivity from here on.
        mEnableTrigger = False

        Try
            'Write contents of locationinventory to DB
            ' Nothing was counted if OnLoad stopped before the inventory was made.
            If mLocationInventory IsNot Nothing Then
                For Each singleItem As TagLocation In mLocationInventory.TagList.Values()
                    ' A False result is only logged and the loop continues. An exception stops the
                    ' loop and leaves the remaining items unwritten.
                    If Not mDBMgr.UpsertItem(singleItem) Then
                        AppLogger.LogMsg(LogLevel.Info, "Already Scanned Container Id: {0}", singleItem.ContainerId)
                    End If
                Next
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Write Inventory to DB Failed: {0}", ex.Message)
            MessageBox.Show("Failure writing information to database." & ex.Message, "DB Error", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End Try

        If mDBMgr IsNot Nothing Then
            mDBMgr.Close()
            mDBMgr = Nothing
        End If
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Handlers are added on every call, so calling this twice would deliver each event twice. It
    ''' is called only from OnLoad.
    ''' </summary>
    Private Sub StartLLRPReader()
        'Create instance of LLRPControl
        If mLLRPControl Is Nothing Then
            mLLRPControl = New LLRPControl("127.0.0.1")
        End If

        mLLRPControl.ClearAntennaConfiguration()
        'Antenna Setup 
        For AntCount As Integer = 0 To AppState.MaxAntennaSupported - 1
            If mAntennaConfig(AntCount) = True Then
                ' Antenna ids are one-based, so index 0 maps to antenna 1.
                mLLRPControl.SetAntennaConfiguration(AntCount + 1, SettingsModule.Settings.InventoryPower, AntennaState.enable)
            End If
        Next

        AddHandler mLLRPControl.ConnectionStatusChanged, AddressOf Me.CtrlConnection
        AddHandler mLLRPControl.RFIDTagsRead, AddressOf Me.CtrlTagActivity
        AddHandler mLLRPControl.StatusChange, AddressOf Me.CtrlStatusChange
        mLLRPControl.Start()
    End Sub

    Private Sub ShutdownLLRPReader()
        If mLLRPControl IsNot Nothing Then
            mLLRPControl.ShutdownWithWait(2000)
            ''remove all event handlers from LLRPcontrol Object
            RemoveHandler mLLRPControl.ConnectionStatusChanged, AddressOf Me.CtrlConnection
            ' Handlers are removed after the wait, so events raised during shutdown can still
            ' reach the form.
            RemoveHandler mLLRPControl.RFIDTagsRead, AddressOf Me.CtrlTagActivity
            RemoveHandler mLLRPControl.StatusChange, AddressOf Me.CtrlStatusChange
        End If
    End Sub

    Private Sub TriggerNotification_Stage2(ByVal sender As Object, ByVal e As TriggerEventArgs)
        Select Case e.NewState
            Case TriggerState.UP
                ' Power is read from settings again on each press, so a value changed in Setup
                ' applies. The antenna mask is still the one parsed at load.
                mEnableTrigger = True
                ' Setup is blocked while reading and re-enabled on DOWN.
                ConfigMenuItem.Enabled = False

                ReaderStatusLabel.BackColor = Drawing.Color.LimeGreen

                'Change the antenna configuration
                mLLRPControl.ClearAntennaConfiguration()
                'Antenna Setup 
                For AntCount As Integer = 0 To AppState.MaxAntennaSupported - 1
                    If mAntennaConfig(AntCount) = True Then
                        mLLRPControl.SetAntennaConfiguration(AntCount + 1, SettingsModule.Settings.InventoryPower, AntennaState.enable)
                    End If
                Next
                mLLRPControl.StartReadTag(0)

            Case TriggerState.DOWN
                mLLRPControl.StopReadTag()
                ConfigMenuItem.Enabled = True
                ReaderStatusLabel.BackColor = Drawing.Color.DarkGreen

                mEnableTrigger = False
        End Select
    End Sub

    Private Sub CtrlConnection(ByVal connected As Boolean)
        Try
            ' Reader events arrive off the UI thread. BeginInvoke re-enters this method on the UI
            ' thread without blocking the reader.
            If InvokeRequired Then
                BeginInvoke(New LLRPControl.ConnectionStatusChangedDelegate(AddressOf Me.CtrlConnection), connected)
            Else
                If connected Then
                    ReaderStatusLabel.BackColor = Drawing.Color.DarkGreen
                Else
                    ReaderStatusLabel.BackColor = Drawing.Color.Red
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception During CtrlConnection: {0}", ex.Message)
        End Try
    End Sub

    Private Sub CtrlTagActivity(ByVal ctrl As LLRPControl, ByVal tagList As List(Of LLRPControl.TagActivity))
        Try
            'This is the prime event handler and will drive the tag cache. 
            If InvokeRequired Then

                ' The batch is handed over as is and processed later on the UI thread.
                BeginInvoke(New LLRPControl.RFIDTagsReadDelegate(AddressOf Me.CtrlTagActivity), ctrl, tagList)
            Else
                AppLogger.LogMsg(LogLevel.Info, "TagList Count: {0}", tagList.Count.ToString)
                If tagList IsNot Nothing Then
                    If tagList.Count > 0 Then
                        ' Reads outside a trigger press are discarded, not buffered.
                        If mEnableTrigger Then
                            ProcessTagList(tagList)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception during CtrlTagActivity: {0}", ex.Message)
        End Try
    End Sub

    Private Sub CtrlStatusChange(ByVal ctrl As LLRPControl, ByVal status As LLRPControl.CtrlState)
        Try
            If InvokeRequired Then
                BeginInvoke(New LLRPControl.StatusChangeDelegate(AddressOf Me.CtrlStatusChange), ctrl, status)
            Else
                AppLogger.LogMsg(LogLevel.Info, "LLRP Reader State: " + status.ToString)
                ''Handle Change of State
                Select Case status
                    Case LLRPControl.CtrlState.Idle
                    Case LLRPControl.CtrlState.Faulted
                    Case LLRPControl.CtrlState.Stopped
                End Select
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception During CtrlStatusChange: {0}", ex.Message)
        End Try
    End Sub

    Private Sub ProcessTagList(ByVal tagList As List(Of LLRPControl.TagActivity))
        Dim epcText As String = Nothing
        Dim decodeEpc As String = Nothing
        Dim contextStrId As String = Nothing

        'Process only the items where the EPCTag.ProtocolControl = 0
        For Each item As LLRPControl.TagActivity In tagList

            ' Tags with a nonzero ProtocolControl are skipped entirely.
            If item.EPCTag.ProtocolControl = 0 Then
                ''Extract the EPC data as a string
                epcText = System.Text.Encoding.UTF8.GetString(item.EPCTag.GetEPCDataAsBytes(), 0, item.EPCTag.NumWords * 2)
                Select Case CodeHelper.GetCodeVersion(epcText)
                    Case CodeHelper.CodeVersion.Version2
                        ' Version2 tags are read but ignored.
                        Exit Select
                    Case CodeHelper.CodeVersion.None
                        ''removing leading zero characters
                        decodeEpc = epcText.Substring(11).TrimStart("0"c)
                        ' Substring(11) throws on a string shorter than eleven characters. The
                        ' exception is caught in CtrlTagActivity, and the rest of that batch is
                        ' lost.
                        UpsertTagList(decodeEpc, item)
                    Case CodeHelper.CodeVersion.Version0, CodeHelper.CodeVersion.Version1
                        ''Parse out the context identifieer which is returned as the first token in the string
                        ' Version 0 names a level 1 location ("L1"), version 1 a level 2 one ("L2").
                        contextStrId = "L" & (CInt(CType(epcText(0), String)) + 1)
                        ' Everything after the first character, with leading zeros removed,
                        ' becomes the location value.
                        decodeEpc = epcText.Substring(1).TrimStart("0"c)
                        UpdateLocation(contextStrId, decodeEpc)
                End Select
            End If
        Next
    End Sub

    Private Sub UpsertTagList(ByVal decodeEpc As String, ByVal item As LLRPControl.TagActivity)
        If mLocationInventory.CanProcessContainers Then 'Can Process Container Scans

            'check to see if item is in the cache already
            If Not mLocationInventory.TagList.ContainsKey(decodeEpc) Then
                'this is a new scan of the container
                mLocationInventory.TagList.Add(decodeEpc, New TagLocation(mLocationInventory.CurrentLocationLevel1, mLocationInventory.CurrentLocationLevel2, decodeEpc, item))
                ' Order matters below: the row is inserted at the top, UpdateListIndices bumps
                ' every entry including the new one, and only then is the new entry's index set to
                ' 0.
                CountLabel.Text = mLocationInventory.TagList.Count.ToString
                'add an item to the listview collection
                Dim lviIndex As Integer = TagListView.Items.Insert(0, New ListViewItem(New String() {decodeEpc, mLocationInventory.CurrentLocationLevel2})).Index
                ''Shift the list index of all items up by one to account for the item being added to the top of the list view
                UpdateListIndices()
                ''Assing the listView index to the new item in the tag
                mLocationInventory.TagList.Item(decodeEpc).ListIndex = lviIndex
            Else
                'update the location and time of the item already in the cache
                If mLocationInventory.TagList.Item(decodeEpc).UpdateLocation(mLocationInventory.CurrentLocationLevel2, item) Then
                    'if update location is successful update list view
                    TagListView.Items(mLocationInventory.TagList.Item(decodeEpc).ListIndex).SubItems(1).Text = mLocationInventory.CurrentLocationLevel2
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every cached row moves down one because new rows go in at index 0. Any list row not tracked
    ''' in TagList would get out of step.
    ''' </summary>
    Private Sub UpdateListIndices()
        Dim singletagLoc As TagLocation
        For Each singletagLoc In mLocationInventory.TagList.Values
            singletagLoc.ListIndex += 1
        Next
    End Sub

    ''' <summary>
    ''' Only "L1" and "L2" change anything. Any other id is ignored.
    ''' </summary>
    Private Sub UpdateLocation(ByVal contextStrId As String, ByVal decodeEpc As String)
        ' Get Locations Out of the Tag List
        Select Case contextStrId
            Case "L1"
                If mLocationInventory.CanProcessLocationLevel1 Then
                    mLocationInventory.CurrentLocationLevel1 = decodeEpc
                    LocationLevel1Label.Text = decodeEpc
                    ' Stop becomes available only once a level-1 location has been read.
                    StopMenuItem.Enabled = True
                End If
            Case "L2"
                If mLocationInventory.CanProcessLocationLevel2 Then
                    mLocationInventory.CurrentLocationLevel2 = decodeEpc
                    LocationLevel2Label.Text = decodeEpc
                End If
        End Select
    End Sub
#End Region

#Region "MainMenu_Handlers"
    'Main Menu Handlers

    'Stop Reading Tags
    Private Sub StopMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles StopMenuItem.Click
        mLLRPControl.StopReadTag()
        ReaderStatusLabel.BackColor = Drawing.Color.DarkGreen
        mEnableTrigger = False
        StopMenuItem.Enabled = False
        ' If a write fails, the list is kept and Stop enabled again, so Stop or close writes it
        ' again. Once every item is saved the list is emptied, so close does not write them again.
        Try
            'Save Items in Inventory into the Database then cleanup LocationInventory
            For Each singleItem As TagLocation In mLocationInventory.TagList.Values()
                If Not mDBMgr.UpsertItem(singleItem) Then
                    AppLogger.LogMsg(LogLevel.Info, "Already Scanned Container Id: {0}", singleItem.ContainerId)
                End If
            Next
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Write Inventory to DB Failed: {0}", ex.Message)
            MessageBox.Show("Failure writing information to database." & ex.Message, "DB Error", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            StopMenuItem.Enabled = True
            Exit Sub
        End Try
        ''Cleanup Location Inventory
        mLocationInventory = New LocationInventory
        ''Clean Up Display fields
        LocationLevel1Label.Text = Nothing
        LocationLevel2Label.Text = Nothing
        TagListView.Items.Clear()
        CountLabel.Text = "None Found"

    End Sub

    'Configuration Menu
    Private Sub ConfigMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ConfigMenuItem.Click
        ' Using disposes the dialog after it closes.
        Using config As New frmConfig
            config.ShowDialog()
        End Using
    End Sub
    'KeyPress Handler

    Private Sub frmInventory_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.F1

            Case Keys.F2
            Case Keys.F3
            Case Keys.F4
            Case Keys.F5
        End Select
    End Sub


#End Region

End Class
End Namespace
