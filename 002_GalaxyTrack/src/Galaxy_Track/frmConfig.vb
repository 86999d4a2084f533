' Edits the reader configuration: which of two antennas are enabled, and two power values. On
' load, the antenna flags come from Settings.AntennaData into the check boxes, and the power boxes
' are registered with a validator. Closing is cancelled until both power boxes validate and at
' least one antenna is checked; only then are the values written back to Settings and saved to
' file.
Imports Resources

Namespace Galaxy_Track
Public Class frmConfig

#Region " Windows Form Designer generated code "

	''' <summary>
	''' Index 0 is the first antenna and index 1 the second; the array is replaced on load and
	''' refilled from the check boxes before saving.
	''' </summary>
	Protected mEnabledAntennas(1) As Boolean

	Private mFormValidator As RenleTro.Windows.Forms.FormValidator

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region


	Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' The validator is created before LoadConfigData, which registers the power boxes with it.
        mFormValidator = New RenleTro.Windows.Forms.FormValidator

        LoadConfigData()

    End Sub

	Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)

        ' If a check fails, the form stays open and saving is skipped.
        If Not FormValidateAndFocus Then
            e.Cancel = True
            Exit Sub
        End If

        SaveConfigData()
    End Sub

#Region " Load / Save Config data "

	Private Sub LoadConfigData()
        ' Only the first two flags are read, so the parsed array needs at least two entries.
        mEnabledAntennas = CodeHelper.ParseBitString(Settings.AntennaData)

        Antenna1Box.Checked = mEnabledAntennas(0)
        Antenna2Box.Checked = mEnabledAntennas(1)

        mFormValidator.AddDouble(InventoryPowerBox, Settings.InventoryPower, 0.0, 30.0, 2, False, True)
        mFormValidator.AddDouble(InitPowerBox, Settings.InitalPower, 0.0, 30.0, 2, False, True)
    End Sub

	''' <summary>
	''' Checks stop at the first failure, so only one message appears. A failing power box gets its
	''' text selected and focus.
	''' </summary>
	Private Function FormValidateAndFocus() As Boolean
        If Not mFormValidator.IsControlValid(InventoryPowerBox) Then
            MessageBox.Show("Max Inventory Power is out of range.  Must be from 0.0 to 30.0 with two decimal places.", "Configuration", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            InventoryPowerBox.SelectAll()
            InventoryPowerBox.Focus()
            Return False
        End If

        If Not mFormValidator.IsControlValid(InitPowerBox) Then
            MessageBox.Show("Max Initialization Power is out of range.  Must be from 0.0 to 30.0 with two decimal places.", "Configuration", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            InitPowerBox.SelectAll()
            InitPowerBox.Focus()
            Return False
        End If

        If Not (Antenna1Box.Checked Or Antenna2Box.Checked) Then
            MessageBox.Show("At least one reader antenna is required for this system", "Configuration", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Return False
        End If

        Return True
    End Function

	Private Sub SaveConfigData()
        mEnabledAntennas(0) = Antenna1Box.Checked
        mEnabledAntennas(1) = Antenna2Box.Checked

        Settings.AntennaData = CodeHelper.ToBitString(mEnabledAntennas)
        ' CDbl runs only after validation has passed.
        Settings.InventoryPower = CDbl(InventoryPowerBox.Text)
        Settings.InitalPower = CDbl(InitPowerBox.Text)

        ' A failed save is only reported, and the form still closes.
        If Not Settings.SaveReaderDataToFile() Then MessageBox.Show("The settings could not be saved.", "Configuration", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
    End Sub

#End Region

End Class
End Namespace
