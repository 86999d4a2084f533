Namespace Galaxy_Track
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLocate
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
        Me.LocateButton = New System.Windows.Forms.Button()
        Me.ContainerIdBox = New System.Windows.Forms.TextBox()
        Me.PromptLabel = New System.Windows.Forms.Label()
        Me.SignalBar = New VerticalProgressbar()
        Me.TagTimeoutTimer = New System.Windows.Forms.Timer()
        Me.SuspendLayout()
        '
        'LocateButton
        '
        Me.LocateButton.Location = New System.Drawing.Point(168, 56)
        Me.LocateButton.Name = "btnLocate"
        Me.LocateButton.Size = New System.Drawing.Size(72, 20)
        Me.LocateButton.TabIndex = 1
        Me.LocateButton.Text = "Locate"
        '
        'ContainerIdBox
        '
        Me.ContainerIdBox.Location = New System.Drawing.Point(104, 8)
        Me.ContainerIdBox.MaxLength = 8
        Me.ContainerIdBox.Name = "txtContainerId"
        Me.ContainerIdBox.Size = New System.Drawing.Size(136, 21)
        Me.ContainerIdBox.TabIndex = 2
        '
        'PromptLabel
        '
        Me.PromptLabel.Location = New System.Drawing.Point(16, 8)
        Me.PromptLabel.Name = "Label1"
        Me.PromptLabel.Size = New System.Drawing.Size(80, 20)
        Me.PromptLabel.Text = "Container ID"
        '
        'SignalBar
        '
        Me.SignalBar.Location = New System.Drawing.Point(104, 128)
        Me.SignalBar.Name = "VerticalProgressbar1"
        Me.SignalBar.Size = New System.Drawing.Size(136, 160)
        Me.SignalBar.TabIndex = 4
        '
        'TagTimeoutTimer
        '
        Me.TagTimeoutTimer.Interval = 1250
        '
        'frmLocate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Font = New System.Drawing.Font("Tahoma", 8.0!) 'Mono draws no text in the 20-pixel Locate button at its default 8.25 pt.
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(352, 375)
        Me.Controls.Add(Me.SignalBar)
        Me.Controls.Add(Me.PromptLabel)
        Me.Controls.Add(Me.ContainerIdBox)
        Me.Controls.Add(Me.LocateButton)
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Name = "frmLocate"
        Me.Text = "Locate Container"
        Me.ResumeLayout(False)

    End Sub
    Private MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents LocateButton As System.Windows.Forms.Button
    Friend WithEvents ContainerIdBox As System.Windows.Forms.TextBox
    Friend WithEvents PromptLabel As System.Windows.Forms.Label
    Friend WithEvents SignalBar As VerticalProgressbar
    Friend WithEvents TagTimeoutTimer As System.Windows.Forms.Timer

End Class
End Namespace
