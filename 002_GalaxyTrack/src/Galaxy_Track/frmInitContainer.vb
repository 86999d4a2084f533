Imports System

Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Windows.Forms
Imports RenleTro.RFID.Motorola
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility
Imports System.Data.SqlServerCe
Imports Symbol.Barcode2

Namespace Galaxy_Track
''' <summary>
''' This is the main screen. It moves between scanning a barcode, holding the scanned value, and
''' writing that value as an EPC to a tag.
''' </summary>
Public Class frmInitContainer
    ''' <summary>
    ''' States of the barcode collector
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum ScanState As Integer
        ''' <summary>
        ''' Not yet scanning
        ''' </summary>
        ''' <remarks></remarks>
        Idle = 0
        ''' <summary>
        ''' Waiting for barcode
        ''' </summary>
        ''' <remarks></remarks>
        Scanning = 1
        ''' <summary>
        ''' Barcode read, scanner stopped
        ''' </summary>
        ''' <remarks></remarks>
        Stopped = 2
    End Enum

#Region " Local Variables "
    Private BarcodeControl As BarcodeControl
    Private m_RFIDReader As LLRPControl
    Private m_DBManager As DBManager
    Private mCollectorState As ScanState = ScanState.Idle
    ''' <summary>
    ''' EPC encoding of barcode
    ''' </summary>
    ''' <remarks></remarks>
    Private mEPCEncoding As EPCEncoding = Nothing
    ''' <summary>
    ''' Form validator
    ''' </summary>
    ''' <remarks></remarks>
    Private mValidator As FormValidator
    ''' <summary>
    ''' Value of barcode
    ''' </summary>
    ''' <remarks></remarks>
    Private mBarcodeValue As String = Nothing
    ''' <summary>
    ''' Are we allowed to actually write the tag?
    ''' </summary>
    ''' <remarks></remarks>
    Private mAllowWriteTag As Boolean = False

#End Region

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)

        MyBase.OnLoad(e)
        Me._picScanBarcode.Image = Me.ImageList1.Images(0)
        Me._picRescanBarcode.Image = Me.ImageList1.Images(1)
        m_DBManager = New DBManager
        m_DBManager.Open()
        mValidator = New FormValidator
        ' Only "TYH" followed by exactly five digits passes, for example "TYH12345". The write
        ' button is enabled only while every validated control passes.
        mValidator.AddCustomRegEx(Me._txtBarcodeValue, String.Empty, "^TYH\d{5}$", True)

        AddHandler mValidator.ControlValidated, AddressOf mValidator_ControlValidated
        BarcodeControl = New BarcodeControl
        ' Init ok?
        If (Not BarcodeControl.InitBarcode) Then
            ' No, barcode object did not inialize
            MessageBox.Show("An error occured opening the barcode object. Please exit Tag Galaxee and restart your Omnii.", _
                            "Barcode Error", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error, _
                            MessageBoxDefaultButton.Button1)
            Me.Close()
            ' Returning here keeps the RFID reader from starting and keeps scanning from starting
            ' on a form that is closing. OnClosing still terminates the barcode control.
            Return
        End If
        ' Yes, set barcode handlers
        AddHandler BarcodeControl.Barcode2.OnScan, AddressOf cBarcode2_OnScan
        AddHandler BarcodeControl.Barcode2.OnStatus, AddressOf cBarcode2_OnStatus
        '
            SetupRFIDReader()
            ' Set initial state of state machine
            ChangeCollectorState(ScanState.Scanning)

    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        Me._tmrLabelClear.Enabled = False
        If Me.m_DBManager IsNot Nothing Then
            Me.m_DBManager.Close()
        End If
        ' Kill the barcode control. It is the greatest enemy of the drivers and kernel
        If Me.BarcodeControl IsNot Nothing Then
            RemoveHandler Me.BarcodeControl.Barcode2.OnScan, AddressOf cBarcode2_OnScan
            RemoveHandler Me.BarcodeControl.Barcode2.OnStatus, AddressOf cBarcode2_OnStatus
            Me.BarcodeControl.TermBarcode()
        End If

        Me.KillRFIDReader()
    End Sub


    Private Sub SetupRFIDReader()
        ' Motorola reader
        If Me.m_RFIDReader Is Nothing Then
            Me.m_RFIDReader = New LLRPControl("127.0.0.1")
        End If
        Me.m_RFIDReader.ClearAntennaConfiguration()
        Me.m_RFIDReader.SetAntennaConfiguration(1, Global.Resources.SettingsModule.Settings.InitalPower, 3)
        ' These four handlers are removed in KillRFIDReader. This method is called once, from
        ' OnLoad, so each handler is attached only once.
        AddHandler Me.m_RFIDReader.ConnectionStatusChanged, AddressOf m_RFIDReader_ConnectionStatusChanged
        AddHandler Me.m_RFIDReader.RFIDTagsRead, AddressOf m_RFIDReader_RFIDTagsRead
        AddHandler Me.m_RFIDReader.WriteDataResponse, AddressOf m_RFIDReader_WriteTagDataResponse
        AddHandler Me.m_RFIDReader.StatusChange, AddressOf m_RFIDReader_StatusChanged

        Me.m_RFIDReader.Start()

    End Sub
    Private Sub KillRFIDReader()
        If Me.m_RFIDReader IsNot Nothing Then
            ' Handlers are removed only after the wait, so events raised during shutdown still
            ' reach this form.
            Me.m_RFIDReader.ShutdownWithWait(3000)
            RemoveHandler Me.m_RFIDReader.ConnectionStatusChanged, AddressOf m_RFIDReader_ConnectionStatusChanged
            RemoveHandler Me.m_RFIDReader.RFIDTagsRead, AddressOf m_RFIDReader_RFIDTagsRead
            RemoveHandler Me.m_RFIDReader.WriteDataResponse, AddressOf m_RFIDReader_WriteTagDataResponse
            RemoveHandler Me.m_RFIDReader.StatusChange, AddressOf m_RFIDReader_StatusChanged

        End If

    End Sub
    Private Sub mValidator_ControlValidated(ByVal sender As System.Windows.Forms.Control, ByVal isValid As Boolean)
        If Me.mValidator.IsControlValid(Me._txtBarcodeValue) Then
            Me.mBarcodeValue = Me._txtBarcodeValue.Text
        End If
        Me._btnWriteTag.Enabled = Me.mValidator.AllControlsAreValid
    End Sub
