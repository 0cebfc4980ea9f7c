' Stand-in for the three servers the program calls, on 127.0.0.1:443 over HTTPS (the script
' stubs/standin makes its certificate and maps the host names here):
' - the licence server (licensing.example): a plain stand-in that refuses every key;
' - the update server (sbt-licensing-api.example): answers from the release file releases.json
'   and serves the installers it names;
' - Activision's sign-in and ban-appeal status (s.activision.com, support.activision.com):
'   sign-in accepts only the accounts in activision-accounts.json, and the status is read from
'   that file.
' Usage: mono StandInServer.exe DATA_FOLDER, where the folder holds server.pfx and the two files.
' Started without arguments, it stands in for the update's installer, which the update server
' serves a copy of: it installs nothing, writes a line saying so to a file beside itself, named
' as itself with ".log" added, and ends.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json

Module StandInServer
    Private DataFolder As String
    Private Certificate As X509Certificate2
    ''' <summary>Sign-in tokens handed out, with the email each belongs to.</summary>
    Private ReadOnly Tokens As New Concurrent.ConcurrentDictionary(Of String, String)

    Private Class Request
        Public Method As String
        Public Host As String
        Public Path As String
        Public Query As New Dictionary(Of String, String)
        Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Body As String = ""
    End Class

    Private Class Response
        Public Status As Integer = 404
        Public ContentType As String = "application/json"
        Public Body As Byte() = Encoding.UTF8.GetBytes("{""error"":""not_found""}")

        Public Shared Function Json(status As Integer, value As Object) As Response
            Return New Response With {.Status = status, .Body = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(value))}
        End Function
    End Class

    Sub Main(args As String())
        If args.Length = 0 Then
            File.WriteAllText(Reflection.Assembly.GetEntryAssembly().Location & ".log", "Shadow Ban Tracker installer (stand-in): nothing installed" & vbLf)
            Return
        End If
        DataFolder = Path.GetFullPath(args(0))
        Certificate = New X509Certificate2(Path.Combine(DataFolder, "server.pfx"), "")
        Dim listener As New TcpListener(IPAddress.Loopback, 443)
        listener.Start()
        Console.WriteLine("Stand-in server listening on 127.0.0.1:443, data in " & DataFolder)
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Using tls As New SslStream(client.GetStream())
                    tls.AuthenticateAsServer(Certificate)
                    Dim req = ReadRequest(tls)
                    If req Is Nothing Then Return
                    Dim res As Response
                    Try
                        res = Route(req)
                    Catch ex As Exception
                        res = Response.Json(500, New With {.error = ex.Message})
                    End Try
                    Console.WriteLine($"{req.Method} {req.Host}{req.Path} -> {res.Status}")
                    ' Each connection carries one request: the reply sends Connection: close and
                    ' the stream is then disposed, whereas an ordinary HTTPS server keeps an
                    ' HTTP/1.1 connection open for more requests. HttpClient opens a new
                    ' connection for the next call.
                    Dim head = $"HTTP/1.1 {res.Status} {CType(res.Status, HttpStatusCode)}" & vbCrLf &
                               $"Content-Type: {res.ContentType}" & vbCrLf &
                               $"Content-Length: {res.Body.Length}" & vbCrLf &
                               "Connection: close" & vbCrLf & vbCrLf
                    Dim headBytes = Encoding.ASCII.GetBytes(head)
                    tls.Write(headBytes, 0, headBytes.Length)
                    tls.Write(res.Body, 0, res.Body.Length)
                    tls.Flush()
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine("connection failed: " & ex.Message)
        End Try
    End Sub

    Private Function ReadLine(stream As Stream) As String
        Dim bytes As New List(Of Byte)
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then Return If(bytes.Count = 0, Nothing, Encoding.ASCII.GetString(bytes.ToArray()))
            If b = 10 Then Exit Do
            If b <> 13 Then bytes.Add(CByte(b))
        Loop
        Return Encoding.ASCII.GetString(bytes.ToArray())
    End Function

    Private Function ReadRequest(stream As Stream) As Request
        Dim first = ReadLine(stream)
        If String.IsNullOrEmpty(first) Then Return Nothing
        Dim parts = first.Split(" "c)
        Dim req As New Request With {.Method = parts(0)}
        Dim target = parts(1)
        Dim q = target.IndexOf("?"c)
        req.Path = If(q < 0, target, target.Substring(0, q))
        If q >= 0 Then
            For Each pair In target.Substring(q + 1).Split("&"c)
                Dim eq = pair.IndexOf("="c)
                If eq > 0 Then req.Query(Uri.UnescapeDataString(pair.Substring(0, eq))) = Uri.UnescapeDataString(pair.Substring(eq + 1))
            Next
        End If
        Do
            Dim line = ReadLine(stream)
            If String.IsNullOrEmpty(line) Then Exit Do
            Dim colon = line.IndexOf(":"c)
            If colon > 0 Then req.Headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
        Loop
        req.Host = If(req.Headers.ContainsKey("Host"), req.Headers("Host").Split(":"c)(0).ToLowerInvariant(), "")
        If req.Headers.ContainsKey("Expect") Then
            Dim goOn = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            stream.Write(goOn, 0, goOn.Length)
        End If
        ' Only a body announced by Content-Length is read. A chunked request body, which ordinary
        ' HTTP/1.1 servers accept, is not decoded here, and Body stays empty.
        If req.Headers.ContainsKey("Content-Length") Then
            Dim body(Integer.Parse(req.Headers("Content-Length")) - 1) As Byte
            Dim read = 0
            While read < body.Length
                Dim n = stream.Read(body, read, body.Length - read)
                If n <= 0 Then Exit While
                read += n
            End While
            req.Body = Encoding.UTF8.GetString(body, 0, read)
        End If
        Return req
    End Function

    Private Function Route(req As Request) As Response
        Select Case req.Host
            Case "licensing.example"
                Return Licence(req)
            Case "sbt-licensing-api.example"
                Return Updates(req)
            Case "s.activision.com"
                If req.Method = "POST" AndAlso req.Path = "/activision/login" Then Return SignIn(req)
            Case "support.activision.com"
                If req.Method = "GET" AndAlso req.Path = "/api/bans/appeal" Then Return BanStatus(req)
        End Select
        Return New Response()
    End Function

    ''' <summary>The licence server's stand-in: no key, device or date is ever accepted.</summary>
    Private Function Licence(req As Request) As Response
        If req.Method <> "POST" Then Return New Response()
        Select Case req.Path
            Case "/license/activate", "/license/validate"
                Return Response.Json(403, New With {.valid = False, .reason = "license_server_stand_in_refuses_all_keys"})
            Case "/license/deactivate"
                Return Response.Json(403, New With {.ok = False, .reason = "license_server_stand_in_refuses_all_keys"})
        End Select
        Return New Response()
    End Function

    ''' <summary>
    ''' releases.json maps each channel to {version, notes, minSupportedVersion, installer}, where
    ''' installer is a file in the data folder. Both are read afresh on every request.
    ''' </summary>
    Private Function Updates(req As Request) As Response
        Const InstallerPrefix As String = "/updates/installer/"
        Using doc = JsonDocument.Parse(File.ReadAllText(Path.Combine(DataFolder, "releases.json")))
            If req.Path = "/updates/latest" Then
                Dim channel = If(req.Query.ContainsKey("channel"), req.Query("channel"), "")
                Dim release As JsonElement
                If Not doc.RootElement.TryGetProperty(channel, release) Then Return New Response()
                Dim latest = release.GetProperty("version").GetString()
                Dim current As Version = Nothing
                Dim newer = Not Version.TryParse(If(req.Query.ContainsKey("current"), req.Query("current"), ""), current) OrElse
                            Version.Parse(latest) > current
                Dim installer = File.ReadAllBytes(Path.Combine(DataFolder, release.GetProperty("installer").GetString()))
                Dim sha As String
                Using hasher = SHA256.Create()
                    sha = BitConverter.ToString(hasher.ComputeHash(installer)).Replace("-", "").ToLowerInvariant()
                End Using
                Return Response.Json(200, New With {
                    .updateAvailable = newer,
                    .version = latest,
                    .channel = channel,
                    .notes = release.GetProperty("notes").GetString(),
                    .minSupportedVersion = release.GetProperty("minSupportedVersion").GetString(),
                    .installerUrl = "https://sbt-licensing-api.example" & InstallerPrefix & Uri.EscapeDataString(channel),
                    .sha256 = sha
                })
            End If
            Dim installerRelease As JsonElement
            If req.Path.StartsWith(InstallerPrefix) AndAlso
               doc.RootElement.TryGetProperty(Uri.UnescapeDataString(req.Path.Substring(InstallerPrefix.Length)), installerRelease) Then
                Return New Response With {
                    .Status = 200,
                    .ContentType = "application/octet-stream",
                    .Body = File.ReadAllBytes(Path.Combine(DataFolder, installerRelease.GetProperty("installer").GetString()))
                }
            End If
        End Using
        Return New Response()
    End Function

    Private Function FindAccount(email As String) As JsonElement?
        Dim doc = JsonDocument.Parse(File.ReadAllText(Path.Combine(DataFolder, "activision-accounts.json")))
        For Each acc In doc.RootElement.EnumerateArray()
            If String.Equals(acc.GetProperty("email").GetString(), email, StringComparison.OrdinalIgnoreCase) Then Return acc
        Next
        Return Nothing
    End Function

    Private Function SignIn(req As Request) As Response
        Dim email = "", password = ""
        Using body = JsonDocument.Parse(req.Body)
            email = body.RootElement.GetProperty("email").GetString()
            password = body.RootElement.GetProperty("password").GetString()
        End Using
        Dim acc = FindAccount(email)
        If acc Is Nothing OrElse acc.Value.GetProperty("password").GetString() <> password Then
            Return Response.Json(401, New With {.error = "invalid_credentials"})
        End If
        Dim token = Guid.NewGuid().ToString("N")
        Tokens(token) = email
        Return Response.Json(200, New With {.ssoToken = token})
    End Function

    Private Function BanStatus(req As Request) As Response
        Dim auth = If(req.Headers.ContainsKey("Authorization"), req.Headers("Authorization"), "")
        Dim email As String = Nothing
        If Not auth.StartsWith("Bearer ") OrElse Not Tokens.TryRemove(auth.Substring(7), email) Then
            Return Response.Json(401, New With {.error = "not_signed_in"})
        End If
        Dim acc = FindAccount(email).Value
        Dim body = "{""atviId"":" & acc.GetProperty("atviId").GetRawText() & ",""bans"":" & acc.GetProperty("bans").GetRawText() & "}"
        Return New Response With {.Status = 200, .Body = Encoding.UTF8.GetBytes(body)}
    End Function
End Module
