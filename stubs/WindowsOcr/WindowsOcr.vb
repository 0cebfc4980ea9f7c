' Stand-in for the Windows Runtime OCR API (Windows.Media.Ocr with the Windows.Globalization,
' Windows.Graphics.Imaging and Windows.Storage.Streams types around it), which exists only on
' Windows. Only the members that OcrHelper calls are here. The image is read by Debian's
' tesseract (packages tesseract-ocr and tesseract-ocr-eng); where tesseract is missing, the
' engine factories return Nothing.
Imports System.IO

Namespace Windows.Globalization
    Public Class Language
        Public ReadOnly Property LanguageTag As String

        Public Sub New(languageTag As String)
            Me.LanguageTag = languageTag
        End Sub
    End Class
End Namespace

Namespace Windows.Storage.Streams
    ''' <summary>An in-memory stream that a DataWriter fills and a BitmapDecoder reads.</summary>
    Public Class InMemoryRandomAccessStream
        Implements IDisposable
        Friend ReadOnly Buffer As New MemoryStream()

        Public Sub Dispose() Implements IDisposable.Dispose
            Buffer.Dispose()
        End Sub

        Public Function GetOutputStreamAt(position As ULong) As InMemoryRandomAccessStream
            Buffer.Position = CLng(position)
            Return Me
        End Function

        Public Sub Seek(position As ULong)
            Buffer.Position = CLng(position)
        End Sub
    End Class

    ''' <summary>Collects bytes and writes them to its stream on StoreAsync.</summary>
    Public Class DataWriter
        Implements IDisposable
        Private ReadOnly _target As InMemoryRandomAccessStream
        Private ReadOnly _pending As New MemoryStream()

        Public Sub Dispose() Implements IDisposable.Dispose
            _pending.Dispose()
        End Sub

        Public Sub New(outputStream As InMemoryRandomAccessStream)
            _target = outputStream
        End Sub

        Public Sub WriteBytes(value As Byte())
            _pending.Write(value, 0, value.Length)
        End Sub

        Public Function StoreAsync() As Task(Of UInteger)
            Dim count = CUInt(_pending.Length)
            _pending.WriteTo(_target.Buffer)
            _pending.SetLength(0)
            Return Task.FromResult(count)
        End Function

        Public Function FlushAsync() As Task(Of Boolean)
            _target.Buffer.Flush()
            Return Task.FromResult(True)
        End Function
    End Class
End Namespace

Namespace Windows.Graphics.Imaging
    ''' <summary>Holds the encoded image (PNG, as OcrHelper writes it) that the engine reads.</summary>
    Public Class SoftwareBitmap
        Friend ReadOnly EncodedImage As Byte()

        Friend Sub New(encodedImage As Byte())
            Me.EncodedImage = encodedImage
        End Sub
    End Class

    Public Class BitmapDecoder
        Private ReadOnly _encodedImage As Byte()

        Private Sub New(encodedImage As Byte())
            _encodedImage = encodedImage
        End Sub

        ''' <summary>Reads the stream from its current position to the end.</summary>
        Public Shared Function CreateAsync(stream As Windows.Storage.Streams.InMemoryRandomAccessStream) As Task(Of BitmapDecoder)
            Dim rest As New MemoryStream()
            stream.Buffer.CopyTo(rest)
            Return Task.FromResult(New BitmapDecoder(rest.ToArray()))
        End Function

        Public Function GetSoftwareBitmapAsync() As Task(Of SoftwareBitmap)
            Return Task.FromResult(New SoftwareBitmap(_encodedImage))
        End Function
    End Class
End Namespace

Namespace Windows.Media.Ocr
    Public Class OcrResult
        Public ReadOnly Property Text As String

        Friend Sub New(text As String)
            Me.Text = text
        End Sub
    End Class

    Public Class OcrEngine
        Private Const TesseractProgram As String = "tesseract"

        Public Shared Function TryCreateFromUserProfileLanguages() As OcrEngine
            Return If(FindTesseract() IsNot Nothing, New OcrEngine(), Nothing)
        End Function

        ''' <summary>Tesseract reads English here, which is the language OcrHelper asks for.</summary>
        Public Shared Function TryCreateFromLanguage(language As Windows.Globalization.Language) As OcrEngine
            If language Is Nothing OrElse Not language.LanguageTag.StartsWith("en", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return TryCreateFromUserProfileLanguages()
        End Function

        ''' <summary>
        ''' Runs tesseract on the image. Its lines are joined with single spaces, as the Windows engine
        ''' joins the lines it finds.
        ''' </summary>
        Public Function RecognizeAsync(bitmap As Windows.Graphics.Imaging.SoftwareBitmap) As Task(Of OcrResult)
            Return Task.Run(Function()
                                Dim imagePath = Path.Combine(Path.GetTempPath(), "ocr-" & Guid.NewGuid().ToString("N") & ".png")
                                File.WriteAllBytes(imagePath, bitmap.EncodedImage)
                                Try
                                    Dim info As New ProcessStartInfo(FindTesseract(), """" & imagePath & """ stdout") With {
                                        .UseShellExecute = False,
                                        .RedirectStandardOutput = True,
                                        .RedirectStandardError = True,
                                        .CreateNoWindow = True
                                    }
                                    Using proc = Process.Start(info)
                                        Dim errorRead = proc.StandardError.ReadToEndAsync()
                                        Dim output = proc.StandardOutput.ReadToEnd()
                                        proc.WaitForExit()
                                        errorRead.Wait()
                                        Dim lines = output.Split({vbLf, vbCr, vbFormFeed}, StringSplitOptions.RemoveEmptyEntries)
                                        Return New OcrResult(String.Join(" ", lines.Select(Function(l) l.Trim()).Where(Function(l) l.Length > 0)))
                                    End Using
                                Finally
                                    File.Delete(imagePath)
                                End Try
                            End Function)
        End Function

        Private Shared Function FindTesseract() As String
            For Each folder In (If(Environment.GetEnvironmentVariable("PATH"), "")).Split(Path.PathSeparator)
                If folder.Length = 0 Then Continue For
                Dim candidate = Path.Combine(folder, TesseractProgram)
                If File.Exists(candidate) Then Return candidate
            Next
            Return Nothing
        End Function
    End Class
End Namespace
