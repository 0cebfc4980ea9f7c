' Main window of a tool that tracks game accounts and the timed shadow-ban records attached to
' them. Every view is drawn from one TrackerData object loaded from Storage. RefreshAccountList
' builds the avatar list with status overlays, RefreshBanSummary rebuilds the panel of active bans
' and also updates the tray tooltip, and the tray timer re-runs all of them so countdowns and
' expiries stay current. Dialog-driven changes are followed by a fresh Storage.Load, while
' in-place changes (auto-recorded bans, imports, removals, theme) mutate TrackerData, call
' Storage.Save, then refresh. The form also handles theming, CSV import/export, license actions
' and update checks. A user close only hides the window to the tray; other close reasons dispose
' the tray icon, timer and logo images.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Public Class MainForm

    Private Const LVM_SETICONSPACING As Integer = &H1035
    <DllImport("user32.dll")>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function
    ''' <summary>
    ''' Frees the unmanaged icon handle that Bitmap.GetHicon creates in LoadTrayIconFromPng;
    ''' Icon.FromHandle does not take ownership of that handle, so nothing else releases it.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Used by ApplyTitleBarThemeForCurrentTheme; the attribute value goes by reference as a 4-byte
    ''' integer, and the returned HRESULT is never checked.
    ''' </summary>
    <DllImport("dwmapi.dll")>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, dwAttribute As Integer, ByRef pvAttribute As Integer, cbAttribute As Integer) As Integer
    End Function
    ''' <summary>
    ''' Both attribute ids are sent with the same value one after the other; whichever one the
    ''' running system rejects simply fails, and that result is ignored.
    ''' </summary>
    Private Const DWMWA_USE_IMMERSIVE_DARK_MODE As Integer = 20
    Private Const DWMWA_USE_IMMERSIVE_DARK_MODE_OLD As Integer = 19

    ''' <summary>
    ''' The single in-memory copy of accounts, ban records and settings. Handlers that open editing
    ''' dialogs replace it wholesale with Storage.Load afterwards, and the other handlers change it
    ''' in place and then call Storage.Save, so the two must not drift apart between a change and
    ''' the save.
    ''' </summary>
    Private TrackerData As TrackerData

    ''' <summary>
    ''' Owned by the form: LoadBrandLogos disposes any previous pair before building new ones, and
    ''' OnFormClosing disposes them on a real shutdown.
    ''' </summary>
    Private BrandLogoDark As Image
    Private BrandLogoLight As Image

    ''' <summary>
    ''' Rebuilds the list and its image list from scratch on every call, so the current selection is
    ''' lost each time. Each image is stored under the account's Id string, and that same key is
    ''' given to the ListViewItem, which is how an item finds its icon.
    ''' </summary>
    Private Sub RefreshAccountList()
        ListAccounts.Items.Clear()
        ImageListLarge.Images.Clear()
        ' The bitmaps drawn below are all 56 by 56, which matches this size, so the image list
        ' does not rescale them.
        ImageListLarge.ImageSize = New Size(56, 56)
        For Each acc In TrackerData.Accounts
            Dim key As String = acc.Id.ToString()
            Dim img As Image = Nothing
            ' A missing path or missing file goes straight to the letter tile below; so does any
            ' load failure, because the Catch is empty and leaves img as Nothing.
            If Not String.IsNullOrWhiteSpace(acc.ProfilePicturePath) AndAlso IO.File.Exists(acc.ProfilePicturePath) Then
                Try
                    ' The bytes are read into memory first so the picture file is not held open.
                    ' Image.FromStream needs its stream for as long as the image lives, so the
                    ' image is copied into a new Bitmap before the stream and the temporary image
                    ' are disposed.
                    Dim imgBytes = IO.File.ReadAllBytes(acc.ProfilePicturePath)
                    Using ms As New IO.MemoryStream(imgBytes), tmp As Image = Image.FromStream(ms)
                        img = New Bitmap(tmp)
                    End Using
                Catch
                End Try
            End If
            ' Placeholder avatar: a light grey square with the first letter of the display name.
            If img Is Nothing Then
                img = New Bitmap(56, 56)
                Using g As Graphics = Graphics.FromImage(img), letterFont As New Font("Segoe UI", 20)
                    g.Clear(Color.LightGray)
                    ' Only the first character is taken and upper-cased, e.g. "nova" gives "N"; a
                    ' null or empty DisplayName gives "?".
                    Dim letter As String = If(Not String.IsNullOrEmpty(acc.DisplayName), acc.DisplayName.Substring(0, 1).ToUpperInvariant(), "?")
                    ' The letter is drawn at a fixed offset of (14,10) and is not measured, so it
                    ' is only roughly centred in the 56-pixel tile.
                    g.DrawString(letter, letterFont, Brushes.DarkGray, 14, 10)
                End Using
            End If
            ' Check if account has active shadow bans (for visual overlay)
            Dim hasActiveSB As Boolean = TrackerData.ShadowBanRecords.Any(Function(r) r.AccountId = acc.Id AndAlso r.IsActive)
            ' Create overlay image for shadow ban status
            Dim overlayImg As Bitmap = New Bitmap(56, 56)
            ' The status overlay is drawn on a fresh 56x56 bitmap with the avatar scaled to fill
            ' it. A permanent ban is checked before an active shadow ban, so an account that has
            ' both shows the full cross.
            Using g As Graphics = Graphics.FromImage(overlayImg)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                g.DrawImage(img, 0, 0, 56, 56)

                ' Add border based on ban status
                If acc.IsPermanentlyBanned Then
                    ' Red X overlay for permanently banned accounts (full cross)
                    Using pen As New Pen(Color.Red, 3)
                        ' A 3-pixel pen is centred on its path, so a 53x53 rectangle at (1,1)
                        ' paints roughly pixels 0 through 55 and fills the whole tile edge without
                        ' being clipped.
                        g.DrawRectangle(pen, 1, 1, 53, 53)
                        ' First diagonal, from top-left to bottom-right.
                        g.DrawLine(pen, 2, 2, 53, 53)
                        ' Second diagonal, which turns the stroke into a full X.
                        g.DrawLine(pen, 53, 2, 2, 53)
                    End Using
                ElseIf hasActiveSB Then
                    ' Red overlay for shadow banned accounts (half cross)
                    Using pen As New Pen(Color.Red, 3)
                        g.DrawRectangle(pen, 1, 1, 53, 53)
                        ' Only the first diagonal is drawn, which separates the shadow-ban mark
                        ' (half cross) from the permanent-ban X.
                        g.DrawLine(pen, 2, 2, 53, 53)
                    End Using
                Else
                    ' Green border for clean accounts
                    Using pen As New Pen(Color.FromArgb(0, 200, 0), 3)
                        ' Clean accounts get only the border, in green.
                        g.DrawRectangle(pen, 1, 1, 53, 53)
                    End Using
                End If
            End Using
            ' The source avatar is no longer needed once it has been drawn onto the overlay; only
            ' overlayImg goes into the image list.
            img.Dispose()
            ImageListLarge.Images.Add(key, overlayImg)
            ' Visible text is the platform's display name, a dash, then the account's display
            ' name; permanent bans add a " [BANNED]" suffix and red text.
            Dim displayText = Account.PlatformDisplayName(acc.Platform) & " – " & acc.DisplayName
            If acc.IsPermanentlyBanned Then
                displayText += " [BANNED]"
            End If
            Dim item = New ListViewItem(displayText, key)
            If acc.IsPermanentlyBanned Then
                item.ForeColor = Color.Red
            End If
            ' GetSelectedAccount reads the Account object back from Tag, so the handlers act on
            ' the same instance that is in TrackerData.Accounts.
            item.Tag = acc
            ' Lines are joined with CRLF and a separator is added only when text already exists.
            ' The Status line is always appended, so the tooltip is never empty. Example:
            ' PlayerName "Ghost", no level, no bans gives "Player: Ghost", CRLF, "Status: Clean".
            Dim tooltip As String = ""
            If Not String.IsNullOrWhiteSpace(acc.PlayerName) Then tooltip += "Player: " & acc.PlayerName
            If Not String.IsNullOrWhiteSpace(acc.PlayerLevel) Then
                If tooltip.Length > 0 Then tooltip += vbCrLf
                tooltip += "Level: " & acc.PlayerLevel
            End If
            If acc.IsPermanentlyBanned Then
                If tooltip.Length > 0 Then tooltip += vbCrLf
                tooltip += "Status: PERMANENTLY BANNED"
            ElseIf hasActiveSB Then
                If tooltip.Length > 0 Then tooltip += vbCrLf
                tooltip += "Status: SHADOW BANNED"
            Else
                If tooltip.Length > 0 Then tooltip += vbCrLf
                tooltip += "Status: Clean"
            End If
            item.ToolTipText = tooltip
            ListAccounts.Items.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Label for a ban record. It prefers PlayerName and falls back to DisplayName, followed by the
    ''' platform name in parentheses. When the record's account is not found (acc is Nothing), the
    ''' raw AccountId Guid is shown instead.
    ''' </summary>
    Private Shared Function GetBanDisplayName(acc As Account, r As ShadowBanRecord) As String
        If acc Is Nothing Then Return r.AccountId.ToString()
        Return (If(Not String.IsNullOrWhiteSpace(acc.PlayerName), acc.PlayerName, acc.DisplayName)) & " (" & Account.PlatformDisplayName(acc.Platform) & ")"
    End Function

    ''' <summary>
    ''' Recreates one label per active ban; the old labels are disposed, which frees their window
    ''' handles. Layout is resumed in Finally, so the early Return for "no bans" still resumes it.
    ''' </summary>
    Private Sub RefreshBanSummary()
        ' The tray tooltip is updated here as well, so every caller that refreshes the summary
        ' also keeps the tray text in step.
        RefreshTrayTooltip()
        PanelBans.SuspendLayout()
        Try
            ' The controls are copied to a list first because disposing a control removes it from
            ' its parent's Controls collection, which would change the collection while it is
            ' being enumerated.
            For Each oldLabel In PanelBans.Controls.Cast(Of Control)().ToList()
                oldLabel.Dispose()
            Next
            PanelBans.Controls.Clear()
            ' Only records whose IsActive is true are listed; expired records drop out on the next
            ' refresh.
            Dim activeBans = TrackerData.ShadowBanRecords.Where(Function(r) r.IsActive).ToList()
            If activeBans.Count = 0 Then
                Dim lblNone = New Label With {.Text = "No active shadow bans.", .AutoSize = True, .Location = New Point(8, 8)}
                PanelBans.Controls.Add(lblNone)
                Return
            End If
            Dim y As Integer = 8
            Const fmt As String = "dd/MM HH:mm"
            ' Estimate wraparound width based on viewport width.
            ' Keep a sensible minimum and subtract a little padding/scrollbar allowance.
            Dim availableWidth As Integer = Math.Max(50, PanelBans.ClientSize.Width - 20)
            ' One AutoSize label per active ban, stacked vertically. MaximumSize caps the width at
            ' the panel width minus 20 (at least 50), so long lines wrap and grow taller instead
            ' of running wider.
            For Each b In activeBans
                ' The account can be missing from the list, in which case GetBanDisplayName falls
                ' back to the record's AccountId.
                Dim acc = TrackerData.Accounts.FirstOrDefault(Function(a) a.Id = b.AccountId)
                Dim displayName = GetBanDisplayName(acc, b)
                ' Example line: "- Ghost (platform)  |  game name  |  05/03 14:30 -> 12/03 14:30
                ' |  remaining text", using day/month and 24-hour time.
                Dim line = $"- {displayName}  |  {ShadowBanRecord.GameDisplayName(b.Game)}  |  {b.StartDate.ToString(fmt)} -> {b.EndDate.ToString(fmt)}  |  {b.TimeRemainingText}"
                Dim lbl = New Label With {
                    .Text = line,
                    .AutoSize = True,
                    .Location = New Point(8, y),
                    .MaximumSize = New Size(availableWidth, 0)
                }
                PanelBans.Controls.Add(lbl)
                ' The next label starts below this one's actual height plus a 6-pixel gap. With
                ' heights of 15 and then 30 (wrapped), labels sit at y = 8, 29 and 65.
                y += lbl.Height + 6
            Next
        Finally
            PanelBans.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Account from the first selected item's Tag, or Nothing when no item is selected
    ''' or the Tag is not an Account.
    ''' </summary>
    Private Function GetSelectedAccount() As Account
        If ListAccounts.SelectedItems.Count = 0 Then Return Nothing
        Return TryCast(ListAccounts.SelectedItems(0).Tag, Account)
    End Function

    ''' <summary>
    ''' The dialog gets the current TrackerData. After OK the data is reloaded from Storage instead
    ''' of trusting the in-memory object, so whatever the dialog persisted is what gets shown.
    ''' </summary>
    Private Sub OnAddAccount(sender As Object, e As EventArgs)
        Using form As New AccountEditForm(Nothing, TrackerData)
            If form.ShowDialog() = DialogResult.OK Then
                ' This reload comes before the refreshes and before AutoRecordShadowBan, so the
                ' account just saved is present when AutoRecordShadowBan looks it up by
                ' SavedAccountId.
                TrackerData = Storage.Load()
                RefreshAccountList()
                RefreshBanSummary()
                ' Detection results come from the dialog. Recording happens only after OK, against
                ' the freshly loaded data.
                If form.ShadowBanDetected Then AutoRecordShadowBan(form.SavedAccountId, form.DetectedShadowBanGames)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Forwards to OnEditAccount so both event sources share one code path.
    ''' </summary>
    Private Sub OnEditAccountClick(sender As Object, e As EventArgs)
        OnEditAccount(sender, e)
    End Sub

    ''' <summary>
    ''' Same reload, refresh and auto-record sequence as OnAddAccount, but for the selected account;
    ''' it shows a hint and does nothing when no account is selected.
    ''' </summary>
    Private Sub OnEditAccount(sender As Object, e As EventArgs)
        Dim acc = GetSelectedAccount()
        If acc Is Nothing Then
            MessageBox.Show("Select an account first.", "Edit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using form As New AccountEditForm(acc, TrackerData)
            If form.ShowDialog() = DialogResult.OK Then
                TrackerData = Storage.Load()
                RefreshAccountList()
                RefreshBanSummary()
                If form.ShadowBanDetected Then AutoRecordShadowBan(form.SavedAccountId, form.DetectedShadowBanGames)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Adds a ban record for each detected game that does not already have an active record for
    ''' this account, saves once, then reports. It returns silently if the account id is not found
    ''' or if the user skips the game picker.
    ''' </summary>
    Private Sub AutoRecordShadowBan(accountId As Guid, detectedGames As String)
        Dim acc = TrackerData.Accounts.FirstOrDefault(Function(a) a.Id = accountId)
        If acc Is Nothing Then Return

        Dim gamesToRecord As New List(Of Game)
        If Not String.IsNullOrWhiteSpace(detectedGames) Then
            ' Each comma-separated token is trimmed and upper-cased before matching, so spacing
            ' and case do not matter. Tokens outside the four recognized codes are dropped without
            ' notice.
            For Each gs In detectedGames.Split(","c)
                Select Case gs.Trim().ToUpperInvariant()
                    Case "DMZ" : gamesToRecord.Add(Game.DMZ)
                    Case "MW3" : gamesToRecord.Add(Game.MW3)
                    Case "BO6" : gamesToRecord.Add(Game.BO6)
                    Case "BO7" : gamesToRecord.Add(Game.BO7)
                End Select
            Next
        End If
        ' When the detection text produced no usable game, the user is asked to pick one; -1 means
        ' Skip and ends the method with no message.
        If gamesToRecord.Count = 0 Then
            Dim selectedGame = PickGameForShadowBan(acc.DisplayName)
            If selectedGame < 0 Then
                Return
            End If
            ' The combo index is cast directly to Game, so index 0 to 3 must correspond to Game's
            ' underlying values in the picker's item order.
            gamesToRecord.Add(CType(selectedGame, Game))
        End If

        Dim recorded As New List(Of String)
        Dim alreadyActive As New List(Of String)
        ' One timestamp is shared by every record created in this call and by the dates shown in
        ' the message.
        Dim now = DateTime.Now

        For Each g In gamesToRecord
            ' A game that already has an active record for this account is reported as already
            ' active instead of getting a second record.
            Dim existing = TrackerData.ShadowBanRecords.FirstOrDefault(Function(r) r.AccountId = accountId AndAlso r.Game = g AndAlso r.IsActive)
            If existing IsNot Nothing Then
                alreadyActive.Add(ShadowBanRecord.GameDisplayName(g))
                Continue For
            End If

            ' The note text stored on the record marks it as auto-detected; its end date comes
            ' from ShadowBanRecord, not from this method.
            Dim newRecord As New ShadowBanRecord(accountId, g, now, "Auto-detected from Activision ban appeal page")
            TrackerData.ShadowBanRecords.Add(newRecord)
            recorded.Add(ShadowBanRecord.GameDisplayName(g))
        Next

        ' Saving and refreshing happen only when at least one record was added; if every game was
        ' already active, storage is not written.
        If recorded.Count > 0 Then
            Storage.Save(TrackerData)
            RefreshAccountList()
            RefreshBanSummary()
        End If

        ' The message is shown whenever this point is reached, including when nothing new was
        ' recorded and only the "already had" section applies.
        Dim msg = $"Shadow ban auto-detected for {acc.DisplayName}." & vbCrLf & vbCrLf
        If recorded.Count > 0 Then
            msg += "Recorded on: " & String.Join(", ", recorded) & vbCrLf
            ' The expected end shown here is computed on its own as now plus
            ' Storage.ShadowBanDays, in the same day/month and 24-hour format as the summary
            ' panel.
            msg += "Start: " & now.ToString("dd/MM HH:mm") & "  |  Expected end: " & now.AddDays(Storage.ShadowBanDays).ToString("dd/MM HH:mm") & vbCrLf
        End If
        If alreadyActive.Count > 0 Then
            msg += vbCrLf & "Already had active ban on: " & String.Join(", ", alreadyActive)
        End If
        MessageBox.Show(msg, "Shadow ban recorded", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>Modal dialog to pick which game the auto-detected ban is for. Returns game index 0-3, or -1 if skipped.</summary>
    Private Shared Function PickGameForShadowBan(playerName As String) As Integer
        ' Builds a small fixed dialog in code. Record returns the combo's SelectedIndex (0 to 3
        ' because the list is preselected at 0); Skip, Esc and the title-bar close all give a
        ' non-OK result and therefore -1.
        Using f As New Form With {.Text = "Shadow ban detected", .Size = New Size(340, 200), .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False}
            Dim lbl As New Label With {.Text = $"Shadow ban detected for {playerName}." & vbCrLf & "Which game is it for?", .AutoSize = True, .Location = New Point(20, 15)}
            Dim combo As New ComboBox With {.Location = New Point(20, 60), .Size = New Size(280, 23), .DropDownStyle = ComboBoxStyle.DropDownList}
            ' The order of these four entries is the order AutoRecordShadowBan relies on when it
            ' casts the index to Game.
            combo.Items.AddRange(New Object() {"DMZ", "MW3", "BO6", "BO7"})
            combo.SelectedIndex = 0
            Dim btnOk As New Button With {.Text = "Record", .Location = New Point(20, 100), .Size = New Size(90, 28), .DialogResult = DialogResult.OK}
            Dim btnSkip As New Button With {.Text = "Skip", .Location = New Point(118, 100), .Size = New Size(90, 28), .DialogResult = DialogResult.Cancel}
            f.AcceptButton = btnOk : f.CancelButton = btnSkip
            f.Controls.AddRange(New Control() {lbl, combo, btnOk, btnSkip})
            ' The theme is applied after all controls have been added, so the label, combo and
            ' buttons are themed along with the form.
            UiTheme.ApplyToForm(f)
            If f.ShowDialog() = DialogResult.OK Then Return combo.SelectedIndex
            Return -1
        End Using
    End Function

    ''' <summary>
    ''' Refuses to open the dialog with no accounts. After OK it reloads from Storage and refreshes,
    ''' like the account dialogs.
    ''' </summary>
    Private Sub OnRecordBan(sender As Object, e As EventArgs)
        If TrackerData.Accounts.Count = 0 Then
            MessageBox.Show("Add at least one account first.", "Record shadow ban", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using form As New RecordShadowBanForm(TrackerData)
            If form.ShowDialog() = DialogResult.OK Then
                TrackerData = Storage.Load()
                RefreshAccountList()
                RefreshBanSummary()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The status dialog works on the same TrackerData instance and nothing is reloaded; both views
    ''' are refreshed unconditionally so any change it made to that object, or any expiry while it
    ''' was open, shows up.
    ''' </summary>
    Private Sub OnViewStatus(sender As Object, e As EventArgs)
        Using form As New ShadowBanStatusForm(TrackerData)
            form.ShowDialog()
        End Using
        RefreshAccountList()
        RefreshBanSummary()
    End Sub

    ''' <summary>
    ''' Clipboard.SetText throws on a null or empty string, so the IsNullOrWhiteSpace check also
    ''' keeps the call valid. The copied value is echoed in the message.
    ''' </summary>
    Private Sub OnCopyUsername(sender As Object, e As EventArgs)
        Dim acc = GetSelectedAccount()
        If acc Is Nothing Then
            MessageBox.Show("Select an account first.", "Copy", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If String.IsNullOrWhiteSpace(acc.AccountName) Then
            MessageBox.Show("This account has no email to copy.", "Copy", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Clipboard.SetText(acc.AccountName)
        MessageBox.Show("Email copied to clipboard: " & acc.AccountName, "Copied", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Same guards as OnCopyUsername, but the confirmation does not repeat the copied password.
    ''' </summary>
    Private Sub OnCopyPassword(sender As Object, e As EventArgs)
        Dim acc = GetSelectedAccount()
        If acc Is Nothing Then
            MessageBox.Show("Select an account first.", "Copy", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If String.IsNullOrWhiteSpace(acc.PlatformPassword) Then
            MessageBox.Show("This account has no password saved. Edit the account to add one.", "Copy", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Clipboard.SetText(acc.PlatformPassword)
        MessageBox.Show("Password copied to clipboard.", "Copied", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Mirrors the other copy handlers for the secondary email field, and like the first email
    ''' handler it echoes the copied value.
    ''' </summary>
    Private Sub OnCopyActivisionEmail(sender As Object, e As EventArgs)
        Dim acc = GetSelectedAccount()
        If acc Is Nothing Then
            MessageBox.Show("Select an account first.", "Copy", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If String.IsNullOrWhiteSpace(acc.ActivisionEmail) Then
            MessageBox.Show("This account has no Activision email saved. Edit the account to add one.", "Copy", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Clipboard.SetText(acc.ActivisionEmail)
        MessageBox.Show("Activision email copied to clipboard: " & acc.ActivisionEmail, "Copied", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Mirrors OnCopyPassword for the secondary password field, again without echoing the value.
    ''' </summary>
    Private Sub OnCopyActivisionPassword(sender As Object, e As EventArgs)
        Dim acc = GetSelectedAccount()
        If acc Is Nothing Then
            MessageBox.Show("Select an account first.", "Copy", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If String.IsNullOrWhiteSpace(acc.ActivisionPassword) Then
            MessageBox.Show("This account has no Activision password saved. Edit the account to add one.", "Copy", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Clipboard.SetText(acc.ActivisionPassword)
        MessageBox.Show("Activision password copied to clipboard.", "Copied", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub OnChangePassword(sender As Object, e As EventArgs)
        Using form As New ChangePasswordForm
            form.ShowDialog()
        End Using
    End Sub

    Private Sub OnAbout(sender As Object, e As EventArgs)
        Using form As New AboutForm
            form.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Switches the theme, persists its name in TrackerData, re-themes the form and tray menu,
    ''' refreshes the logo text, title bar and ban panel, then syncs the menu check marks.
    ''' </summary>
    Private Sub ApplyThemeChoice(theme As UiTheme.AppTheme)
        If UiTheme.CurrentTheme = theme Then
            ' Avoid duplicate ToolStripMenuItem.Checked events; keep UI in sync and return.
            UpdateThemeMenuChecks()
            Return
        End If

        ' The theme must be set first, because every call after it reads UiTheme.CurrentTheme.
        UiTheme.SetTheme(theme)
        TrackerData.ThemeName = UiTheme.ToStorageName(theme)
        Storage.Save(TrackerData)
        ' Re-theming the form comes before UpdateBrandLogo, which copies MenuMain's ForeColor as
        ' set by the new theme.
        UiTheme.ApplyToForm(Me)
        UiTheme.ApplyToContextMenu(TrayMenu)
        UpdateBrandLogo()
        ApplyTitleBarThemeForCurrentTheme()
        ' The ban panel's labels are disposed and created again here, after the new theme is
        ' already in place.
        RefreshBanSummary()
        UpdateThemeMenuChecks()
    End Sub

    ''' <summary>
    ''' Loads the dark and light logos from assets scaled to height 40, falling back to a drawn
    ''' wordmark for either one that is missing. Any exception leaves both fields Nothing.
    ''' </summary>
    Private Sub LoadBrandLogos()
        Try
            If BrandLogoDark IsNot Nothing Then
                BrandLogoDark.Dispose()
                BrandLogoDark = Nothing
            End If
            If BrandLogoLight IsNot Nothing Then
                BrandLogoLight.Dispose()
                BrandLogoLight = Nothing
            End If
            ' The loaded original is disposed when the Using ends; only the resized copy is kept.
            Using darkOriginal = LoadImageAsset("brand-right-dark.png")
                If darkOriginal IsNot Nothing Then
                    BrandLogoDark = ResizeBrandLogo(darkOriginal, 40, 220)
                End If
            End Using
            Using lightOriginal = LoadImageAsset("brand-right-light.png")
                If lightOriginal IsNot Nothing Then
                    BrandLogoLight = ResizeBrandLogo(lightOriginal, 40, 220)
                End If
            End Using
            ' The fallbacks run only for the variant whose asset could not be loaded, so one side
            ' can be an asset and the other a wordmark.
            If BrandLogoDark Is Nothing Then
                BrandLogoDark = BuildBrandWordmark(True, 40)
            End If
            If BrandLogoLight Is Nothing Then
                BrandLogoLight = BuildBrandWordmark(False, 40)
            End If
        Catch
            ' After a failure both logos are cleared together, so callers never see one set and
            ' the other missing.
            BrandLogoDark = Nothing
            BrandLogoLight = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Scales to a fixed height of at least 18 and a width of at least minWidth, without keeping
    ''' the aspect ratio once the minimum applies. Source 400x100 at height 40: scale 0.4, width
    ''' max(220, 160) = 220, so the image is stretched. Source 2000x200: width 400. Max(1, ...)
    ''' avoids dividing by a zero height.
    ''' </summary>
    Private Shared Function ResizeBrandLogo(src As Image, targetHeight As Integer, minWidth As Integer) As Image
        Dim h = Math.Max(18, targetHeight)
        Dim scale = CSng(h) / Math.Max(1, src.Height)
        Dim w = Math.Max(minWidth, CInt(src.Width * scale))
        Dim bmp As New Bitmap(w, h, Imaging.PixelFormat.Format32bppArgb)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            g.DrawImage(src, 0, 0, w, h)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Draws the product name as text on a transparent bitmap of the given height, with a soft
    ''' offset shadow; the dark variant uses light text and a slightly larger font. Sizes are in
    ''' pixels because of GraphicsUnit.Pixel.
    ''' </summary>
    Private Shared Function BuildBrandWordmark(isDark As Boolean, targetHeight As Integer) As Image
        Dim fontSize As Single = If(isDark, 24.0F, 23.0F)
        Dim textColor As Color = If(isDark, Color.FromArgb(235, 242, 255), Color.FromArgb(25, 45, 84))
        Dim shadowColor As Color = If(isDark, Color.FromArgb(60, 0, 0, 0), Color.FromArgb(45, 120, 155, 215))

        ' The 1x1 bitmap exists only to obtain a Graphics object for measuring the text before the
        ' real bitmap's width is known.
        Using tmp As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(tmp)
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                Using f As New Font("Segoe UI Black", fontSize, FontStyle.Bold, GraphicsUnit.Pixel)
                    Dim textSize = g.MeasureString("SHADOW BAN TRACKER", f)
                    ' The width is the measured text width rounded up plus 6 pixels, to leave room
                    ' for the 1 and 2 pixel draw offsets, and is never below 220.
                    Dim w = Math.Max(220, CInt(Math.Ceiling(textSize.Width)) + 6)
                    Dim bmp As New Bitmap(w, targetHeight, Imaging.PixelFormat.Format32bppArgb)
                    Using g2 As Graphics = Graphics.FromImage(bmp)
                        g2.Clear(Color.Transparent)
                        g2.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                        ' Vertical centring: a height of 40 with a measured text height of 32
                        ' gives y = 4.
                        Dim y As Single = (targetHeight - textSize.Height) / 2.0F
                        Using shadowBrush As New SolidBrush(shadowColor)
                            ' The shadow is drawn first, one pixel right and down from the text,
                            ' so the text painted next covers it.
                            g2.DrawString("SHADOW BAN TRACKER", f, shadowBrush, 2.0F, y + 1.0F)
                        End Using
                        Using textBrush As New SolidBrush(textColor)
                            g2.DrawString("SHADOW BAN TRACKER", f, textBrush, 1.0F, y)
                        End Using
                    End Using
                    Return bmp
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Turns a PNG asset into a square Icon of the given size. It returns Nothing when the asset is
    ''' missing or its shape fails IsUsableIconImage.
    ''' </summary>
    Private Shared Function LoadTrayIconFromPng(fileName As String, size As Integer) As Icon
        Using source = LoadImageAsset(fileName)
            If source Is Nothing Then Return Nothing
            ' This rejects images that are too small, too large or clearly not square before they
            ' are stretched to size x size.
            If Not IsUsableIconImage(source) Then Return Nothing
            Using original As Bitmap = New Bitmap(source)
                Using resized As New Bitmap(size, size)
                    Using g = Graphics.FromImage(resized)
                        g.SmoothingMode = SmoothingMode.HighQuality
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                        g.PixelOffsetMode = PixelOffsetMode.HighQuality
                        g.DrawImage(original, 0, 0, size, size)
                    End Using
                    ' GetHicon creates an unmanaged handle. The Icon built from it does not own
                    ' that handle, so a clone is returned and the handle is freed with DestroyIcon
                    ' in Finally, which runs even after the Return.
                    Dim hIcon As IntPtr = resized.GetHicon()
                    Try
                        Using iconFromHandle = Icon.FromHandle(hIcon)
                            Return CType(iconFromHandle.Clone(), Icon)
                        End Using
                    Finally
                        DestroyIcon(hIcon)
                    End Try
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Looks for the file next to the executable first, then for an embedded resource whose name
    ''' ends with fileName. It returns a detached Bitmap copy, or Nothing when neither source
    ''' exists.
    ''' </summary>
    Private Shared Function LoadImageAsset(fileName As String) As Image
        Dim localPath As String = IO.Path.Combine(AppContext.BaseDirectory, fileName)
        ' This branch is outside the Try, so a local file that exists but cannot be read or
        ' decoded raises its exception to the caller instead of returning Nothing.
        If IO.File.Exists(localPath) Then
            Using fs As IO.FileStream = IO.File.OpenRead(localPath)
                Using img As Image = Image.FromStream(fs)
                    Return New Bitmap(img)
                End Using
            End Using
        End If

        Try
            Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            ' Resource names carry a namespace prefix, so the match is by suffix and ignores case;
            ' when several names match, the first one wins.
            Dim resourceName As String = asm.GetManifestResourceNames().FirstOrDefault(Function(n) n.EndsWith(fileName, StringComparison.OrdinalIgnoreCase))
            If Not String.IsNullOrEmpty(resourceName) Then
                Using stream As IO.Stream = asm.GetManifestResourceStream(resourceName)
                    If stream IsNot Nothing Then
                        Using img As Image = Image.FromStream(stream)
                            Return New Bitmap(img)
                        End Using
                    End If
                End Using
            End If
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts 16 to 512 pixels on each side with width and height differing by at most 2. A 32x33
    ''' image passes; 32x35 and 12x12 do not.
    ''' </summary>
    Private Shared Function IsUsableIconImage(img As Image) As Boolean
        If img Is Nothing Then Return False
        If img.Width < 16 OrElse img.Height < 16 Then Return False
        If img.Width > 512 OrElse img.Height > 512 Then Return False
        Return Math.Abs(img.Width - img.Height) <= 2
    End Function

    ''' <summary>
    ''' Order of preference: an app.ico file beside the executable, then two PNG assets turned into
    ''' 32-pixel icons. When all of them fail it returns Nothing and the form keeps its default
    ''' icon.
    ''' </summary>
    Private Shared Function LoadAppIcon() As Icon
        Try
            Dim appIcoPath = IO.Path.Combine(AppContext.BaseDirectory, "app.ico")
            If IO.File.Exists(appIcoPath) Then Return New Icon(appIcoPath)
        Catch
        End Try
        Dim markIcon = LoadTrayIconFromPng("sb-mark-clean.png", 32)
        If markIcon IsNot Nothing Then Return markIcon
        Return LoadTrayIconFromPng("tray-icon-blue.png", 32)
    End Function

    ''' <summary>
    ''' Returns a copy of the image trimmed to the smallest rectangle that holds all visibly opaque
    ''' pixels; the input image is not changed.
    ''' </summary>
    Private Shared Function CropTransparentBorders(src As Image) As Bitmap
        Dim bmp As New Bitmap(src)
        Dim minX As Integer = bmp.Width
        Dim minY As Integer = bmp.Height
        Dim maxX As Integer = -1
        Dim maxY As Integer = -1

        For y As Integer = 0 To bmp.Height - 1
            For x As Integer = 0 To bmp.Width - 1
                ' Pixels with alpha 10 or less count as transparent, so faint edge noise does not
                ' stop the crop.
                Dim a As Integer = bmp.GetPixel(x, y).A
                If a > 10 Then
                    If x < minX Then minX = x
                    If y < minY Then minY = y
                    If x > maxX Then maxX = x
                    If y > maxY Then maxY = y
                End If
            Next
        Next

        ' When no pixel passes the threshold, maxX stays at -1, below minX, and the uncropped copy
        ' is returned.
        If maxX < minX OrElse maxY < minY Then Return bmp

        ' FromLTRB treats right and bottom as exclusive, hence the +1. Opaque pixels spanning x 5
        ' to 20 give a crop 16 pixels wide.
        Dim rect As Rectangle = Rectangle.FromLTRB(minX, minY, maxX + 1, maxY + 1)
        Dim cropped As Bitmap = bmp.Clone(rect, Imaging.PixelFormat.Format32bppArgb)
        bmp.Dispose()
        Return cropped
    End Function

    ''' <summary>
    ''' Shows the menu brand entry as plain text with the main menu's current foreground colour.
    ''' That is why callers run it after a theme has been applied.
    ''' </summary>
    Private Sub UpdateBrandLogo()
        If MenuBrandLogo Is Nothing Then Return
        MenuBrandLogo.Image = Nothing
        MenuBrandLogo.DisplayStyle = ToolStripItemDisplayStyle.Text
        MenuBrandLogo.Text = "Shadow Ban Tracker"
        MenuBrandLogo.ForeColor = MenuMain.ForeColor
    End Sub

    ''' <summary>
    ''' Asks the window manager to draw a dark or light title bar to match the current theme.
    ''' Reading Handle here creates the window handle if it does not exist yet, which the
    ''' constructor relies on.
    ''' </summary>
    Private Sub ApplyTitleBarThemeForCurrentTheme()
        Try
            ' The attribute takes 1 for dark and 0 for light.
            Dim useDark As Integer = If(UiTheme.CurrentTheme = UiTheme.AppTheme.Dark, 1, 0)
            Dim valueSize As Integer = Marshal.SizeOf(GetType(Integer))
            DwmSetWindowAttribute(Handle, DWMWA_USE_IMMERSIVE_DARK_MODE, useDark, valueSize)
            DwmSetWindowAttribute(Handle, DWMWA_USE_IMMERSIVE_DARK_MODE_OLD, useDark, valueSize)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shows a borderless topmost popup in the bottom-right corner of the primary screen's working
    ''' area. It closes itself after 2.5 seconds and does not block.
    ''' </summary>
    Private Sub ShowThemedTrayNotification(title As String, message As String)
        Dim isDark As Boolean = UiTheme.CurrentTheme = UiTheme.AppTheme.Dark
        Dim popupBack = If(isDark, Color.FromArgb(23, 35, 56), Color.White)
        Dim borderColor = If(isDark, Color.FromArgb(42, 62, 99), Color.FromArgb(216, 221, 230))
        Dim titleColor = If(isDark, Color.FromArgb(242, 246, 255), Color.FromArgb(30, 34, 42))
        Dim textColor = If(isDark, Color.FromArgb(175, 194, 232), Color.FromArgb(96, 104, 120))

        Dim popup As New Form With {
            .FormBorderStyle = FormBorderStyle.None,
            .ShowInTaskbar = False,
            .StartPosition = FormStartPosition.Manual,
            .Size = New Size(320, 90),
            .TopMost = True,
            .BackColor = borderColor
        }

        Dim container As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = popupBack,
            .Padding = New Padding(12, 10, 12, 10)
        }
        Dim titleLabel As New Label With {
            .Text = title,
            .AutoSize = True,
            .ForeColor = titleColor,
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold),
            .Location = New Point(10, 8)
        }
        Dim messageLabel As New Label With {
            .Text = message,
            .AutoSize = False,
            .ForeColor = textColor,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular),
            .Location = New Point(10, 30),
            .Size = New Size(286, 45)
        }
        container.Controls.Add(titleLabel)
        container.Controls.Add(messageLabel)
        popup.Controls.Add(container)

        Dim screenArea As Rectangle = Screen.PrimaryScreen.WorkingArea
        ' 16-pixel margin from the working area's right and bottom edges. On a 1920x1040 working
        ' area the 320x90 popup lands at (1584, 934).
        popup.Location = New Point(screenArea.Right - popup.Width - 16, screenArea.Bottom - popup.Height - 16)

        ' A WinForms timer ticks on the UI thread, so the Tick handler can close and dispose the
        ' popup directly. The timer stops and disposes itself on its first tick, so the handler
        ' runs once.
        Dim closeTimer As New Timer With {.Interval = 2500}
        AddHandler closeTimer.Tick, Sub(sender, e)
                                        closeTimer.Stop()
                                        closeTimer.Dispose()
                                        popup.Close()
                                        popup.Dispose()
                                    End Sub

        ' Show, not ShowDialog, so the caller (OnFormClosing) goes on at once while the popup
        ' stays up.
        popup.Show()
        closeTimer.Start()
    End Sub

    ''' <summary>
    ''' Modal themed Yes/No confirmation owned by this form. Any result other than Yes, including
    ''' Cancel from the title-bar close, should be treated as No.
    ''' </summary>
    Private Function ShowThemedConfirmExit() As DialogResult
        Dim isDark As Boolean = UiTheme.CurrentTheme = UiTheme.AppTheme.Dark
        Dim popupBack = If(isDark, Color.FromArgb(14, 22, 36), Color.FromArgb(246, 248, 252))
        Dim cardBack = If(isDark, Color.FromArgb(23, 35, 56), Color.White)
        Dim borderColor = If(isDark, Color.FromArgb(42, 62, 99), Color.FromArgb(216, 221, 230))
        Dim titleColor = If(isDark, Color.FromArgb(242, 246, 255), Color.FromArgb(30, 34, 42))
        Dim textColor = If(isDark, Color.FromArgb(175, 194, 232), Color.FromArgb(96, 104, 120))
        Using popup As New Form With {
            .Text = "Confirm exit",
            .Size = New Size(400, 165),
            .StartPosition = FormStartPosition.CenterParent,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MaximizeBox = False,
            .MinimizeBox = False,
            .BackColor = popupBack
        }
            Dim cardPanel As New ModernPanel With {
                .Location = New Point(10, 10),
                .Size = New Size(364, 105),
                .BackColor = cardBack,
                .BorderColor = borderColor
            }
            Dim msg As New Label With {
                .Text = "Are you sure you want to exit Shadow Ban Tracker?",
                .AutoSize = False,
                .Size = New Size(336, 36),
                .Location = New Point(14, 12),
                .ForeColor = textColor,
                .Font = New Font("Segoe UI", 9.5F, FontStyle.Regular)
            }
            Dim btnYes As New Button With {
                .Text = "Yes",
                .Size = New Size(86, 28),
                .Location = New Point(178, 62),
                .DialogResult = DialogResult.Yes
            }
            Dim btnNo As New Button With {
                .Text = "No",
                .Size = New Size(86, 28),
                .Location = New Point(270, 62),
                .DialogResult = DialogResult.No
            }
            cardPanel.Controls.Add(msg)
            cardPanel.Controls.Add(btnYes)
            cardPanel.Controls.Add(btnNo)
            popup.Controls.Add(cardPanel)
            UiTheme.ApplyToForm(popup)
            popup.ForeColor = titleColor
            ' No is both the Enter and the Esc button and has the initial focus, so a stray key
            ' press never confirms the exit.
            popup.AcceptButton = btnNo
            popup.CancelButton = btnNo
            popup.ActiveControl = btnNo
            ' With Me as owner, CenterParent places the dialog over the main window.
            Return popup.ShowDialog(Me)
        End Using
    End Function

    ''' <summary>
    ''' Each check mark is set from CurrentTheme, not toggled, and the Nothing checks allow this to
    ''' run before the menu items exist.
    ''' </summary>
    Private Sub UpdateThemeMenuChecks()
        If MenuThemeLight IsNot Nothing Then MenuThemeLight.Checked = (UiTheme.CurrentTheme = UiTheme.AppTheme.Light)
        If MenuThemeDark IsNot Nothing Then MenuThemeDark.Checked = (UiTheme.CurrentTheme = UiTheme.AppTheme.Dark)
    End Sub

    ''' <summary>
    ''' Tray visibility follows the menu item's Checked state. The tooltip is rebuilt only when the
    ''' icon is being shown.
    ''' </summary>
    Private Sub OnToggleTrayIcon(sender As Object, e As EventArgs)
        TrayIcon.Visible = MenuToggleTray.Checked
        If TrayIcon.Visible Then RefreshTrayTooltip()
    End Sub

    ''' <summary>
    ''' Periodic refresh, so remaining-time text and bans whose IsActive has turned false show up
    ''' without any user action.
    ''' </summary>
    Private Sub OnTrayTimerTick(sender As Object, e As EventArgs)
        RefreshTrayTooltip()
        RefreshAccountList()
        RefreshBanSummary()
    End Sub

    ''' <summary>
    ''' Builds a header line plus one line per active ban and writes it to the tray icon text,
    ''' cutting it down when it is too long.
    ''' </summary>
    Private Sub RefreshTrayTooltip()
        Dim activeBans = TrackerData.ShadowBanRecords.Where(Function(r) r.IsActive).ToList()
        If activeBans.Count = 0 Then
            TrayIcon.Text = "Shadow Ban Tracker" & vbCrLf & "No active shadow bans"
            Return
        End If

        Dim lines As New List(Of String)
        lines.Add("Active Shadow Bans:")
        For Each b In activeBans
            Dim acc = TrackerData.Accounts.FirstOrDefault(Function(a) a.Id = b.AccountId)
            Dim displayName = GetBanDisplayName(acc, b)
            Dim gameName As String = ShadowBanRecord.GameDisplayName(b.Game)
            ' Each line reads name, game and remaining time separated by single spaces; several
            ' bans quickly pass the length cap below.
            lines.Add($"{displayName} {gameName} {b.TimeRemainingText}")
        Next
        Dim tooltip As String = String.Join(vbCrLf, lines)
        ' On .NET Framework NotifyIcon.Text accepts at most 63 characters and throws beyond that.
        ' 60 characters plus "..." is exactly 63.
        If tooltip.Length > 63 Then tooltip = tooltip.Substring(0, 60) & "..."
        TrayIcon.Text = tooltip
    End Sub

    ''' <summary>
    ''' A user close (title-bar X, Alt+F4) is cancelled and the window only hides while the tray
    ''' keeps running. Other reasons, such as the Application.Exit call in RunUpdateCheckAsync or a
    ''' system shutdown, continue to a real close.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
            ShowThemedTrayNotification("Shadow Ban Tracker", "App is still running in the system tray.")
            Return
        End If
        ' The base handler runs first, and the tray icon, timer and logos are released after it.
        ' TrayIcon.Visible is set to False before Dispose, which removes the icon from the
        ' notification area at once.
        MyBase.OnFormClosing(e)

        If TrayIcon IsNot Nothing Then
            TrayIcon.Visible = False
            TrayIcon.Dispose()
        End If
        If TrayTimer IsNot Nothing Then
            TrayTimer.Stop()
            TrayTimer.Dispose()
        End If
        If BrandLogoDark IsNot Nothing Then
            BrandLogoDark.Dispose()
            BrandLogoDark = Nothing
        End If
        If BrandLogoLight IsNot Nothing Then
            BrandLogoLight.Dispose()
            BrandLogoLight = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes every account to a UTF-8 CSV with a header row, and copies existing profile pictures
    ''' into a sibling folder named after the CSV. Any exception aborts the export with an error
    ''' message.
    ''' </summary>
    Private Sub OnExportAccounts(sender As Object, e As EventArgs)
        If TrackerData.Accounts.Count = 0 Then
            MessageBox.Show("No accounts to export.", "Export", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using dlg As New SaveFileDialog With {
            .Title = "Export accounts",
            .Filter = "CSV files (*.csv)|*.csv",
            .FileName = "ShadowBanTracker_Accounts.csv",
            .DefaultExt = "csv"
        }
            If dlg.ShowDialog() <> DialogResult.OK Then Return
            Try
                Dim csvPath As String = dlg.FileName
                ' For C:\x\accounts.csv the pictures go to C:\x\accounts_pictures.
                ' OnImportAccounts derives the same folder from the chosen file, so the CSV and
                ' folder must keep matching names.
                Dim picturesFolder As String = IO.Path.Combine(IO.Path.GetDirectoryName(csvPath), IO.Path.GetFileNameWithoutExtension(csvPath) & "_pictures")
                Dim pictureCount As Integer = 0
                Dim sb As New System.Text.StringBuilder()
                sb.AppendLine("Platform,Display Name,Email,Platform Password,Activision Email,Activision Password,Player Name,Player Level,Notes,ProfilePicture")
                For Each acc In TrackerData.Accounts
                    Dim picFileName As String = ""
                    If Not String.IsNullOrWhiteSpace(acc.ProfilePicturePath) AndAlso IO.File.Exists(acc.ProfilePicturePath) Then
                        If Not IO.Directory.Exists(picturesFolder) Then IO.Directory.CreateDirectory(picturesFolder)
                        Dim ext As String = IO.Path.GetExtension(acc.ProfilePicturePath)
                        ' The picture is renamed to the account Id plus its original extension,
                        ' and the CSV stores only that file name, not a path.
                        picFileName = acc.Id.ToString() & ext
                        IO.File.Copy(acc.ProfilePicturePath, IO.Path.Combine(picturesFolder, picFileName), True)
                        pictureCount += 1
                    End If
                    ' Column order must match the header and the field indexes 0 to 9 in
                    ' OnImportAccounts. Every value goes through CsvEscape, so embedded commas,
                    ' quotes and line breaks survive the round trip.
                    sb.AppendLine(CsvEscape(Account.PlatformDisplayName(acc.Platform)) & "," & CsvEscape(acc.DisplayName) & "," & CsvEscape(acc.AccountName) & "," & CsvEscape(acc.PlatformPassword) & "," & CsvEscape(acc.ActivisionEmail) & "," & CsvEscape(acc.ActivisionPassword) & "," & CsvEscape(acc.PlayerName) & "," & CsvEscape(acc.PlayerLevel) & "," & CsvEscape(acc.Notes) & "," & CsvEscape(picFileName))
                Next
                ' The file is written only after every row and picture copy has succeeded, so a
                ' failure during a picture copy leaves no new CSV, although pictures already
                ' copied stay in the folder.
                IO.File.WriteAllText(csvPath, sb.ToString(), System.Text.Encoding.UTF8)
                Dim msg = "Exported " & TrackerData.Accounts.Count & " account(s) to:" & vbCrLf & csvPath
                If pictureCount > 0 Then msg += vbCrLf & pictureCount & " profile picture(s) saved to:" & vbCrLf & picturesFolder
                MessageBox.Show(msg, "Export complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("Export failed: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads a CSV in the export's layout and adds each valid, non-duplicate row as a new account,
    ''' copying its picture into the app-data avatars folder. It saves once at the end and reports
    ''' imported and skipped counts.
    ''' </summary>
    Private Sub OnImportAccounts(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog With {
            .Title = "Import accounts",
            .Filter = "CSV files (*.csv)|*.csv",
            .DefaultExt = "csv"
        }
            If dlg.ShowDialog() <> DialogResult.OK Then Return
            Try
                Dim csvPath As String = dlg.FileName
                Dim picturesFolder As String = IO.Path.Combine(IO.Path.GetDirectoryName(csvPath), IO.Path.GetFileNameWithoutExtension(csvPath) & "_pictures")
                Dim localAvatarsFolder As String = IO.Path.Combine(Storage.GetAppDataFolder(), "avatars")
                ' The export quotes values that hold line breaks (such as multi-line notes), so a
                ' row goes on over the next line while its quotes are unbalanced.
                Dim rows As New List(Of String)
                For Each physicalLine In IO.File.ReadAllLines(csvPath, System.Text.Encoding.UTF8)
                    ' A physical line is appended to the previous row while that row holds an odd
                    ' number of quote characters. Doubled quotes inside a field add two and keep
                    ' the count's parity, so only an open quoted field continues.
                    If rows.Count > 0 AndAlso rows(rows.Count - 1).Count(Function(ch) ch = """"c) Mod 2 = 1 Then
                        rows(rows.Count - 1) &= vbCrLf & physicalLine
                    Else
                        rows.Add(physicalLine)
                    End If
                Next
                Dim lines = rows.ToArray()
                ' At least the header plus one data row are required.
                If lines.Length < 2 Then
                    MessageBox.Show("The file is empty or has no data rows.", "Import", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                Dim imported As Integer = 0
                Dim skipped As Integer = 0
                ' Index 0 is the header and is always skipped, whatever it contains.
                For i As Integer = 1 To lines.Length - 1
                    ' Whole-row trimming; blank rows are skipped without counting as skipped.
                    Dim line = lines(i).Trim()
                    If String.IsNullOrEmpty(line) Then Continue For
                    Dim fields = CsvParseLine(line)
                    ' Rows with fewer than three fields are skipped, because platform (0) and
                    ' email (2) are needed; later columns default to empty strings.
                    If fields.Length < 3 Then
                        skipped += 1
                        Continue For
                    End If
                    Dim accPlatform As Platform
                    ' Matching is case-insensitive, with a spaced and an unspaced spelling for two
                    ' of the platforms; any other value skips the row.
                    Dim platformStr = fields(0).Trim().ToLowerInvariant()
                    Select Case platformStr
                        Case "steam" : accPlatform = Platform.Steam
                        Case "battle.net", "battlenet" : accPlatform = Platform.BattleNet
                        Case "xbox game pass", "xboxgamepass" : accPlatform = Platform.XboxGamePass
                        Case Else
                            skipped += 1
                            Continue For
                    End Select
                    Dim displayName = If(fields.Length > 1, fields(1).Trim(), "")
                    Dim email = If(fields.Length > 2, fields(2).Trim(), "")
                    Dim platformPass = If(fields.Length > 3, fields(3).Trim(), "")
                    Dim actEmail = If(fields.Length > 4, fields(4).Trim(), "")
                    Dim actPass = If(fields.Length > 5, fields(5).Trim(), "")
                    Dim playerName = If(fields.Length > 6, fields(6).Trim(), "")
                    Dim playerLevel = If(fields.Length > 7, fields(7).Trim(), "")
                    Dim notes = If(fields.Length > 8, fields(8).Trim(), "")
                    Dim pictureFile = If(fields.Length > 9, fields(9).Trim(), "")
                    ' A row without an email is skipped, since the email is the key for the
                    ' duplicate check.
                    If String.IsNullOrEmpty(email) Then
                        skipped += 1
                        Continue For
                    End If
                    ' Rows already added earlier from this same file are in TrackerData.Accounts
                    ' too, so repeats inside one file are also skipped. The match is platform plus
                    ' email, ignoring case.
                    Dim duplicate = TrackerData.Accounts.Any(Function(a) a.Platform = accPlatform AndAlso String.Equals(a.AccountName, email, StringComparison.OrdinalIgnoreCase))
                    If duplicate Then
                        skipped += 1
                        Continue For
                    End If
                    Dim acc As New Account(accPlatform, email, displayName, notes) With {
                        .PlatformPassword = platformPass,
                        .ActivisionEmail = actEmail,
                        .ActivisionPassword = actPass,
                        .PlayerName = playerName,
                        .PlayerLevel = playerLevel
                    }
                    ' The picture is copied only when the named file exists in the sibling
                    ' pictures folder. It is renamed to the new account's Id, so it never
                    ' overwrites another account's avatar.
                    If Not String.IsNullOrEmpty(pictureFile) Then
                        Dim srcPic = IO.Path.Combine(picturesFolder, pictureFile)
                        If IO.File.Exists(srcPic) Then
                            If Not IO.Directory.Exists(localAvatarsFolder) Then IO.Directory.CreateDirectory(localAvatarsFolder)
                            Dim ext As String = IO.Path.GetExtension(pictureFile)
                            Dim destPic As String = IO.Path.Combine(localAvatarsFolder, acc.Id.ToString() & ext)
                            IO.File.Copy(srcPic, destPic, True)
                            acc.ProfilePicturePath = destPic
                        End If
                    End If
                    TrackerData.Accounts.Add(acc)
                    imported += 1
                Next
                ' If an exception stops the loop partway through, the accounts already added stay
                ' in memory but this Save is never reached for them.
                If imported > 0 Then
                    Storage.Save(TrackerData)
                    RefreshAccountList()
                    RefreshBanSummary()
                End If
                MessageBox.Show("Imported: " & imported & " account(s)" & vbCrLf & "Skipped (duplicate or invalid): " & skipped, "Import complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("Import failed: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Returns empty for null or empty input. A value containing a comma, quote, CR or LF is
    ''' wrapped in quotes with inner quotes doubled, e.g. He said "hi" becomes "He said ""hi""". Any
    ''' other value is returned unchanged.
    ''' </summary>
    Private Shared Function CsvEscape(value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        If value.Contains(","c) OrElse value.Contains(""""c) OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) Then
            Return """" & value.Replace("""", """""") & """"
        End If
        Return value
    End Function

    ''' <summary>
    ''' Splits one logical CSV row into fields, undoing CsvEscape. The row a,"b,c","d""e" gives a,
    ''' then b,c, then d"e.
    ''' </summary>
    Private Shared Function CsvParseLine(line As String) As String()
        Dim fields As New List(Of String)
        Dim current As New System.Text.StringBuilder()
        Dim inQuotes As Boolean = False
        For i As Integer = 0 To line.Length - 1
            Dim c As Char = line(i)
            If inQuotes Then
                If c = """"c Then
                    ' Inside quotes, a doubled quote is a literal quote and the extra character is
                    ' skipped; a single quote closes the quoted section.
                    If i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                        current.Append(""""c)
                        i += 1
                    Else
                        inQuotes = False
                    End If
                Else
                    current.Append(c)
                End If
            Else
                ' An opening quote is recognized anywhere in an unquoted field, not only at its
                ' start, and the quote characters themselves are never copied into the field.
                If c = """"c Then
                    inQuotes = True
                ElseIf c = ","c Then
                    fields.Add(current.ToString())
                    current.Clear()
                Else
                    current.Append(c)
                End If
            End If
        Next
        ' The final field is always added, so a trailing comma gives a trailing empty field and an
        ' empty line gives one empty field.
        fields.Add(current.ToString())
        Return fields.ToArray()
    End Function

    ''' <summary>
    ''' Works on a fresh copy from Storage. Only when activation succeeds does that copy replace
    ''' TrackerData and the account list get refreshed.
    ''' </summary>
    Private Sub OnManageLicense(sender As Object, e As EventArgs)
        Dim data = Storage.Load()
        If LicenseService.PromptAndActivateLicense(data) Then
            Me.TrackerData = data
            RefreshAccountList()
            MessageBox.Show("License activated successfully.", "License", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Calls the license service first. The locally saved license fields are cleared and saved only
    ''' if it reports success; otherwise storage is untouched.
    ''' </summary>
    Private Sub OnDeactivateDevice(sender As Object, e As EventArgs)
        Dim data = Storage.Load()
        Dim ok = LicenseService.DeactivateCurrentDevice(data)
        If Not ok Then
            MessageBox.Show("Could not deactivate this device right now.", "License", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Status, key and both timestamps are reset together, with DateTime.MinValue as the reset
        ' value for the dates, before the data is saved and adopted as TrackerData.
        data.LicenseStatus = "deactivated"
        data.LicenseKey = ""
        data.LicenseValidUntilUtc = DateTime.MinValue
        data.LicenseLastValidatedUtc = DateTime.MinValue
        Storage.Save(data)
        Me.TrackerData = data
        RefreshAccountList()
        MessageBox.Show("This device was deactivated for your license. Saved key was cleared, and you can enter a different key when prompted.", "License", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' After confirmation, deletes the selected account and every ban record with its Id, then
    ''' saves and refreshes.
    ''' </summary>
    Private Sub OnRemoveAccount(sender As Object, e As EventArgs)
        Dim acc = GetSelectedAccount()
        If acc Is Nothing Then
            MessageBox.Show("Select an account first.", "Remove", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If MessageBox.Show("Remove '" & acc.DisplayName & "' and all its shadow ban history?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        TrackerData.Accounts.Remove(acc)
        ' Records are matched by AccountId, so no orphaned records for this account remain.
        TrackerData.ShadowBanRecords.RemoveAll(Function(r) r.AccountId = acc.Id)
        Storage.Save(TrackerData)
        RefreshAccountList()
        RefreshBanSummary()
    End Sub

    ''' <summary>
    ''' Loads data and sets the theme before InitializeComponent, then themes the form, sets the
    ''' icon, logo and title bar, and fills the account list. Work that needs the shown window is
    ''' deferred to the Shown handler.
    ''' </summary>
    Public Sub New()
        TrackerData = Storage.Load()
        ' The stored theme name is parsed before any control exists, so CurrentTheme is already
        ' right when UiTheme.ApplyToForm runs after InitializeComponent.
        UiTheme.SetTheme(UiTheme.ParseTheme(TrackerData.ThemeName))
        InitializeComponent()
        UiTheme.ApplyToForm(Me)
        Dim appIcon = LoadAppIcon()
        If appIcon IsNot Nothing Then Icon = appIcon
        UpdateBrandLogo()
        ApplyTitleBarThemeForCurrentTheme()
        RefreshAccountList()
        ' RefreshBanSummary reads PanelBans' client width for wrapping, so running it in Shown
        ' uses the laid-out panel size. The title bar theme is applied again now that the window
        ' is on screen.
        AddHandler Shown, Sub(s, ev)
                              RefreshBanSummary()
                              ApplyTitleBarThemeForCurrentTheme()
                              ' The flag is cleared before the check is queued, so the startup
                              ' check runs at most once even if Shown fires again.
                              If UpdateService.StartupCheckRequested Then
                                  UpdateService.StartupCheckRequested = False
                                  ' BeginInvoke queues the check behind the current message, so
                                  ' the window finishes showing before the update check starts.
                                  BeginInvoke(New MethodInvoker(Async Sub()
                                                                    Await RunUpdateCheckAsync(isManual:=False)
                                                                End Sub))
                              End If
                          End Sub
    End Sub

    ''' <summary>
    ''' A manual check shows a message for every outcome, including no update and failure.
    ''' </summary>
    Private Async Sub OnCheckForUpdates(sender As Object, e As EventArgs)
        Await RunUpdateCheckAsync(isManual:=True)
    End Sub

    ''' <summary>
    ''' Runs the update check off the UI thread, stamps LastUpdateCheckUtc, and if an update exists
    ''' asks, downloads, launches the installer and exits. Automatic checks stay silent unless an
    ''' update is actually available.
    ''' </summary>
    Private Async Function RunUpdateCheckAsync(isManual As Boolean) As Task
        Dim data = Storage.Load()
        ' An empty or blank stored channel means "stable".
        Dim channel As String = If(String.IsNullOrWhiteSpace(data.UpdateChannel), "stable", data.UpdateChannel)
        Dim current As String = UpdateService.GetCurrentVersion()
        Dim info As UpdateService.UpdateInfo = Nothing

        ' The network call runs on the thread pool and writes its result into the captured
        ' variable. After the Await, execution is back on the UI thread, so the controls can be
        ' touched.
        Await Task.Run(Sub() info = UpdateService.CheckForUpdate(channel, current))
        ' Loaded again, since the user may have saved changes while the check ran.
        data = Storage.Load()
        ' The check time is saved even when info is Nothing, so failed checks are stamped too.
        data.LastUpdateCheckUtc = DateTime.UtcNow
        Storage.Save(data)
        Me.TrackerData = data
        RefreshAccountList()

        ' Nothing means the check itself failed, which is different from "no update available".
        If info Is Nothing Then
            If isManual Then
                MessageBox.Show("Could not check for updates right now.", "Updates", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return
        End If

        If Not info.UpdateAvailable Then
            If isManual Then
                MessageBox.Show("You are already on the latest version.", "Updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return
        End If

        Dim msg = "Version " & info.Version & " is available." & vbCrLf & vbCrLf &
                  If(String.IsNullOrWhiteSpace(info.Notes), "Do you want to download and install now?", info.Notes & vbCrLf & vbCrLf & "Download and install now?")
        Dim answer = MessageBox.Show(msg, "Update available", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
        If answer <> DialogResult.Yes Then Return

        Try
            Dim installerPath As String = Nothing
            ' The download and its verification also run on the thread pool. A blank or missing
            ' path is turned into an exception so it reaches the same error message as any other
            ' failure.
            Await Task.Run(Sub() installerPath = UpdateService.DownloadInstallerAndVerify(info))
            If String.IsNullOrWhiteSpace(installerPath) OrElse Not IO.File.Exists(installerPath) Then
                Throw New IO.FileNotFoundException("Installer download failed.")
            End If
            ' UseShellExecute lets the shell start the installer file directly.
            Process.Start(New ProcessStartInfo With {
                .FileName = installerPath,
                .UseShellExecute = True
            })
            MessageBox.Show("Installer launched. The app will close now.", "Update", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The tray icon is hidden before exiting. Application.Exit closes the form with a
            ' non-user reason, so OnFormClosing performs a real shutdown instead of hiding to the
            ' tray.
            TrayIcon.Visible = False
            Application.Exit()
        Catch ex As Exception
            MessageBox.Show("Update failed: " & ex.Message, "Update error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

End Class
