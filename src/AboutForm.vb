' Shows an about dialog that applies the app theme, shows the current version and displays a logo
' read from disk or drawn in code. The constructor runs the designer setup first, then theming,
' version text and logo loading. The OK button closes the form and is the accept button, so Enter
' also closes it. LoadLogo prefers the theme-matched image beside the executable and falls back to
' the dark file, then to BuildAboutLogo, which outlines its tile with RoundedRect.
Imports System.Drawing.Drawing2D

Partial Public Class AboutForm
    Inherits Form

    Public Sub New()
        InitializeComponent()
        UiTheme.ApplyToForm(Me)
        LabelVersion.Text = "Version " & UpdateService.GetCurrentVersion()
        LoadLogo()
        AddHandler BtnOk.Click, Sub(s, ev) Close()
        AcceptButton = BtnOk
    End Sub

    Private Sub LoadLogo()
        Try
            Dim logoPath As String = If(UiTheme.CurrentTheme = UiTheme.AppTheme.Dark,
                IO.Path.Combine(AppContext.BaseDirectory, "brand-right-dark.png"),
                IO.Path.Combine(AppContext.BaseDirectory, "brand-right-light.png"))
            ' A missing light image falls back to the dark file; under the dark theme this checks
            ' the same path again.
            If Not IO.File.Exists(logoPath) Then
                logoPath = IO.Path.Combine(AppContext.BaseDirectory, "brand-right-dark.png")
            End If

            If IO.File.Exists(logoPath) Then
                Using fs As IO.FileStream = IO.File.OpenRead(logoPath)
                    Using img As Drawing.Image = Drawing.Image.FromStream(fs)
                        ' Copying into a new Bitmap frees the image from the stream, so the file
                        ' handle can close while the PictureBox keeps a usable image.
                        PictureLogo.Image = New Drawing.Bitmap(img)
                    End Using
                End Using
            Else
                PictureLogo.Image = BuildAboutLogo(140)
            End If
        Catch
        End Try
    End Sub

    Private Shared Function BuildAboutLogo(size As Integer) As Image
        Dim bmp As New Bitmap(size, size, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
            g.Clear(Color.Transparent)

            ' With size 140, pad is max(6, 10) = 10, the tile is 120 by 120 and the radius is
            ' max(14, 24) = 24.
            Dim pad As Integer = Math.Max(6, CInt(size * 0.07F))
            Dim tileRect = New Rectangle(pad, pad, size - pad * 2, size - pad * 2)
            Dim radius As Integer = Math.Max(14, CInt(tileRect.Width * 0.2F))

            Using tilePath As GraphicsPath = RoundedRect(tileRect, radius)
                Using tileBrush As New SolidBrush(Color.FromArgb(10, 34, 84))
                    g.FillPath(tileBrush, tilePath)
                End Using
            End Using

            Using logoFont As New Font("Segoe UI Black", size * 0.44F, FontStyle.Bold, GraphicsUnit.Pixel)
                Dim logoText As String = "SB"
                Dim sz = g.MeasureString(logoText, logoFont)
                Dim x As Single = (size - sz.Width) / 2.0F
                ' The text is centred, then lifted by 3% of the size (4.2 px at 140).
                Dim y As Single = (size - sz.Height) / 2.0F - size * 0.03F
                Using textBrush As New SolidBrush(Color.White)
                    g.DrawString(logoText, logoFont, textBrush, x, y)
                End Using
            End Using

            Using accent As New SolidBrush(Color.FromArgb(40, 153, 255))
                Dim dot As Single = size * 0.28F
                Dim dotRect As New RectangleF(size * 0.62F, size * 0.62F, dot, dot)
                Using dotPath As New GraphicsPath()
                    ' The wedge sweeps clockwise from 0 to 90 degrees, filling the lower-right
                    ' quarter of a 39.2 px circle that starts at 86.8 px when size is 140.
                    dotPath.AddPie(dotRect.X, dotRect.Y, dotRect.Width, dotRect.Height, 0, 90)
                    g.FillPath(accent, dotPath)
                End Using
            End Using

        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Joins four quarter arcs of diameter 2 × radius clockwise from the top-left corner, with
    ''' AddArc bridging the straight edges between them. The radius should be at most half the
    ''' shorter side or the arcs overlap.
    ''' </summary>
    Private Shared Function RoundedRect(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim diameter As Integer = radius * 2
        Dim path As New GraphicsPath()
        path.AddArc(rect.X, rect.Y, diameter, diameter, 180, 90)
        path.AddArc(rect.Right - diameter, rect.Y, diameter, diameter, 270, 90)
        path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90)
        path.AddArc(rect.X, rect.Bottom - diameter, diameter, diameter, 90, 90)
        path.CloseFigure()
        Return path
    End Function
End Class
