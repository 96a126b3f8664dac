Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' A panel that paints a border with rounded corners inside its bounds.
''' </summary>
Public Class RoundedBorderPanel
    Inherits Panel

    Public Property BorderColor As Color = Color.Gray
    Public Property BorderThickness As Integer = 1
    Public Property CornerRadius As Integer = 0

    Public Sub New()
        Me.ResizeRedraw = True
        Me.DoubleBuffered = True
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The pen is centred on the path, so the rectangle is inset by half the thickness to keep
        ' the whole border inside the panel. An arc needs a diameter of at least one pixel.
        Dim inset As Integer = BorderThickness \ 2
        Dim bounds As New Rectangle(inset, inset, Me.Width - 1 - 2 * inset, Me.Height - 1 - 2 * inset)
        Dim diameter As Integer = Math.Max(1, CornerRadius * 2)
        Using outline As New GraphicsPath(), borderPen As New Pen(BorderColor, BorderThickness)
            outline.AddArc(bounds.Left, bounds.Top, diameter, diameter, 180, 90)
            outline.AddArc(bounds.Right - diameter, bounds.Top, diameter, diameter, 270, 90)
            outline.AddArc(bounds.Right - diameter, bounds.Bottom - diameter, diameter, diameter, 0, 90)
            outline.AddArc(bounds.Left, bounds.Bottom - diameter, diameter, diameter, 90, 90)
            outline.CloseFigure()
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            e.Graphics.DrawPath(borderPen, outline)
        End Using
    End Sub
End Class
