' A Label that paints its text rotated to read bottom to top. Changing Text or Font re-measures
' the text into textSize, which OnPaint uses to place the rotated text.
Imports System.Drawing
Imports System.Windows.Forms

Public Class VerticalLabel
    Inherits Label
    Private textSize As Size
    Public Sub New()
        Me.AutoSize = False
    End Sub

    Private Sub SetTextSize(ByVal value As String)
        textSize = TextRenderer.MeasureText(value, Me.Font)
        ' The text runs vertically, so the control's width must fit the font's line height; Height
        ' is left unchanged.
        Me.Width = textSize.Height
    End Sub

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = value
            SetTextSize(value)
        End Set
    End Property

    Public Overrides Property Font() As Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal value As Font)
            MyBase.Font = value
            SetTextSize(MyBase.Text)
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim br As New SolidBrush(Me.ForeColor)
        e.Graphics.RotateTransform(-90)
        ' After rotating -90 degrees, drawing point (x, y) lands at device (y, -x), so starting at
        ' -textSize.Width puts the text from y = width up to y = 0, e.g. width 80 spans 80 to 0.
        e.Graphics.DrawString(Me.Text, Me.Font, br, -textSize.Width, 0)
        br.Dispose()
    End Sub
End Class
