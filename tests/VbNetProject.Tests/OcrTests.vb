''' <summary>The OCR path of job 10, through the Windows OCR stand-in and tesseract.</summary>
Public Class OcrTests
    <Test>
    Public Sub RecognizesLevelDrawnOnBitmap()
        Using bmp As New Bitmap(160, 40)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.FromArgb(20, 24, 32))
                Using f As New Font("DejaVu Sans", 16, FontStyle.Bold)
                    g.DrawString("Level 239", f, Brushes.White, 6, 6)
                End Using
            End Using
            ' Runs the preprocessing OCR path synchronously on the drawn bitmap. The recognised
            ' text is also the assertion message, so a failure shows what OCR read.
            Dim text = OcrHelper.RecognizeWithPreprocess(bmp).GetAwaiter().GetResult()
            Assert.That(OcrHelper.ExtractLevel(text), [Is].EqualTo("239"), text)
        End Using
    End Sub
End Class
