' Asks a remote update endpoint for the latest version on a channel and parses the JSON reply into
' UpdateInfo. It can then download the announced installer to a temp folder and check it against
' the published SHA-256 before handing back its path. Every network call blocks the calling thread
' through GetAwaiter().GetResult(). CheckForUpdate turns any failure into Nothing, while
' DownloadInstallerAndVerify lets HTTP and file errors propagate and throws when the hash does not
' match.
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports System.Windows.Forms

Public Module UpdateService

    Private Const ApiBaseUrl As String = "https://sbt-licensing-api.example"

    ''' <summary>
    ''' One shared client for every request. The 15-second timeout covers the version check and the
    ''' installer download up to its response headers; the installer's body is read without it.
    ''' </summary>
    Private ReadOnly Http As New HttpClient With {
        .Timeout = TimeSpan.FromSeconds(15)
    }

    ''' <summary>
    ''' Set to True by Program.Main just before the main form starts; nothing in this module reads
    ''' it.
    ''' </summary>
    Public Property StartupCheckRequested As Boolean = False

    Public Class UpdateInfo
        Public Property UpdateAvailable As Boolean
        Public Property Version As String
        Public Property InstallerUrl As String
        Public Property Sha256 As String
        Public Property Channel As String
        Public Property Notes As String
        Public Property MinSupportedVersion As String
    End Class

    ''' <summary>
    ''' Application.ProductVersion comes from the assembly's version attributes; "1.0.0" is used
    ''' only if reading it throws.
    ''' </summary>
    Public Function GetCurrentVersion() As String
        Try
            Return Application.ProductVersion
        Catch
            Return "1.0.0"
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the base address fails IsApiConfigured, on any network or HTTP error,
    ''' and when the reply has no version. Both query values are escaped, so a channel of "beta 2"
    ''' is sent as beta%202.
    ''' </summary>
    Public Function CheckForUpdate(channel As String, currentVersion As String) As UpdateInfo
        If Not IsApiConfigured() Then Return Nothing
        Try
            Dim url = ApiBaseUrl.TrimEnd("/"c) & "/updates/latest?channel=" & Uri.EscapeDataString(channel) &
                      "&current=" & Uri.EscapeDataString(currentVersion)
            Dim json = Http.GetStringAsync(url).GetAwaiter().GetResult()
            Return ParseUpdateResponse(json)
        Catch
            Return Nothing
        End Try
    End Function

    Public Function DownloadInstallerAndVerify(updateInfo As UpdateInfo) As String
        If updateInfo Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(updateInfo.InstallerUrl) OrElse String.IsNullOrWhiteSpace(updateInfo.Sha256) Then
            Return Nothing
        End If

        ' Files go under the user temp folder. Dots in the version become underscores, so version
        ' 1.4.2 gives a name ending in -1_4_2.exe, and an earlier download of the same version is
        ' overwritten.
        Dim tempDir = Path.Combine(Path.GetTempPath(), "ShadowBanTracker", "updates")
        Directory.CreateDirectory(tempDir)
        Dim fileName = $"ShadowBanTracker-{updateInfo.Version.Replace("."c, "_"c)}.exe"
        Dim filePath = Path.Combine(tempDir, fileName)

        Dim bytes As Byte()
        ' The whole installer is buffered in memory before it is written to disk.
        Using response = Http.GetAsync(updateInfo.InstallerUrl, HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
            response.EnsureSuccessStatusCode()
            bytes = response.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
        End Using
        File.WriteAllBytes(filePath, bytes)

        Dim actual = CryptoHash.Sha256HexFromFile(filePath)
        ' The expected hash is trimmed and compared ignoring case, so an uppercase or padded value
        ' in the reply still matches. A mismatch deletes the file where possible and throws, so a
        ' returned path always points to a file whose hash matched.
        If Not String.Equals(actual, updateInfo.Sha256.Trim().ToLowerInvariant(), StringComparison.OrdinalIgnoreCase) Then
            Try
                File.Delete(filePath)
            Catch
            End Try

            Throw New InvalidDataException("Downloaded installer failed SHA256 verification.")
        End If

        Return filePath
    End Function

    Private Function ParseUpdateResponse(json As String) As UpdateInfo
        ' Missing or wrongly typed fields become empty strings or False. Only a non-blank version
        ' is required, and malformed JSON also yields Nothing.
        If String.IsNullOrWhiteSpace(json) Then Return Nothing
        Try
            Using doc = JsonDocument.Parse(json)
                Dim root = doc.RootElement
                Dim info As New UpdateInfo() With {
                    .UpdateAvailable = ReadBoolean(root, "updateAvailable"),
                    .Version = ReadString(root, "version"),
                    .InstallerUrl = ReadString(root, "installerUrl"),
                    .Sha256 = ReadString(root, "sha256"),
                    .Channel = ReadString(root, "channel"),
                    .Notes = ReadString(root, "notes"),
                    .MinSupportedVersion = ReadString(root, "minSupportedVersion")
                }

                If String.IsNullOrWhiteSpace(info.Version) Then
                    Return Nothing
                End If

                Return info
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Private Function ReadString(root As JsonElement, name As String) As String
        Dim prop As JsonElement
        If root.TryGetProperty(name, prop) AndAlso prop.ValueKind = JsonValueKind.String Then
            Return prop.GetString()
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Only a JSON literal true counts; "true" as a string, or the number 1, reads as False.
    ''' </summary>
    Private Function ReadBoolean(root As JsonElement, name As String) As Boolean
        Dim prop As JsonElement
        If root.TryGetProperty(name, prop) AndAlso prop.ValueKind = JsonValueKind.True Then
            Return True
        End If

        Return False
    End Function

    Private Function IsApiConfigured() As Boolean
        Return ApiBaseUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) AndAlso
               ApiBaseUrl.IndexOf("REPLACE_WITH_YOUR_WORKER_DOMAIN", StringComparison.OrdinalIgnoreCase) < 0
    End Function

End Module
