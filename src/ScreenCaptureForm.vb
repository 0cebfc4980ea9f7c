' Lets the user drag a rectangle over a frozen picture of the primary screen and returns that area
' as a new bitmap. The constructor takes the snapshot before the form is shown, so the overlay
' never appears in it, and uses it as the background. A mouse press starts a drag, each move
' rebuilds the rectangle and repaints, and the release clips the rectangle and, if it is large
' enough, clones that area into CapturedImage and closes with OK. Esc closes with Cancel instead.
' The caller reads CapturedImage after an OK result; Dispose frees only the snapshot.
Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Full-screen selection overlay for capturing a screenshot region. Shows a dim
''' overlay and draws a live rubber-band selection rectangle with pixel dimensions
''' as the user clicks and drags.
''' On release the selected region is cropped out as CapturedImage.
''' </summary>
Public Class ScreenCaptureForm
    Inherits Form

    Private _startPoint As Point
    Private _selectionRect As Rectangle
    Private _dragging As Boolean
    ''' <summary>
    ''' Selection coordinates are used directly as pixel coordinates in this snapshot, so they line
    ''' up when the client area sits at the primary screen's origin.
    ''' </summary>
    Private _screenBitmap As Bitmap

    Public Property CapturedImage As Bitmap

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        WindowState = FormWindowState.Maximized
        TopMost = True
        ShowInTaskbar = False
        ' Every mouse move invalidates the whole form, and double buffering keeps those repaints
        ' from flickering.
        DoubleBuffered = True
        Cursor = Cursors.Cross
        ' The dimming is painted in OnPaint rather than done through form opacity, so the form
        ' stays fully opaque.
        Opacity = 1.0

        CaptureScreen()
    End Sub

    ''' <summary>
    ''' Snapshots the primary screen into a bitmap used as both the background image
    ''' and the source for the crop.
    ''' </summary>
    Private Sub CaptureScreen()
        Dim bounds As Rectangle = Screen.PrimaryScreen.Bounds
        _screenBitmap = New Bitmap(bounds.Width, bounds.Height, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(_screenBitmap)
            g.CopyFromScreen(bounds.Location, Point.Empty, bounds.Size)
        End Using
        BackgroundImage = _screenBitmap
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            _startPoint = e.Location
            _dragging = True
            ' A zero-size rectangle means nothing is drawn until the mouse moves.
            _selectionRect = New Rectangle(e.Location, Size.Empty)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _dragging Then
            ' The rectangle is normalized so that a drag in any direction gives a positive size:
            ' from (100, 80) to (40, 120) gives x 40, y 80, width 60 and height 40.
            Dim x As Integer = Math.Min(_startPoint.X, e.X)
            Dim y As Integer = Math.Min(_startPoint.Y, e.Y)
            Dim w As Integer = Math.Abs(e.X - _startPoint.X)
            Dim h As Integer = Math.Abs(e.Y - _startPoint.Y)
            _selectionRect = New Rectangle(x, y, w, h)
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If _dragging Then
            _dragging = False
            ' A drag past the form's edge is clipped to the snapshot, which Clone needs.
            _selectionRect.Intersect(New Rectangle(Point.Empty, _screenBitmap.Size))
            ' A box of 5 pixels or less on either side is ignored and the form stays open for
            ' another drag; 6 x 6 is the smallest size accepted.
            If _selectionRect.Width > 5 AndAlso _selectionRect.Height > 5 Then
                ' Clone copies the area into a new bitmap with the snapshot's 32-bit ARGB format.
                CapturedImage = _screenBitmap.Clone(_selectionRect, _screenBitmap.PixelFormat)
                DialogResult = DialogResult.OK
                Close()
            End If
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' Dim the whole screen semi-transparently.
        Using overlay As New SolidBrush(Color.FromArgb(80, 0, 0, 0))
            e.Graphics.FillRectangle(overlay, ClientRectangle)
        End Using

        ' Draw the selection rectangle: clear background, border, and pixel dimensions.
        If _selectionRect.Width > 0 AndAlso _selectionRect.Height > 0 Then
            If _screenBitmap IsNot Nothing Then
                ' Using the same rectangle as source and target repaints the snapshot over the dim
                ' layer, so the selected area shows at full brightness.
                e.Graphics.DrawImage(_screenBitmap, _selectionRect, _selectionRect, GraphicsUnit.Pixel)
            End If

            Using borderPen As New Pen(Color.FromArgb(0, 174, 255), 2)
                e.Graphics.DrawRectangle(borderPen, _selectionRect)
            End Using

            Dim dimText As String = $"{_selectionRect.Width} x {_selectionRect.Height}"
            Using dimFont As New Font("Segoe UI", 10)
                Using dimBg As New SolidBrush(Color.FromArgb(180, 0, 0, 0))
                    Using dimFg As New SolidBrush(Color.White)
                        Dim sz As SizeF = e.Graphics.MeasureString(dimText, dimFont)
                        ' The size label sits 4 pixels above the box and moves below it when it
                        ' would go off the top. With Y at 10 and a 19-pixel-high text, 10 - 19 - 4
                        ' = -13, so the label goes to Bottom + 4.
                        Dim pt As New PointF(_selectionRect.X, _selectionRect.Y - sz.Height - 4)
                        If pt.Y < 0 Then
                            pt.Y = _selectionRect.Bottom + 4
                        End If
                        e.Graphics.FillRectangle(dimBg, pt.X, pt.Y, sz.Width + 4, sz.Height + 2)
                        e.Graphics.DrawString(dimText, dimFont, dimFg, pt.X + 2, pt.Y + 1)
                    End Using
                End Using
            End Using
        End If

        ' Instruction text.
        Dim hint As String = "Drag a box around the player level number. Press ESC to cancel."
        Using hintFont As New Font("Segoe UI", 12, FontStyle.Bold)
            Using bgBrush As New SolidBrush(Color.FromArgb(200, 0, 0, 0))
                Using fgBrush As New SolidBrush(Color.White)
                    Dim textSize As SizeF = e.Graphics.MeasureString(hint, hintFont)
                    ' The hint is centered horizontally; its backing box extends 8 pixels past the
                    ' text on each side and 5 pixels above and below it.
                    Dim x As Single = (ClientSize.Width - textSize.Width) / 2
                    e.Graphics.FillRectangle(bgBrush, x - 8, 18, textSize.Width + 16, textSize.Height + 10)
                    e.Graphics.DrawString(hint, hintFont, fgBrush, x, 23)
                End Using
            End Using
        End Using
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' No child controls are added, so key presses reach the form itself.
        If e.KeyCode = Keys.Escape Then
            DialogResult = DialogResult.Cancel
            Close()
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _screenBitmap IsNot Nothing Then
            _screenBitmap.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
