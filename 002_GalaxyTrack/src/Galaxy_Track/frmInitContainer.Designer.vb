Namespace Galaxy_Track
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInitContainer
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmInitContainer))
        Me.MainMenu1 = New System.Windows.Forms.MainMenu()
        Me._mnuConfig = New System.Windows.Forms.MenuItem()
        Me.Label2 = New System.Windows.Forms.Label()
        Me._picScanBarcode = New System.Windows.Forms.PictureBox()
        Me.ImageList1 = New System.Windows.Forms.ImageList()
        Me._picWriteRFIDTag = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me._txtBarcodeValue = New System.Windows.Forms.TextBox()
        Me._txtWriteStatus = New System.Windows.Forms.TextBox()
        Me._lblReaderStatus = New System.Windows.Forms.Label()
        Me._picRescanBarcode = New System.Windows.Forms.PictureBox()
        Me._tmrLabelClear = New System.Windows.Forms.Timer()
        Me._btnWriteTag = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me._mnuConfig)
        '
        '_mnuConfig
        '
        Me._mnuConfig.Text = "Configuration"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(4, 4)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(108, 24)
        Me.Label2.Text = "END1OF2AT"
        '
        '_picScanBarcode
        '
        Me._picScanBarcode.Location = New System.Drawing.Point(4, 31)
        Me._picScanBarcode.Name = "picScanBarcode"
        Me._picScanBarcode.Size = New System.Drawing.Size(24, 24)
        '
        'ImageList1
        '
        Me.ImageList1.ImageSize = New System.Drawing.Size(24, 24)
        Me.ImageList1.Images.Clear()
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource1"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource2"), System.Drawing.Image))
        '
        '_picWriteRFIDTag
        '
        Me._picWriteRFIDTag.Location = New System.Drawing.Point(4, 61)
        Me._picWriteRFIDTag.Name = "picWriteRFIDTag"
        Me._picWriteRFIDTag.Size = New System.Drawing.Size(24, 24)
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(4, 119)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(145, 24)
        Me.Label1.Text = "Barcode Value:"
        '
        '_txtBarcodeValue
        '
        Me._txtBarcodeValue.Location = New System.Drawing.Point(4, 146)
        Me._txtBarcodeValue.MaxLength = 12
        Me._txtBarcodeValue.Name = "txtBarcodeValue"
        Me._txtBarcodeValue.Size = New System.Drawing.Size(212, 25)
        Me._txtBarcodeValue.TabIndex = 1
        '
        '_txtWriteStatus
        '
        Me._txtWriteStatus.Location = New System.Drawing.Point(4, 176)
        Me._txtWriteStatus.Name = "txtWriteStatus"
        Me._txtWriteStatus.ReadOnly = True
        Me._txtWriteStatus.Size = New System.Drawing.Size(212, 25)
        Me._txtWriteStatus.TabIndex = 3
        '
        '_lblReaderStatus
        '
        Me._lblReaderStatus.Location = New System.Drawing.Point(3, 205)
        Me._lblReaderStatus.Name = "lblReaderStatus"
        Me._lblReaderStatus.Size = New System.Drawing.Size(213, 24)
        Me._lblReaderStatus.Text = "Not Connected"
        '
        '_picRescanBarcode
        '
        Me._picRescanBarcode.Location = New System.Drawing.Point(191, 61)
        Me._picRescanBarcode.Name = "picRescanBarcode"
        Me._picRescanBarcode.Size = New System.Drawing.Size(24, 24)
        '
        '_tmrLabelClear
        '
        Me._tmrLabelClear.Interval = 250
        '
        '_btnWriteTag
        '
        Me._btnWriteTag.Enabled = False
        Me._btnWriteTag.Location = New System.Drawing.Point(155, 89)
        Me._btnWriteTag.Name = "btnWriteTag"
        Me._btnWriteTag.Size = New System.Drawing.Size(61, 24)
        Me._btnWriteTag.TabIndex = 7
        Me._btnWriteTag.Text = "Start"
        '
        'frmInitContainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(219, 233)
        Me.Controls.Add(Me._btnWriteTag)
        Me.Controls.Add(Me._picRescanBarcode)
        Me.Controls.Add(Me._lblReaderStatus)
        Me.Controls.Add(Me._txtWriteStatus)
        Me.Controls.Add(Me._txtBarcodeValue)
        Me.Controls.Add(Me._picWriteRFIDTag)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me._picScanBarcode)
        Me.Controls.Add(Me.Label2)
        Me.KeyPreview = True
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = True
        Me.Name = "frmInitContainer"
        Me.Text = "Tag Galaxee"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents _picScanBarcode As System.Windows.Forms.PictureBox
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents _picWriteRFIDTag As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents _txtBarcodeValue As System.Windows.Forms.TextBox
    Friend WithEvents _txtWriteStatus As System.Windows.Forms.TextBox
    Friend WithEvents _lblReaderStatus As System.Windows.Forms.Label
    Friend WithEvents _picRescanBarcode As System.Windows.Forms.PictureBox
    Friend WithEvents _tmrLabelClear As System.Windows.Forms.Timer
    Friend WithEvents _btnWriteTag As System.Windows.Forms.Button
    Friend WithEvents _mnuConfig As System.Windows.Forms.MenuItem
End Class
End Namespace
