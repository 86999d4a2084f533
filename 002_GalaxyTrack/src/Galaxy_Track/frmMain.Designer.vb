Namespace Galaxy_Track
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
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
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.BtnInitContainer = New System.Windows.Forms.Button
        Me.BtnInitLocation = New System.Windows.Forms.Button
        Me.BtnInventory = New System.Windows.Forms.Button
        Me.BtnLocate = New System.Windows.Forms.Button
        Me.BtnInvTrl = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'BtnInitContainer
        '
        Me.BtnInitContainer.Location = New System.Drawing.Point(4, 4)
        Me.BtnInitContainer.Name = "btnInitContainerTag"
        Me.BtnInitContainer.Size = New System.Drawing.Size(232, 20)
        Me.BtnInitContainer.TabIndex = 12
        Me.BtnInitContainer.Text = "1. Initialize Container Tag"
        '
        'BtnInitLocation
        '
        Me.BtnInitLocation.Location = New System.Drawing.Point(4, 28)
        Me.BtnInitLocation.Name = "btnInitLocationTag"
        Me.BtnInitLocation.Size = New System.Drawing.Size(232, 20)
        Me.BtnInitLocation.TabIndex = 13
        Me.BtnInitLocation.Text = "2. Initialize Location Tag"
        '
        'BtnInventory
        '
        Me.BtnInventory.Location = New System.Drawing.Point(4, 52)
        Me.BtnInventory.Name = "btnInventory"
        Me.BtnInventory.Size = New System.Drawing.Size(232, 20)
        Me.BtnInventory.TabIndex = 14
        Me.BtnInventory.Text = "3. Conduct Inventory"
        '
        'BtnLocate
        '
        Me.BtnLocate.Location = New System.Drawing.Point(4, 76)
        Me.BtnLocate.Name = "btnLocate"
        Me.BtnLocate.Size = New System.Drawing.Size(232, 20)
        Me.BtnLocate.TabIndex = 15
        Me.BtnLocate.Text = "Quick Locate"
        '
        'BtnInvTrl
        '
        Me.BtnInvTrl.Location = New System.Drawing.Point(4, 100)
        Me.BtnInvTrl.Name = "btnInvTrl"
        Me.BtnInvTrl.Size = New System.Drawing.Size(232, 20)
        Me.BtnInvTrl.TabIndex = 19
        Me.BtnInvTrl.Text = "Inventory Trailer (Dock Door Test)"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Font = New System.Drawing.Font("Tahoma", 8.0!) 'Mono draws no text in the 20-pixel buttons at its default 8.25 pt.
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.Controls.Add(Me.BtnInvTrl)
        Me.Controls.Add(Me.BtnLocate)
        Me.Controls.Add(Me.BtnInventory)
        Me.Controls.Add(Me.BtnInitLocation)
        Me.Controls.Add(Me.BtnInitContainer)
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.Text = "GalaxyTrack (v1.2.4)"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BtnInitContainer As System.Windows.Forms.Button
    Friend WithEvents BtnInitLocation As System.Windows.Forms.Button
    Friend WithEvents BtnInventory As System.Windows.Forms.Button
    Friend WithEvents BtnLocate As System.Windows.Forms.Button
    Friend WithEvents BtnInvTrl As System.Windows.Forms.Button
End Class
End Namespace
