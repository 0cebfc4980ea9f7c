Option Strict On
Option Explicit On

Imports System.Net.Http
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Small modeless window that signs in to Activision with the account's email and password and
''' reads its ban-appeal status: the Activision ID and each title's enforcement. The work starts
''' when the window is shown and runs off the UI thread. The caller reads the Result properties
''' once the window has closed.
''' </summary>
Public Class FetchPlayerInfoForm
    Inherits Form

    Private Const SignInBaseUrl As String = "https://s.activision.com"
    Private Const BanStatusBaseUrl As String = "https://support.activision.com"

    ''' <summary>
    ''' One client for every fetch. It keeps no cookies, and the sign-in token travels only on the
    ''' request that reads the status, so no session passes from one account to the next.
    ''' </summary>
    Private Shared ReadOnly Http As New HttpClient(New HttpClientHandler() With {.UseCookies = False}) With {
        .Timeout = TimeSpan.FromSeconds(20)
    }

    Private LabelStatus As Label

    Private ReadOnly ActivisionEmail As String
    Private ReadOnly ActivisionPassword As String
    Private ReadOnly KnownPlayerName As String
    Private ReadOnly AutoCloseWhenDone As Boolean
    Private WindowClosed As Boolean

    Public Property FetchSucceeded As Boolean
    Public Property ResultPlayerName As String = ""
    Public Property ResultPlayerNameMasked As Boolean
    Public Property ResultIsBanned As Boolean
    Public Property ResultIsShadowBanned As Boolean
    ''' <summary>Comma-separated codes of the shadow-banned titles among DMZ, MW3, BO6 and BO7.</summary>
    Public Property ResultShadowBanGames As String = ""
    Public Property ResultBanStatusConfirmed As Boolean

    Public Sub New(activisionEmail As String, activisionPassword As String, playerName As String, autoClose As Boolean)
        Me.ActivisionEmail = activisionEmail
        Me.ActivisionPassword = activisionPassword
        KnownPlayerName = If(playerName, "")
        AutoCloseWhenDone = autoClose
        InitializeComponent()
        UiTheme.ApplyToForm(Me)

        AddHandler Shown, AddressOf OnShownFetch
        AddHandler FormClosed, Sub(s, ev) WindowClosed = True
    End Sub

    Private Sub InitializeComponent()
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = AutoScaleMode.Dpi
        Text = "Fetch info"
        Size = New Size(360, 120)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False

        LabelStatus = New Label With {
            .Text = "Signing in to Activision and reading the ban status...",
            .AutoSize = False,
            .Location = New Point(20, 20),
            .Size = New Size(310, 40)
        }
        Controls.Add(LabelStatus)
    End Sub

    Private Async Sub OnShownFetch(sender As Object, e As EventArgs)
        Dim statusJson As String = Nothing
        Await Task.Run(Sub() statusJson = SignInAndReadStatus())
        ' Closed by the user while the fetch ran: the caller has already seen a failed fetch.
        If WindowClosed Then Return

        If statusJson IsNot Nothing Then ApplyStatus(statusJson)
        LabelStatus.Text = If(FetchSucceeded, "Fetch complete.", "Fetch failed.")
        If Not AutoCloseWhenDone Then Return
        Close()
        ' Under Mono with a window manager, Close() is ignored while the modal owner is the active
        ' form; once this window has been activated, it closes.
        If WindowClosed Then Return
        AddHandler Activated, Sub(s, ev) Close()
        Activate()
    End Sub

    ''' <summary>
    ''' Returns the ban status JSON, or Nothing when the sign-in is refused or any request fails.
    ''' </summary>
    Private Function SignInAndReadStatus() As String
        Try
            Dim body As New Dictionary(Of String, String) From {
                {"email", ActivisionEmail},
                {"password", ActivisionPassword}
            }
            Dim json As New StringContent(JsonSerializer.Serialize(body), Encoding.UTF8, "application/json")
            Dim signIn As HttpResponseMessage = Http.PostAsync(SignInBaseUrl & "/activision/login", json).GetAwaiter().GetResult()
            If Not signIn.IsSuccessStatusCode Then Return Nothing

            Dim token As String
            Using doc = JsonDocument.Parse(signIn.Content.ReadAsStringAsync().GetAwaiter().GetResult())
                token = ReadString(doc.RootElement, "ssoToken")
            End Using
            If String.IsNullOrEmpty(token) Then Return Nothing

            Using request As New HttpRequestMessage(HttpMethod.Get, BanStatusBaseUrl & "/api/bans/appeal")
                request.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", token)
                Dim status As HttpResponseMessage = Http.SendAsync(request).GetAwaiter().GetResult()
                If Not status.IsSuccessStatusCode Then Return Nothing
                Return status.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads {"atviId": "...", "bans": [{"title": "MW3", "enforcement": "SHADOWBAN"}, ...]}. The
    ''' enforcements understood are PERMANENT and SHADOWBAN; any other leaves the status
    ''' unconfirmed. A body without a bans list is a failed fetch.
    ''' </summary>
    Private Sub ApplyStatus(statusJson As String)
        Try
            Using doc = JsonDocument.Parse(statusJson)
                Dim root = doc.RootElement
                Dim bans As JsonElement
                If root.ValueKind <> JsonValueKind.Object OrElse Not root.TryGetProperty("bans", bans) OrElse bans.ValueKind <> JsonValueKind.Array Then Return

                Dim atviId As String = ReadString(root, "atviId")

                Dim confirmed As Boolean = True
                Dim banned As Boolean = False
                Dim shadowBanned As Boolean = False
                Dim games As New List(Of String)
                For Each ban In bans.EnumerateArray()
                    Dim enforcement As String = ReadString(ban, "enforcement").ToUpperInvariant()
                    Select Case enforcement
                        Case "PERMANENT"
                            banned = True
                        Case "SHADOWBAN"
                            shadowBanned = True
                            Dim code As String = ReadString(ban, "title").Trim().ToUpperInvariant()
                            If {"DMZ", "MW3", "BO6", "BO7"}.Contains(code) AndAlso Not games.Contains(code) Then games.Add(code)
                        Case Else
                            confirmed = False
                    End Select
                Next

                ResultPlayerNameMasked = atviId.Contains("*"c)
                ResultPlayerName = If(ResultPlayerNameMasked, KnownPlayerName, atviId)
                ResultIsBanned = banned
                ResultIsShadowBanned = shadowBanned
                ResultShadowBanGames = String.Join(",", games)
                ResultBanStatusConfirmed = confirmed
                FetchSucceeded = True
            End Using
        Catch
            ' A body that cannot be read leaves FetchSucceeded False.
        End Try
    End Sub

    Private Shared Function ReadString(element As JsonElement, name As String) As String
        Dim prop As JsonElement
        If element.ValueKind = JsonValueKind.Object AndAlso element.TryGetProperty(name, prop) AndAlso prop.ValueKind = JsonValueKind.String Then
            Return prop.GetString()
        End If
        Return ""
    End Function
End Class
