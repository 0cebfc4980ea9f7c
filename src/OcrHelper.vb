' Prepares a bitmap for Windows OCR and checks the recognized text for a number of one to four
' digits. RecognizeWithPreprocess enlarges the source four times, then tries a fixed series of
' filtered copies through TryOcrVariant: high contrast, two thresholds at 128, then an inverted
' threshold at 80. TryOcrVariant keeps the OCR text only if ExtractLevel finds a number in it, and
' the first copy that passes returns its full OCR text rather than just the number. If none
' passes, the unfiltered enlarged image and then the original are read without that check. Each
' filter returns a new 32bpp bitmap that its caller must dispose.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports Windows.Globalization
Imports Windows.Graphics.Imaging
Imports Windows.Media.Ocr
Imports Windows.Storage.Streams

Public Class OcrHelper

    Public Shared Function UpscaleBitmap(src As Bitmap, scale As Integer) As Bitmap
        ' Both sides are multiplied, so a scale of 4 turns a 100x30 image into 400x120, sixteen
        ' times the pixels.
        Dim w = src.Width * scale, h = src.Height * scale
        Dim dst As New Bitmap(w, h, PixelFormat.Format32bppArgb)
        Using g = Graphics.FromImage(dst)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.SmoothingMode = SmoothingMode.HighQuality
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.DrawImage(src, 0, 0, w, h)
        End Using
        Return dst
    End Function

    Public Shared Function ToGrayscale(src As Bitmap) As Bitmap
        Dim w = src.Width, h = src.Height
        Dim dst As New Bitmap(w, h, PixelFormat.Format32bppArgb)
        Dim srcData = src.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Dim dstData = dst.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        ' Both bitmaps are locked as 32bpp ARGB, so each row is w*4 bytes and one flat copy covers
        ' the whole image.
        Dim len = w * h * 4
        Dim raw(len - 1) As Byte, out(len - 1) As Byte
        Marshal.Copy(srcData.Scan0, raw, 0, len)
        For i = 0 To len - 1 Step 4
            ' Memory order is blue, green, red, alpha, so raw(i+2) is red. The weights sum to 1,
            ' so the result never exceeds 255; pure red (255,0,0) gives 76.2, which CByte rounds
            ' to 76.
            Dim gray As Byte = CByte(0.299 * raw(i + 2) + 0.587 * raw(i + 1) + 0.114 * raw(i))
            out(i) = gray : out(i + 1) = gray : out(i + 2) = gray : out(i + 3) = 255
        Next
        Marshal.Copy(out, 0, dstData.Scan0, len)
        src.UnlockBits(srcData) : dst.UnlockBits(dstData)
        Return dst
    End Function

    Public Shared Function ApplyThreshold(src As Bitmap, thresh As Integer, invert As Boolean) As Bitmap
        Dim w = src.Width, h = src.Height
        Dim dst As New Bitmap(w, h, PixelFormat.Format32bppArgb)
        Dim srcData = src.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Dim dstData = dst.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        Dim len = w * h * 4, raw(len - 1) As Byte, out(len - 1) As Byte
        Marshal.Copy(srcData.Scan0, raw, 0, len)
        For i = 0 To len - 1 Step 4
            ' Only the blue byte is read, which equals every channel after ToGrayscale. With
            ' invert, pixels darker than thresh become white, so dark text turns white on black. A
            ' value exactly equal to thresh becomes black in both modes.
            Dim g As Byte = If(invert, (If(raw(i) < thresh, 255, 0)), (If(raw(i) > thresh, 255, 0)))
            out(i) = g : out(i + 1) = g : out(i + 2) = g : out(i + 3) = 255
        Next
        Marshal.Copy(out, 0, dstData.Scan0, len)
        src.UnlockBits(srcData) : dst.UnlockBits(dstData)
        Return dst
    End Function

    Public Shared Function HighContrast(src As Bitmap) As Bitmap
        Dim w = src.Width, h = src.Height
        Dim dst As New Bitmap(w, h, PixelFormat.Format32bppArgb)
        Dim srcData = src.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Dim dstData = dst.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        Dim len = w * h * 4, raw(len - 1) As Byte, out(len - 1) As Byte
        Marshal.Copy(srcData.Scan0, raw, 0, len)
        For i = 0 To len - 1 Step 4
            For c = 0 To 2
                Dim v = CInt(raw(i + c))
                ' Contrast is tripled around mid-gray. A value of 100 becomes 45, anything up to
                ' 85 becomes 0, and anything from 170 up, such as 200 (which computes to 345), is
                ' clamped to 255.
                v = CInt(((v / 255.0 - 0.5) * 3.0 + 0.5) * 255)
                out(i + c) = CByte(Math.Max(0, Math.Min(255, v)))
            Next
            out(i + 3) = 255
        Next
        Marshal.Copy(out, 0, dstData.Scan0, len)
        src.UnlockBits(srcData) : dst.UnlockBits(dstData)
        Return dst
    End Function

    ' Extract level from OCR text; treat a bare number (e.g. "239") as valid.
    Public Shared Function ExtractLevel(ocrText As String) As String
        If String.IsNullOrWhiteSpace(ocrText) Then Return String.Empty

        Dim t = ocrText.Trim()
        ' The checks run in order: a bare number first, then a labeled one, then any standalone
        ' run of digits. For "HP 50 Level 12", the labeled check returns 12 rather than 50.
        Dim mBare = Regex.Match(t, "^\d{1,4}$")
        If mBare.Success Then Return mBare.Value

        Dim mLabeled = Regex.Match(t, "(?:level|lvl|rank|prestige)\s*:?\s*(\d{1,4})", RegexOptions.IgnoreCase)
        If mLabeled.Success Then Return mLabeled.Groups(1).Value

        Dim mNumber = Regex.Match(t, "\b(\d{1,4})\b")
        If mNumber.Success Then Return mNumber.Groups(1).Value
        Return String.Empty
    End Function

    Public Shared Async Function RecognizeTextFromBitmap(bmp As Bitmap) As Task(Of String)
        ' The user's profile languages are tried first, then en-US; if neither gives an engine, an
        ' empty string is returned.
        Dim engine = OcrEngine.TryCreateFromUserProfileLanguages()
        If engine Is Nothing Then
            engine = OcrEngine.TryCreateFromLanguage(New Language("en-US"))
        End If
        If engine Is Nothing Then Return String.Empty

        ' The bitmap is encoded as PNG and copied into a WinRT stream, because BitmapDecoder reads
        ' from a random-access stream, not a .NET stream.
        Using ms As New System.IO.MemoryStream(), raStream As New InMemoryRandomAccessStream(), writer As New DataWriter(raStream.GetOutputStreamAt(0))
            bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            ms.Position = 0

            writer.WriteBytes(ms.ToArray())
            Await writer.StoreAsync()
            Await writer.FlushAsync()
            ' Writing leaves the position at the end, so without rewinding the decoder would find
            ' no data.
            raStream.Seek(0)

            Dim decoder = Await BitmapDecoder.CreateAsync(raStream)
            Dim sf = Await decoder.GetSoftwareBitmapAsync()
            Dim result = Await engine.RecognizeAsync(sf)
            Return If(result?.Text, String.Empty)
        End Using
    End Function

    ' Try OCR + extract on given bitmap variant
    Private Shared Async Function TryOcrVariant(bmp As Bitmap) As Task(Of String)
        Try
            Dim ocrText = Await RecognizeTextFromBitmap(bmp)
            ' Returns Nothing both when no number is found and when OCR throws, so the caller
            ' simply moves on to the next filtered copy.
            If String.IsNullOrEmpty(ExtractLevel(ocrText)) Then Return Nothing
            Return ocrText
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ' Full pipeline with fallbacks
    Public Shared Async Function RecognizeWithPreprocess(src As Bitmap) As Task(Of String)
        Dim up = UpscaleBitmap(src, 4)
        Try
            ' 1) High-contrast
            Dim h = HighContrast(up)
            ' Each filtered copy is disposed as soon as its OCR finishes.
            Dim r1 = Await TryOcrVariant(h) : h.Dispose()
            If r1 IsNot Nothing Then Return r1

            ' 2) Grayscale + threshold dark
            Dim gray = ToGrayscale(up)
            Dim t1 = ApplyThreshold(gray, 128, False)
            ' gray is shared by all three threshold passes, so it is disposed only on an early
            ' return or after the last pass.
            Dim r2 = Await TryOcrVariant(t1) : t1.Dispose()
            If r2 IsNot Nothing Then gray.Dispose() : Return r2

            ' 3) Grayscale + threshold light
            Dim t2 = ApplyThreshold(gray, 128, True)
            Dim r3 = Await TryOcrVariant(t2) : t2.Dispose()
            If r3 IsNot Nothing Then gray.Dispose() : Return r3

            ' 4) Grayscale + low threshold
            Dim t3 = ApplyThreshold(gray, 80, True)
            Dim r4 = Await TryOcrVariant(t3) : t3.Dispose() : gray.Dispose()
            If r4 IsNot Nothing Then Return r4

            ' 5) Fallback raw upscaled
            Dim r5 = Await RecognizeTextFromBitmap(up)
            If Not String.IsNullOrEmpty(r5) Then Return r5
        Finally
            ' Runs on every exit from the Try block, including the early returns.
            up.Dispose()
        End Try

        ' 6) Fallback on original bitmap
        Return Await RecognizeTextFromBitmap(src)
    End Function
End Class
