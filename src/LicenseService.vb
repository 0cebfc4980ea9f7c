' Gates app startup on a license checked against a remote HTTP API, and records the outcome on the
' TrackerData object through Storage.Save. EnsureLicensedOrPrompt is the startup entry point. It
' makes sure a device hash exists, then either activates a newly entered key or validates the
' saved one, falling back to an offline grace window set by StampLicenseValid. Activation and
' validation both go through PostLicenseCheck, which posts JSON with the shared HttpClient and
' turns the reply into a LicenseCheckResult via ParseLicenseResponse. Keys are normalized the same
' way on entry, storage and sending, so every request uses one form.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Security.Cryptography

Public Module LicenseService
    Private Const ApiBaseUrl As String = "https://licensing.example"
    Private Const DefaultGraceHours As Integer = 72
    ''' <summary>
    ''' Shared by every request in the module. A request running past 12 seconds throws, which
    ''' PostLicenseCheck reports as a network error, so a slow server can still qualify for offline
    ''' grace.
    ''' </summary>
    Private ReadOnly Http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(12)}

    Public Function EnsureLicensedOrPrompt(data As TrackerData) As Boolean
        If data Is Nothing Then Return False

        ' Skip gating until backend is configured.
        If Not IsApiConfigured() Then
            ' With no usable API, startup is allowed and the status is saved so this state can be
            ' seen later.
            data.LicenseStatus = "unconfigured"
            Storage.Save(data)
            Return True
        End If

        If String.IsNullOrWhiteSpace(data.LicenseDeviceHash) Then
            ' Computed and persisted only while blank, so a later change of machine name, user or
            ' OS version does not change the stored hash.
            data.LicenseDeviceHash = ComputeDeviceFingerprintHash()
            Storage.Save(data)
        End If

        Dim key = NormalizeLicenseKey(data.LicenseKey)

        ' First run: force activation.
        If String.IsNullOrWhiteSpace(key) Then
            key = PromptForLicenseKey()
            If String.IsNullOrWhiteSpace(key) Then
                MessageBox.Show("A valid license is required to use Shadow Ban Tracker.", "License required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            ' First-run path: a key that fails activation is not saved, so the next start prompts
            ' again.
            Dim first = ActivateLicense(key, data.LicenseDeviceHash, GetCurrentAppVersion())
            If first.Valid Then
                data.LicenseKey = key
                StampLicenseValid(data, first.GraceHours)
                Storage.Save(data)
                Return True
            End If

            MessageBox.Show("License activation failed: " & SafeReason(first.Reason), "Activation failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' Saved key quick validation.
        Dim check = ValidateLicense(key, data.LicenseDeviceHash, GetCurrentAppVersion())
        If check.Valid Then
            data.LicenseKey = key
            StampLicenseValid(data, check.GraceHours)
            Storage.Save(data)
            Return True
        End If

        ' Allow temporary offline startup inside the grace window.
        If check.NetworkError AndAlso IsWithinOfflineGrace(data) Then
            ' Reached only when the request threw. A server reply rejecting the key leaves
            ' NetworkError False, so that case gets no grace. The window is not extended here, so
            ' repeated offline starts all count from the last successful check.
            data.LicenseStatus = "offline_grace"
            Storage.Save(data)
            Return True
        End If

        ' Stale/invalid key: allow user to enter a different key instead of hard-failing.
        Dim choice = MessageBox.Show("Saved license is not valid on this device (" & SafeReason(check.Reason) & ")." & vbCrLf & vbCrLf & "Do you want to enter a different license key now?",
                                     "License invalid",
                                     MessageBoxButtons.YesNo,
                                     MessageBoxIcon.Warning)

        If choice = DialogResult.Yes Then
            ' On Yes the new key must activate. The old key stays saved if activation fails or the
            ' prompt is left empty.
            Dim newKey = PromptForLicenseKey()
            If String.IsNullOrWhiteSpace(newKey) Then
                MessageBox.Show("A valid license is required to use Shadow Ban Tracker.", "License required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            Dim activated = ActivateLicense(newKey, data.LicenseDeviceHash, GetCurrentAppVersion())
            If activated.Valid Then
                data.LicenseKey = newKey
                StampLicenseValid(data, activated.GraceHours)
                Storage.Save(data)
                Return True
            End If

            MessageBox.Show("License activation failed: " & SafeReason(activated.Reason), "Activation failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' The user declined to enter a new key, so startup is refused.
        MessageBox.Show("License validation failed: " & SafeReason(check.Reason), "License invalid", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return False
    End Function

    ''' <summary>
    ''' Manual re-activation. A newly computed device hash is stored on data but only saved together
    ''' with a successful activation.
    ''' </summary>
    Public Function PromptAndActivateLicense(data As TrackerData) As Boolean
        If data Is Nothing Then Return False
        If Not IsApiConfigured() Then
            MessageBox.Show("License API is not configured yet.", "License", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        If String.IsNullOrWhiteSpace(data.LicenseDeviceHash) Then
            data.LicenseDeviceHash = ComputeDeviceFingerprintHash()
        End If

        Dim key = PromptForLicenseKey()
        If String.IsNullOrWhiteSpace(key) Then Return False

        Dim result = ActivateLicense(key, data.LicenseDeviceHash, GetCurrentAppVersion())
        If Not result.Valid Then
            MessageBox.Show("Activation failed: " & SafeReason(result.Reason), "Activation failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        data.LicenseKey = key
        StampLicenseValid(data, result.GraceHours)
        Storage.Save(data)
        Return True
    End Function
    Public Function DeactivateCurrentDevice(data As TrackerData) As Boolean
        If data Is Nothing Then Return False
        If Not IsApiConfigured() Then Return False

        Dim key = NormalizeLicenseKey(data.LicenseKey)
        If String.IsNullOrWhiteSpace(key) Then Return False
        If String.IsNullOrWhiteSpace(data.LicenseDeviceHash) Then Return False

        Try
            ' Sends no app version, unlike PostLicenseCheck, and the local license fields are left
            ' unchanged whatever the server answers.
            Dim body As New Dictionary(Of String, String) From {
                {"licenseKey", key},
                {"deviceIdHash", data.LicenseDeviceHash}
            }

            Dim json As StringContent = New StringContent(JsonSerializer.Serialize(body), Encoding.UTF8, "application/json")
            Dim resp As HttpResponseMessage = Http.PostAsync(ApiBaseUrl.TrimEnd("/"c) & "/license/deactivate", json).GetAwaiter().GetResult()
            ' Only the status code decides the result. The response body is not read.
            Return resp.IsSuccessStatusCode
        Catch
            Return False
        End Try
    End Function

    Public Function GetCurrentAppVersion() As String
        Try
            Return Application.ProductVersion
        Catch
            ' Used when reading the product version throws.
            Return "1.0.0"
        End Try
    End Function

    Private Sub StampLicenseValid(data As TrackerData, graceHours As Integer)
        Dim now = DateTime.UtcNow
        ' A server grace of 0 or less falls back to 72 hours. For example, a success at 10:00 UTC
        ' with graceHours 0 gives valid-until 10:00 UTC three days later.
        Dim hours = If(graceHours > 0, graceHours, DefaultGraceHours)
        data.LicenseLastValidatedUtc = now
        data.LicenseValidUntilUtc = now.AddHours(hours)
        data.LicenseStatus = "active"
    End Sub

    Private Function IsWithinOfflineGrace(data As TrackerData) As Boolean
        If data Is Nothing Then Return False
        ' MinValue means no successful check was ever stamped, so no grace is possible.
        If data.LicenseValidUntilUtc = DateTime.MinValue Then Return False
        Return DateTime.UtcNow <= data.LicenseValidUntilUtc
    End Function

    Private Function ActivateLicense(licenseKey As String, deviceIdHash As String, appVersion As String) As LicenseCheckResult
        Return PostLicenseCheck("/license/activate", licenseKey, deviceIdHash, appVersion)
    End Function

    Private Function ValidateLicense(licenseKey As String, deviceIdHash As String, appVersion As String) As LicenseCheckResult
        Return PostLicenseCheck("/license/validate", licenseKey, deviceIdHash, appVersion)
    End Function

    Private Function PostLicenseCheck(path As String, licenseKey As String, deviceIdHash As String, appVersion As String) As LicenseCheckResult
        ' Starts as invalid, so any path that returns early defaults to rejecting the key.
        Dim result As New LicenseCheckResult() With {.Valid = False, .Reason = "unknown"}
        Try
            Dim body As New Dictionary(Of String, String) From {
                {"licenseKey", NormalizeLicenseKey(licenseKey)},
                {"deviceIdHash", deviceIdHash},
                {"appVersion", appVersion}
            }

            Dim json As StringContent = New StringContent(JsonSerializer.Serialize(body), Encoding.UTF8, "application/json")
            Dim resp As HttpResponseMessage = Http.PostAsync(ApiBaseUrl.TrimEnd("/"c) & path, json).GetAwaiter().GetResult()
            Dim raw = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            Dim parsed = ParseLicenseResponse(raw)

            ' Both must agree. A 403 reply whose body says valid true still yields Valid False,
            ' and a 200 reply with no "valid" field also yields False.
            result.Valid = resp.IsSuccessStatusCode AndAlso parsed.Valid
            result.Reason = parsed.Reason
            ' Repeats the fallback for non-positive values: a parsed graceHours of -5 becomes 72.
            result.GraceHours = If(parsed.GraceHours > 0, parsed.GraceHours, DefaultGraceHours)
            Return result
        Catch ex As Exception
            ' Any exception, including timeouts and failures reading the body, lands here. This
            ' flag is the only thing that allows offline grace.
            result.NetworkError = True
            result.Reason = "network_error"
            Return result
        End Try
    End Function

    Private Function ParseLicenseResponse(json As String) As LicenseCheckResult
        Dim result As New LicenseCheckResult() With {
            .Valid = False,
            .Reason = "unknown",
            .GraceHours = DefaultGraceHours
        }

        ' An empty body keeps the defaults: invalid, "unknown", 72 hours.
        If String.IsNullOrWhiteSpace(json) Then Return result

        Try
            Using doc = JsonDocument.Parse(json)
                Dim root = doc.RootElement
                Dim validElement As JsonElement
                If root.TryGetProperty("valid", validElement) Then
                    ' Only JSON true or false is accepted. A string such as "true" leaves Valid
                    ' False.
                    If validElement.ValueKind = JsonValueKind.True OrElse validElement.ValueKind = JsonValueKind.False Then
                        result.Valid = validElement.GetBoolean()
                    End If
                End If

                Dim reasonElement As JsonElement
                If root.TryGetProperty("reason", reasonElement) AndAlso reasonElement.ValueKind = JsonValueKind.String Then
                    result.Reason = reasonElement.GetString()
                End If

                Dim graceElement As JsonElement
                If root.TryGetProperty("graceHours", graceElement) AndAlso graceElement.ValueKind = JsonValueKind.Number Then
                    ' Fields are filled in order, so if GetInt32 throws on a value such as 2.5,
                    ' the valid and reason fields already read are kept and the grace stays at its
                    ' default.
                    result.GraceHours = graceElement.GetInt32()
                End If
            End Using
        Catch
            ' keep defaults
        End Try

        Return result
    End Function

    Private Function PromptForLicenseKey() As String
        ' Cancelling the input box returns an empty string, which callers treat as no key entered.
        Return NormalizeLicenseKey(InputBox("Enter your Shadow Ban Tracker license key:", "License activation", ""))
    End Function

    Private Function NormalizeLicenseKey(value As String) As String
        ' Null becomes empty. For example, " abcd-12 " becomes "ABCD-12".
        Return (If(value, String.Empty)).Trim().ToUpperInvariant()
    End Function

    Private Function SafeReason(value As String) As String
        ' Keeps error dialogs from showing a blank reason.
        If String.IsNullOrWhiteSpace(value) Then Return "unknown_error"
        Return value
    End Function

    Private Function ComputeDeviceFingerprintHash() As String
        Dim machine = Environment.MachineName
        Dim user = Environment.UserName
        Dim osv = Environment.OSVersion.VersionString
        ' Fields are joined with "|" before hashing, so only the hex digest is stored or sent.
        Dim raw = $"{machine}|{user}|{osv}"
        Return CryptoHash.Sha256Hex(raw)
    End Function

    Private Function IsApiConfigured() As Boolean
        ' Both conditions are case-insensitive. The URL must use https and must not contain the
        ' marker text.
        Return ApiBaseUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) _
               AndAlso ApiBaseUrl.IndexOf("REPLACE_WITH_YOUR_WORKER_DOMAIN", StringComparison.OrdinalIgnoreCase) < 0
    End Function

    Public Class LicenseCheckResult
        Public Property Valid As Boolean
        Public Property Reason As String
        ''' <summary>
        ''' Starts at the module default, so a result built without a server value still carries 72
        ''' hours.
        ''' </summary>
        Public Property GraceHours As Integer = DefaultGraceHours
        Public Property NetworkError As Boolean
    End Class
End Module
