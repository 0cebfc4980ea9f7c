' Draws the panel as a filled, bordered rounded rectangle. OnPaint builds the outline from four
' corner arcs, fills it with BackColor, then strokes it with BorderColor at BorderThickness.
' Double buffering is turned on to cut flicker on repaint.
Option Explicit On
Option Strict On

Imports System.Drawing.Drawing2D

Public Class ModernPanel
    Inherits Panel

    Public Property CornerRadius As Integer = 10
    Public Property BorderColor As Color = Color.FromArgb(216, 221, 230)
    Public Property BorderThickness As Integer = 1

    Public Sub New()
        DoubleBuffered = True
        BackColor = Color.White
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        ' Width and Height are each reduced by one so the stroke stays inside the client area, and
        ' both are clamped to at least 1. The radius is clamped to at least 2, so a CornerRadius
        ' of 0 still gives slightly rounded corners.
        Using path = BuildRoundedPath(New Rectangle(0, 0, Math.Max(1, Width - 1), Math.Max(1, Height - 1)), Math.Max(2, CornerRadius))
            Using br As New SolidBrush(BackColor)
                e.Graphics.FillPath(br, path)
            End Using

            Using borderPen As New Pen(BorderColor, BorderThickness)
                e.Graphics.DrawPath(borderPen, path)
            End Using
        End Using
    End Sub

    Private Shared Function BuildRoundedPath(rect As Rectangle, radius As Integer) As GraphicsPath
        ' Each arc fills a square of side d, twice the radius, and the corners are added clockwise
        ' from the top-left, starting at 180 degrees.
        Dim d = radius * 2
        Dim path As New GraphicsPath()
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function
End Class
