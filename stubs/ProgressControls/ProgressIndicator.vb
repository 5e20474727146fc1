' Stand-in for the ProgressControls library's ProgressIndicator (not served by any package registry here):
' a busy indicator that draws a ring of circles in CircleColor and, between Start and Stop, turns the
' brightest circle round the ring; a Percentage above 0 is written in its middle.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace ProgressControls
    Public Class ProgressIndicator
        Inherits Control

        Private Const CircleCount As Integer = 8
        Private ReadOnly Animation As New Timer With {.Interval = 100}
        Private Lead As Integer

        Public Property CircleColor As Color = Color.DarkGray
        Public Property Percentage As Single

        Public Sub New()
            SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            AddHandler Animation.Tick, Sub()
                                           Lead = (Lead + 1) Mod CircleCount
                                           Invalidate()
                                       End Sub
        End Sub

        Public Sub Start()
            Animation.Start()
        End Sub

        Public Sub [Stop]()
            Animation.Stop()
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            Dim size As Single = Math.Min(Width, Height)
            Dim radius As Single = size / 10
            Dim ring As Single = size / 2 - radius
            For i As Integer = 0 To CircleCount - 1
                ' The lead circle is opaque and the ones behind it fade; a stopped ring is evenly faint.
                Dim alpha As Integer = If(Animation.Enabled, 255 * (CircleCount - (Lead - i + CircleCount) Mod CircleCount) \ CircleCount, 64)
                Dim angle As Double = 2 * Math.PI * i / CircleCount
                Using brush As New SolidBrush(Color.FromArgb(alpha, CircleColor))
                    e.Graphics.FillEllipse(brush, CSng(Width / 2 + ring * Math.Cos(angle) - radius), CSng(Height / 2 + ring * Math.Sin(angle) - radius), 2 * radius, 2 * radius)
                End Using
            Next
            If Percentage > 0 Then
                TextRenderer.DrawText(e.Graphics, Percentage.ToString("0") & "%", Font, ClientRectangle, ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            End If
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Animation.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
