Namespace Galaxy_Track
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInventory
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
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.ConfigMenuItem = New System.Windows.Forms.MenuItem
        Me.StopMenuItem = New System.Windows.Forms.MenuItem
        Me.LocationLevel1Label = New System.Windows.Forms.Label
        Me.LocationLevel2Label = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.ReaderStatusLabel = New System.Windows.Forms.Label
        Me.CountLabel = New System.Windows.Forms.Label
        Me.TagListView = New System.Windows.Forms.ListView
        Me.ContainerIdColumn = New System.Windows.Forms.ColumnHeader
        Me.LocationLevel2Column = New System.Windows.Forms.ColumnHeader
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.ConfigMenuItem)
        Me.MainMenu1.MenuItems.Add(Me.StopMenuItem)
        '
        'ConfigMenuItem
        '
        Me.ConfigMenuItem.Text = "Setup"
        '
        'StopMenuItem
        '
        Me.StopMenuItem.Enabled = False
        Me.StopMenuItem.Text = "Stop"
        '
        'LocationLevel1Label
        '
        Me.LocationLevel1Label.Location = New System.Drawing.Point(101, 5)
        Me.LocationLevel1Label.Name = "lblLocationLvl1"
        Me.LocationLevel1Label.Size = New System.Drawing.Size(68, 14)
        Me.LocationLevel1Label.Text = "Location 1"
        '
        'LocationLevel2Label
        '
        Me.LocationLevel2Label.Location = New System.Drawing.Point(101, 27)
        Me.LocationLevel2Label.Name = "lblLocationLvl2"
        Me.LocationLevel2Label.Size = New System.Drawing.Size(83, 14)
        Me.LocationLevel2Label.Text = "Location 2"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(5, 5)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 14)
        Me.Label1.Text = "Current Location 1:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(5, 27)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(98, 14)
        Me.Label2.Text = "Current Location 2:"
        '
        'ReaderStatusLabel
        '
        Me.ReaderStatusLabel.BackColor = System.Drawing.Color.Red
        Me.ReaderStatusLabel.Location = New System.Drawing.Point(188, 49)
        Me.ReaderStatusLabel.Name = "lblReaderStatus"
        Me.ReaderStatusLabel.Size = New System.Drawing.Size(45, 19)
        '
        'CountLabel
        '
        Me.CountLabel.Location = New System.Drawing.Point(108, 49)
        Me.CountLabel.Name = "lblCount"
        Me.CountLabel.Size = New System.Drawing.Size(74, 14)
        Me.CountLabel.Text = "0"
        Me.CountLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TagListView
        '
        Me.TagListView.Columns.Add(Me.ContainerIdColumn)
        Me.TagListView.Columns.Add(Me.LocationLevel2Column)
        Me.TagListView.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TagListView.FullRowSelect = True
        Me.TagListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.TagListView.Location = New System.Drawing.Point(5, 95)
        Me.TagListView.Name = "lsvTagList"
        Me.TagListView.Size = New System.Drawing.Size(230, 125)
        Me.TagListView.TabIndex = 14
        Me.TagListView.View = System.Windows.Forms.View.Details
        '
        'ContainerIdColumn
        '
        Me.ContainerIdColumn.Text = "ContainerId"
        Me.ContainerIdColumn.Width = 173
        '
        'LocationLevel2Column
        '
        Me.LocationLevel2Column.Text = "Location"
        Me.LocationLevel2Column.Width = 53
        '
        'frmInventory
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = False
        Me.ClientSize = New System.Drawing.Size(240, 271)
        Me.Controls.Add(Me.TagListView)
        Me.Controls.Add(Me.CountLabel)
        Me.Controls.Add(Me.ReaderStatusLabel)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.LocationLevel2Label)
        Me.Controls.Add(Me.LocationLevel1Label)
        Me.KeyPreview = True
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Name = "frmInventory"
        Me.Text = "Galaxy Track"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LocationLevel1Label As System.Windows.Forms.Label
    Friend WithEvents LocationLevel2Label As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ReaderStatusLabel As System.Windows.Forms.Label
    Friend WithEvents CountLabel As System.Windows.Forms.Label
    Friend WithEvents StopMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents TagListView As System.Windows.Forms.ListView
    Friend WithEvents ContainerIdColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents ConfigMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents LocationLevel2Column As System.Windows.Forms.ColumnHeader
End Class
End Namespace
