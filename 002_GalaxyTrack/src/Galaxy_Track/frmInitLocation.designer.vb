Namespace Galaxy_Track
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInitLocation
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
    Private MainMenu1 As System.Windows.Forms.MainMenu

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmInitLocation))
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.InfoLabel = New System.Windows.Forms.Label
        Me.IconImages = New System.Windows.Forms.ImageList
        Me.WriteStatusBox = New System.Windows.Forms.TextBox
        Me.ReaderStatusLabel = New System.Windows.Forms.Label
        Me.LabelClearTimer = New System.Windows.Forms.Timer
        Me.LocationsCombo = New System.Windows.Forms.ComboBox
        Me.Level1Radio = New System.Windows.Forms.RadioButton
        Me.Level2Radio = New System.Windows.Forms.RadioButton
        Me.WriteTagButton = New System.Windows.Forms.Button
        Me.ConfigMenuItem = New System.Windows.Forms.MenuItem
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.ConfigMenuItem)
        '
        'InfoLabel
        '
        Me.InfoLabel.Location = New System.Drawing.Point(120, 16)
        Me.InfoLabel.Name = "Label2"
        Me.InfoLabel.Size = New System.Drawing.Size(72, 24)
        Me.InfoLabel.Text = "Writing Tag"
        '
        'IconImages
        '
        Me.IconImages.ImageSize = New System.Drawing.Size(20, 20)
        Me.IconImages.Images.Clear()
        Me.IconImages.Images.Add(CType(resources.GetObject("resource"), System.Drawing.Image))
        Me.IconImages.Images.Add(CType(resources.GetObject("resource1"), System.Drawing.Image))
        Me.IconImages.Images.Add(CType(resources.GetObject("resource2"), System.Drawing.Image))
        '
        'WriteStatusBox
        '
        Me.WriteStatusBox.Location = New System.Drawing.Point(204, 16)
        Me.WriteStatusBox.Name = "txtWriteStatus"
        Me.WriteStatusBox.ReadOnly = True
        Me.WriteStatusBox.Size = New System.Drawing.Size(32, 21)
        Me.WriteStatusBox.TabIndex = 8
        '
        'ReaderStatusLabel
        '
        Me.ReaderStatusLabel.Location = New System.Drawing.Point(8, 16)
        Me.ReaderStatusLabel.Name = "lblReaderStatus"
        Me.ReaderStatusLabel.Size = New System.Drawing.Size(120, 24)
        Me.ReaderStatusLabel.Text = ""
        '
        'LabelClearTimer
        '
        Me.LabelClearTimer.Interval = 2000
        '
        'LocationsCombo
        '
        Me.LocationsCombo.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        Me.LocationsCombo.Location = New System.Drawing.Point(12, 120)
        Me.LocationsCombo.Name = "cboLocations"
        Me.LocationsCombo.Size = New System.Drawing.Size(224, 22)
        Me.LocationsCombo.TabIndex = 11
        '
        'Level1Radio
        '
        Me.Level1Radio.Location = New System.Drawing.Point(12, 72)
        Me.Level1Radio.Name = "rdoLevel1Location"
        Me.Level1Radio.Size = New System.Drawing.Size(216, 16)
        Me.Level1Radio.TabIndex = 12
        Me.Level1Radio.TabStop = False
        Me.Level1Radio.Text = "Site Locations"
        '
        'Level2Radio
        '
        Me.Level2Radio.Location = New System.Drawing.Point(12, 88)
        Me.Level2Radio.Name = "rdoLevel2Location"
        Me.Level2Radio.Size = New System.Drawing.Size(216, 16)
        Me.Level2Radio.TabIndex = 13
        Me.Level2Radio.TabStop = False
        Me.Level2Radio.Text = "Truck / Van Locations"
        '
        'WriteTagButton
        '
        Me.WriteTagButton.Location = New System.Drawing.Point(112, 171)
        Me.WriteTagButton.Name = "btnWriteTag"
        Me.WriteTagButton.Size = New System.Drawing.Size(124, 20)
        Me.WriteTagButton.TabIndex = 14
        Me.WriteTagButton.Text = "Set Locations"
        '
        'ConfigMenuItem
        '
        Me.ConfigMenuItem.Text = "Change Serial #"
        '
        'frmInitLocation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(238, 204)
        Me.Font = New System.Drawing.Font("Tahoma", 8.0!) 'Mono draws no text in the 20-pixel Set Locations button at its default 8.25 pt.
        Me.Controls.Add(Me.WriteTagButton)
        Me.Controls.Add(Me.Level2Radio)
        Me.Controls.Add(Me.Level1Radio)
        Me.Controls.Add(Me.LocationsCombo)
        Me.Controls.Add(Me.ReaderStatusLabel)
        Me.Controls.Add(Me.WriteStatusBox)
        Me.Controls.Add(Me.InfoLabel)
        Me.KeyPreview = True
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = True
        Me.Name = "frmInitLocation"
        Me.Text = "Init Location"
        Me.ResumeLayout(True)

    End Sub
    Friend WithEvents InfoLabel As System.Windows.Forms.Label
    Friend WithEvents IconImages As System.Windows.Forms.ImageList
    Friend WithEvents WriteStatusBox As System.Windows.Forms.TextBox
    Friend WithEvents ReaderStatusLabel As System.Windows.Forms.Label
    Friend WithEvents LabelClearTimer As System.Windows.Forms.Timer
    Friend WithEvents LocationsCombo As System.Windows.Forms.ComboBox
    Friend WithEvents Level1Radio As System.Windows.Forms.RadioButton
    Friend WithEvents Level2Radio As System.Windows.Forms.RadioButton
    Friend WithEvents WriteTagButton As System.Windows.Forms.Button
    Friend WithEvents ConfigMenuItem As System.Windows.Forms.MenuItem
End Class
End Namespace
