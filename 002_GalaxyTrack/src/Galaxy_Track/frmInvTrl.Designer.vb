Namespace Galaxy_Track
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInvTrl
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
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me._mnuConfig = New System.Windows.Forms.MenuItem
        Me._mnuStop = New System.Windows.Forms.MenuItem
        Me._lblReaderStatus = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me._txtTrailerNbr = New System.Windows.Forms.TextBox
        Me._txtShipmentNbr = New System.Windows.Forms.TextBox
        Me._lsvTagList = New System.Windows.Forms.ListView
        Me._colContainerId = New System.Windows.Forms.ColumnHeader
        Me._colLocLevel2 = New System.Windows.Forms.ColumnHeader
        Me._lblCount = New System.Windows.Forms.Label
        Me._dtpDate = New System.Windows.Forms.DateTimePicker
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me._mnuConfig)
        Me.MainMenu1.MenuItems.Add(Me._mnuStop)
        '
        'mnuConfig
        '
        Me._mnuConfig.Text = "Config"
        '
        'mnuStop
        '
        Me._mnuStop.Text = "Stop"
        '
        'lblReaderStatus
        '
        Me._lblReaderStatus.BackColor = System.Drawing.Color.Red
        Me._lblReaderStatus.Location = New System.Drawing.Point(178, 5)
        Me._lblReaderStatus.Name = "lblReaderStatus"
        Me._lblReaderStatus.Size = New System.Drawing.Size(58, 18)
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(4, 80)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 18)
        Me.Label1.Text = "Trailer Number"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(4, 101)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(85, 18)
        Me.Label2.Text = "Shipment Number"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(4, 122)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(42, 18)
        Me.Label3.Text = "Date"
        '
        'txtTrailerNbr
        '
        Me._txtTrailerNbr.Location = New System.Drawing.Point(95, 76)
        Me._txtTrailerNbr.Name = "txtTrailerNbr"
        Me._txtTrailerNbr.Size = New System.Drawing.Size(140, 23)
        Me._txtTrailerNbr.TabIndex = 4
        '
        'txtShipmentNbr
        '
        Me._txtShipmentNbr.Location = New System.Drawing.Point(95, 97)
        Me._txtShipmentNbr.Name = "txtShipmentNbr"
        Me._txtShipmentNbr.Size = New System.Drawing.Size(140, 23)
        Me._txtShipmentNbr.TabIndex = 5
        '
        'lsvTagList
        '
        Me._lsvTagList.Columns.Add(Me._colContainerId)
        Me._lsvTagList.Columns.Add(Me._colLocLevel2)
        Me._lsvTagList.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me._lsvTagList.FullRowSelect = True
        Me._lsvTagList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me._lsvTagList.Location = New System.Drawing.Point(0, 145)
        Me._lsvTagList.Name = "lsvTagList"
        Me._lsvTagList.Size = New System.Drawing.Size(240, 131)
        Me._lsvTagList.TabIndex = 8
        Me._lsvTagList.View = System.Windows.Forms.View.Details
        '
        'colContainerId
        '
        Me._colContainerId.Text = "Container ID"
        Me._colContainerId.Width = 132
        '
        'colLocLevel2
        '
        Me._colLocLevel2.Text = "Loc Lvl2"
        Me._colLocLevel2.Width = 22
        '
        'lblCount
        '
        Me._lblCount.Location = New System.Drawing.Point(8, 123)
        Me._lblCount.Name = "lblCount"
        Me._lblCount.Size = New System.Drawing.Size(228, 18)
        Me._lblCount.Text = "XX"
        Me._lblCount.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'dtpDate
        '
        Me._dtpDate.Location = New System.Drawing.Point(95, 118)
        Me._dtpDate.Name = "dtpDate"
        Me._dtpDate.Size = New System.Drawing.Size(140, 23)
        Me._dtpDate.TabIndex = 13
        '
        'frmInvTrl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me._dtpDate)
        Me.Controls.Add(Me._lblCount)
        Me.Controls.Add(Me._lsvTagList)
        Me.Controls.Add(Me._txtShipmentNbr)
        Me.Controls.Add(Me._txtTrailerNbr)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me._lblReaderStatus)
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Name = "frmInvTrl"
        Me.Text = "Trailer Inventory"
        Me.ResumeLayout(False)

    End Sub
    Private MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents _lblReaderStatus As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents _txtTrailerNbr As System.Windows.Forms.TextBox
    Friend WithEvents _txtShipmentNbr As System.Windows.Forms.TextBox
    Friend WithEvents _lsvTagList As System.Windows.Forms.ListView
    Friend WithEvents _colContainerId As System.Windows.Forms.ColumnHeader
    Friend WithEvents _colLocLevel2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents _lblCount As System.Windows.Forms.Label
    Friend WithEvents _mnuConfig As System.Windows.Forms.MenuItem
    Friend WithEvents _mnuStop As System.Windows.Forms.MenuItem
    Friend WithEvents _dtpDate As System.Windows.Forms.DateTimePicker
End Class
End Namespace
