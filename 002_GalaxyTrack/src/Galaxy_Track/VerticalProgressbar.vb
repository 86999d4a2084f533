Namespace Galaxy_Track

''' <summary>
''' frmLocate's signal bar: Value, from 0 to 100, is drawn as a bar rising from the bottom.
''' Values outside that range are drawn as empty or full.
''' </summary>
Public Class VerticalProgressbar
    Inherits System.Windows.Forms.Control

    Private Const MaxValue As Integer = 100

    Private mValue As Integer = 0

    Public Sub New()
        MyBase.New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Me.BackColor = Color.White
        Me.ForeColor = Color.LimeGreen
    End Sub

    Public Property Value() As Integer
        Get
            Return mValue
        End Get
        Set(ByVal value As Integer)
            mValue = value
            Me.Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim shown As Integer = Math.Max(0, Math.Min(MaxValue, mValue))
        Dim barHeight As Integer = Me.ClientSize.Height * shown \ MaxValue
        e.Graphics.Clear(Me.BackColor)
        Using brush As New SolidBrush(Me.ForeColor)
            e.Graphics.FillRectangle(brush, 0, Me.ClientSize.Height - barHeight, Me.ClientSize.Width, barHeight)
        End Using
        e.Graphics.DrawRectangle(Pens.Black, 0, 0, Me.ClientSize.Width - 1, Me.ClientSize.Height - 1)
    End Sub

End Class

End Namespace