#Region " Barcode Item Event Handlers"
    ''' <summary>
    ''' Handle barcode scan events
    ''' </summary>
    ''' <param name="ScanDataCollection">scan data collection</param>
    ''' <remarks></remarks>
    Private Sub cBarcode2_OnScan(ByVal ScanDataCollection As Symbol.Barcode2.ScanDataCollection)
        '
        Dim scanData As Symbol.Barcode2.ScanData = ScanDataCollection.GetFirst
        '
        Select Case scanData.Result
            Case Symbol.Barcode2.Results.SUCCESS
                AppLogger.LogMsg(LogLevel.Information, "Barcode value: {0}", scanData.Text)
                Me.mBarcodeValue = scanData.Text
                ' This cap of 12 matches the text box MaxLength. It is also the most that fits
                ' after the 4-character prefix in the 16-character EPC string built in
                ' CreateEncodingEPC.
                If Me.mBarcodeValue.Length > 12 Then
                    Me.mBarcodeValue = Me.mBarcodeValue.Substring(0, 12)
                End If
                Me._txtBarcodeValue.Text = Me.mBarcodeValue

                ChangeCollectorState(ScanState.Stopped)

            Case Symbol.Barcode2.Results.CANCELED
            Me.BarcodeControl.StartScan(True)
            ' A Visual Basic Case does not fall through, so NO_DATA is ignored and does not reach
            ' the reset below.
            Case Symbol.Barcode2.Results.NO_DATA
            Case Symbol.Barcode2.Results.E_NOT_STARTED
            ' reset the barcode reader
                Me.BarcodeControl.StopScan()
                Me.BarcodeControl.StartScan(True)
            Case Else
            ' Only a scanner power-off closes the form. Other errors leave the scanner in its
            ' current state.
            If scanData.Result = Symbol.Barcode2.Results.E_SCANNER_POWER_OFF Then
                MessageBox.Show("An error occured opening the barcode object. Please exit Tag Galaxee and restart your Omnii.", _
                                "Barcode Error")
                Me.Close()
            End If
        End Select
    End Sub
    ''' <summary>
    ''' Handle barcode status events
    ''' </summary>
    ''' <param name="StatusData">status data</param>
    ''' <remarks></remarks>
    Private Sub cBarcode2_OnStatus(ByVal StatusData As Symbol.Barcode2.StatusData)
        '
        Select Case StatusData.State
            Case Symbol.Barcode2.States.DISABLED
            Case Symbol.Barcode2.States.ENABLED
            Case Symbol.Barcode2.States.STARTED
                ' barcode ok to scan
        End Select
    End Sub

