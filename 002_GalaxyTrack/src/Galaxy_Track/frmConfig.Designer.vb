Namespace Galaxy_Track
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfig
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu()
        Me.Antenna1Box = New System.Windows.Forms.CheckBox()
        Me.Antenna2Box = New System.Windows.Forms.CheckBox()
        Me.InventoryPowerBox = New System.Windows.Forms.TextBox()
        Me.InitPowerLabel = New System.Windows.Forms.Label()
        Me.InventoryPowerLabel = New System.Windows.Forms.Label()
        Me.InitPowerBox = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'Antenna1Box
        '
        Me.Antenna1Box.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Antenna1Box.Location = New System.Drawing.Point(30, 260)
        Me.Antenna1Box.Name = "Antenna1Box"
        Me.Antenna1Box.Size = New System.Drawing.Size(90, 40)
        Me.Antenna1Box.TabIndex = 60
        Me.Antenna1Box.Text = "Antenna 1"
        Me.Antenna1Box.Visible = False
        '
        'Antenna2Box
        '
        Me.Antenna2Box.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Antenna2Box.Location = New System.Drawing.Point(130, 260)
        Me.Antenna2Box.Name = "Antenna2Box"
        Me.Antenna2Box.Size = New System.Drawing.Size(90, 40)
        Me.Antenna2Box.TabIndex = 62
        Me.Antenna2Box.Text = "Antenna 2"
        Me.Antenna2Box.Visible = False
        '
        'InventoryPowerBox
        '
        Me.InventoryPowerBox.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.InventoryPowerBox.Location = New System.Drawing.Point(10, 10)
        Me.InventoryPowerBox.Name = "InventoryPowerBox"
        Me.InventoryPowerBox.Size = New System.Drawing.Size(60, 40)
        Me.InventoryPowerBox.TabIndex = 64
        Me.InventoryPowerBox.Text = "30"
        '
        'InitPowerLabel
        '
        Me.InitPowerLabel.Location = New System.Drawing.Point(80, 20)
        Me.InitPowerLabel.Name = "InitPowerLabel"
        Me.InitPowerLabel.Size = New System.Drawing.Size(100, 20)
        Me.InitPowerLabel.TabIndex = 65
        Me.InitPowerLabel.Text = "Write Read Power"
        '
        'InventoryPowerLabel
        '
        Me.InventoryPowerLabel.Location = New System.Drawing.Point(80, 50)
        Me.InventoryPowerLabel.Name = "InventoryPowerLabel"
        Me.InventoryPowerLabel.Size = New System.Drawing.Size(100, 25)
        Me.InventoryPowerLabel.TabIndex = 66
        Me.InventoryPowerLabel.Text = "Lock Unlock Power"
        '
        'InitPowerBox
        '
        Me.InitPowerBox.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.InitPowerBox.Location = New System.Drawing.Point(10, 80)
        Me.InitPowerBox.Name = "InitPowerBox"
        Me.InitPowerBox.Size = New System.Drawing.Size(60, 40)
        Me.InitPowerBox.TabIndex = 67
        Me.InitPowerBox.Text = "30"
        '
        'frmConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = False
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.InventoryPowerLabel)
        Me.Controls.Add(Me.InitPowerBox)
        Me.Controls.Add(Me.InitPowerLabel)
        Me.Controls.Add(Me.InventoryPowerBox)
        Me.Controls.Add(Me.Antenna2Box)
        Me.Controls.Add(Me.Antenna1Box)
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = True
        Me.Name = "frmConfig"
        Me.Text = "Configuration"
        Me.ResumeLayout(False)

    End Sub
    Private MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents Antenna1Box As System.Windows.Forms.CheckBox
    Friend WithEvents Antenna2Box As System.Windows.Forms.CheckBox
    Friend WithEvents InventoryPowerBox As System.Windows.Forms.TextBox
    Friend WithEvents InitPowerLabel As System.Windows.Forms.Label
    Friend WithEvents InventoryPowerLabel As System.Windows.Forms.Label
    Friend WithEvents InitPowerBox As System.Windows.Forms.TextBox


End Class
End Namespace