#End Region

#Region "RFID Device Event Handlers"
    ''' <summary>
    ''' Callback when connection status has changed on LLRP interface
    ''' </summary>
    ''' <param name="successfulConnection">true if successful</param>
    ''' <remarks></remarks>
    Private Sub m_RFIDReader_ConnectionStatusChanged(ByVal successfulConnection As Boolean)
        Try
            If Me.InvokeRequired Then
                ' The same handler is posted to the UI thread, where InvokeRequired is False and
                ' the label is updated.
                Me.BeginInvoke(New LLRPControl.ConnectionStatusChangedDelegate(AddressOf m_RFIDReader_ConnectionStatusChanged), successfulConnection)
            Else
                If successfulConnection Then
                    Me._lblReaderStatus.Text = "LLRP connected"
                Else
                    Me._lblReaderStatus.Text = "LLRP connection failed"
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "Exception: Cannot update form - {0}", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Callback when LLRP tags have been inventoried
    ''' </summary>
    ''' <param name="reader">source of the event</param>
    ''' <param name="lTags">one or more tags</param>
    ''' <remarks></remarks>
    Private Sub m_RFIDReader_RFIDTagsRead(ByVal reader As LLRPControl, ByVal lTags As System.Collections.Generic.List(Of LLRPControl.TagActivity))
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New LLRPControl.RFIDTagsReadDelegate(AddressOf m_RFIDReader_RFIDTagsRead), reader, lTags)
            Else
                ' An empty tag list makes lTags(0) throw. The Catch below logs that as critical.
                AppLogger.LogMsg(LogLevel.Information, "Tags inventoried {0}", lTags(0).EPCTag.ToString)
            End If

        Catch ex As Exception

            AppLogger.LogMsg(LogLevel.Critical, "Exception: Cannot update form - {0}", ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Callback when LLRP motor start/stops changes state
    ''' </summary>
    ''' <param name="reader">source of the event</param>
    ''' <param name="state">start/stops</param>
    ''' <remarks></remarks>
    Private Sub m_RFIDReader_StatusChanged(ByVal reader As LLRPControl, ByVal state As LLRPControl.CtrlState)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New LLRPControl.StatusChangeDelegate(AddressOf m_RFIDReader_StatusChanged), reader, state)
            Else
                AppLogger.LogMsg(LogLevel.Information, "Reader status update: " + state.ToString, New Object() {})
                Select Case state
                    Case LLRPControl.CtrlState.Idle
                    Case LLRPControl.CtrlState.Faulted
                    Case LLRPControl.CtrlState.Stopped
                End Select
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "Exception: Cannot update form - {0}", ex.Message)
        End Try
    End Sub

    Private Sub m_RFIDReader_WriteTagDataResponse(ByVal reader As LLRPControl, ByVal success As Boolean, ByVal Encoding As EPCEncoding, ByVal message As String)

        If Me.InvokeRequired Then
            Me.BeginInvoke(New LLRPControl.WriteDataResponseDelegate(AddressOf m_RFIDReader_WriteTagDataResponse), reader, success, Encoding, message)
        Else
            ' Responses are processed only while a write started by the button is pending.
            ' Clearing the flag means only the first response after each click re-enables the
            ' controls and records the tag.
            If Me.mAllowWriteTag = False Then Return
            ' write complete
            Me.mAllowWriteTag = False
            ' Writing is stopped on both success and failure. After a failure the button and menu
            ' stay enabled, so the same barcode can be written again.
            Me.m_RFIDReader.StopWriteTag()
            Me._btnWriteTag.Enabled = True
            Me._mnuConfig.Enabled = True
            If success Then
                ' Start again looking for barcode
                _tmrLabelClear.Enabled = True
                Me._txtWriteStatus.Text = "Tag successfully written"

                ' Update database!
                If (Not Me.m_DBManager.InsertAssociation(Me.mBarcodeValue)) Then
                    ' show warning
                    MessageBox.Show("Error updating the database." + Chr(10) + "Tag Galaxee will continue, but this error is critical(!) to verify." + Chr(10) + "Please call support.", _
                                    "Database Error", _
                                    MessageBoxButtons.OK, _
                                    MessageBoxIcon.Warning, _
                                    MessageBoxDefaultButton.Button1)

                End If
                AppLogger.LogMsg(LogLevel.Information, "Tag written successfully", New Object() {})
                ChangeCollectorState(ScanState.Scanning)
            Else
                ' Do something to show write error
                Me._txtWriteStatus.Text = "Error Writing Tag " + message
                AppLogger.LogMsg(LogLevel.Error, "Error writing tag - {0}", message)
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Handle rescan button
    ''' </summary>
    ''' <param name="sender">not used</param>
    ''' <param name="e">not used</param>
    ''' <remarks></remarks>
    Private Sub picRescanBarcode_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _picRescanBarcode.Click
        ChangeCollectorState(ScanState.Scanning)

    End Sub
    ''' <summary>
    ''' Handle change of barcode state
    ''' </summary>
    ''' <param name="newState">The new state</param>
    ''' <remarks></remarks>
    Private Sub ChangeCollectorState(ByVal newState As ScanState)
        ' Enter state?
        If mCollectorState = newState Then Return
        mCollectorState = newState
        ' 
        Select Case mCollectorState
            Case ScanState.Scanning
                ' turn on barcode reader
                Me.BarcodeControl.StartScan()
                Me._txtBarcodeValue.Text = Nothing
                ' put barcode reader in scan mode
                Me._picScanBarcode.Image = Me.ImageList1.Images(0)
                Me._picRescanBarcode.Image = Nothing
                ' hide rescan button
                Me._picRescanBarcode.Visible = False
                Me.mEPCEncoding = Nothing
                Me.mBarcodeValue = Nothing
                ' pre validate; shouldn't allow button to be pressed anyways
                Me._btnWriteTag.Enabled = False
            Case ScanState.Stopped
                Me.BarcodeControl.StopScan()
                Me._picRescanBarcode.Visible = True
                ' change barcode image to validate image
                Me._picScanBarcode.Image = Me.ImageList1.Images(0)
                Me._picRescanBarcode.Image = Me.ImageList1.Images(1)
                ' The button is enabled only if the scanned value passed the validator.
                Me._btnWriteTag.Enabled = Me.mValidator.AllControlsAreValid
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Disabling the timer on the first tick makes it fire only once per successful write.
    ''' </summary>
    Private Sub tmrLabelClear_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _tmrLabelClear.Tick
        Me._tmrLabelClear.Enabled = False
        Me._lblReaderStatus.Text = Nothing
        Me._txtWriteStatus.Text = Nothing

    End Sub

    Private Sub btnWriteTag_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _btnWriteTag.Click
        ' user pressed write tag button
        Me.mAllowWriteTag = True
        Me._btnWriteTag.Enabled = False
        Me._mnuConfig.Enabled = False
        Me._txtWriteStatus.Text = Nothing
        Me._lblReaderStatus.Text = Nothing
        ' Write Tag
        CreateEncodingEPC()

        ' The antenna is configured again on every write so that a MaximumPower value changed on
        ' the configuration screen takes effect. The menu was disabled above, so the settings
        ' cannot change while a write is pending.
        Me.m_RFIDReader.ClearAntennaConfiguration()
        Me.m_RFIDReader.SetAntennaConfiguration(1, Global.Resources.SettingsModule.Settings.InitalPower, 3)
        Me.m_RFIDReader.StartWriteTag(1, 60, Me.mEPCEncoding)

    End Sub

    Private Sub mnuConfig_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _mnuConfig.Click
        ' show configuration screen
        Using configForm As New frmConfig
            configForm.ShowDialog()
        End Using
    End Sub
    ''' <summary>
    ''' Creates the EPC object from the barcode value
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateEncodingEPC()
        Dim byteReader As ByteReader
        Dim buffer As Byte()
        Dim epcWords As UInt16()

        Const maxLen As Integer = 8
        Const filter As UInt16 = 0
        Dim barcode As String

        ' We are given a barcode value that must be trimmed and padded to the specificed EPC length
        barcode = Me.mBarcodeValue.PadLeft((maxLen * 2), "0"c).Substring(0, (maxLen * 2))
        barcode = "3080" + barcode.Substring(4)
        ' Convert barcode value to byte[]
        buffer = System.Text.Encoding.UTF8.GetBytes(barcode)

        byteReader = New ByteReader(buffer)
        ' Read out first (maxLen) UInt16 values and convert to EPC
        epcWords = byteReader.ReadUInt16Array(maxLen)
        mEPCEncoding = EPCEncodingFactory.Create(maxLen * 2, filter, epcWords)

    End Sub
End Class
End Namespace
