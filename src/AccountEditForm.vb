' Edits or creates an account entry inside a shared TrackerData, validates the form and writes the
' result back through Storage.Save when the user saves. The constructor fills the controls from an
' existing Account or leaves them empty for a new one, then wires Save, Fetch, Grab level and the
' password toggles to their handlers. A fetch runs in a separate modeless form, and its FormClosed
' handler records the ban results in form fields. For an existing account it writes shadow ban
' records at once; for a new one it leaves them on ShadowBanDetected and DetectedShadowBanGames.
' OnSave later reads those fetch fields, and the level button loops through screen capture, OCR
' and a preview dialog until the user accepts or cancels.
Option Strict On
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class AccountEditForm
    ''' <summary>
    ''' Nothing when adding a new account. The callers of the two methods that write shadow ban
    ''' records check this first, because a new entry has no Id in TrackerData until OnSave adds it.
    ''' </summary>
    Private EditingAccount As Account
    ''' <summary>
    ''' Shared data that OnSave and the shadow ban methods change in place and pass to Storage.Save.
    ''' </summary>
    Private TrackerData As TrackerData
    ''' <summary>
    ''' Path of the picture currently previewed. It may point at any file the user chose, and OnSave
    ''' copies it into storage only when it differs from the account's saved path.
    ''' </summary>
    Private SelectedImagePath As String
    ' Stores the banned/shadowbanned state from the most recent Fetch Info run.
    Private _fetchedIsBanned As Boolean
    Private _fetchedIsShadowBanned As Boolean
    ''' <summary>
    ''' True only after a fetch succeeded in this dialog. OnSave overwrites IsPermanentlyBanned only
    ''' then, so saving without fetching keeps the account's stored ban flag.
    ''' </summary>
    Private _fetchWasPerformed As Boolean
    ''' <summary>
    ''' Set when a fetch or a manual choice finds a shadow ban. For an existing account it is reset
    ''' to False after the records are written or skipped, so it stays True only when EditingAccount
    ''' is Nothing.
    ''' </summary>
    Public Property ShadowBanDetected As Boolean
    ''' <summary>
    ''' Holds the fetch form's game list text, or the display name of the game picked in the manual
    ''' fallback.
    ''' </summary>
    Public Property DetectedShadowBanGames As String
    ''' <summary>
    ''' Id of the account written by OnSave, set just before the dialog closes with OK.
    ''' </summary>
    Public Property SavedAccountId As Guid
    ''' <summary>
    ''' Creates the controls first, then themes them, then wires handlers, so every control exists
    ''' before it is themed or filled.
    ''' </summary>
    Public Sub New(ByVal account As Account, ByVal data As TrackerData)
        Me.EditingAccount = account
        Me.TrackerData = data
        Me.InitializeComponent()
        UiTheme.ApplyToForm(Me)

        AddHandler Me.BtnBrowsePic.Click, AddressOf Me.OnBrowsePicture
        AddHandler Me.BtnSave.Click, AddressOf Me.OnSave
        AddHandler Me.BtnCancel.Click, AddressOf Me.BtnCancel_Click
        AddHandler Me.BtnShowPlatPass.Click, AddressOf Me.OnTogglePlatformPassword
        AddHandler Me.BtnShowActPass.Click, AddressOf Me.OnToggleActivisionPassword
        AddHandler Me.BtnFetchInfo.Click, AddressOf Me.OnFetchInfo
        AddHandler Me.BtnGrabLevel.Click, AddressOf Me.OnGrabLevel
        If account IsNot Nothing Then
            Me.Text = "Edit account"
            ' The platform combo is indexed by the numeric Platform value and OnSave casts the
            ' index back, so the combo's items must stay in Platform enum order.
            Me.ComboPlatform.SelectedIndex = CInt(account.Platform)
            Me.TextAccountName.Text = account.AccountName
            Me.TextPlatformPassword.Text = account.PlatformPassword
            Me.TextDisplayName.Text = account.DisplayName
            Me.TextNotes.Text = account.Notes
            Me.TextActivisionEmail.Text = account.ActivisionEmail
            Me.TextActivisionPassword.Text = account.ActivisionPassword
            Me.TextPlayerName.Text = account.PlayerName
            Me.TextPlayerLevel.Text = account.PlayerLevel
            Me.SelectedImagePath = account.ProfilePicturePath
            ' Shows the stored picture; a missing or unreadable file just leaves the box empty.
            Me.LoadProfileImage()
        Else
            Me.Text = "Add account"
            ' New entries start on the first platform with no picture.
            Me.ComboPlatform.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' Reads the whole file into memory and copies the decoded image into a new Bitmap. An image
    ''' made by Image.FromStream needs its stream for its whole lifetime, and the copy removes that
    ''' tie, so neither the file nor the memory stream stays open while the picture is shown.
    ''' </summary>
    Private Sub LoadProfileImage()
        ' The picture shown before is replaced below, so its bitmap is freed here.
        Me.PictureProfile.Image?.Dispose()
        ' An empty path or a missing file clears the preview without raising an error.
        If String.IsNullOrWhiteSpace(Me.SelectedImagePath) OrElse Not File.Exists(Me.SelectedImagePath) Then
            Me.PictureProfile.Image = Nothing
            Return
        End If
        Try
            Dim bytes As Byte() = File.ReadAllBytes(Me.SelectedImagePath)

            Using ms As New MemoryStream(bytes)
                Using temp As Image = Image.FromStream(ms)
                    Me.PictureProfile.Image = New Bitmap(temp)
                End Using
            End Using
        Catch

            ' Any read or decode failure, such as a non-image file, ends with an empty preview
            ' instead of an error.
            Me.PictureProfile.Image = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' UseSystemPasswordChar overrides PasswordChar, so both are switched. A PasswordChar of
    ''' ChrW(0) shows plain text once the system mask is off, and the button caption names the next
    ''' action.
    ''' </summary>
    Private Sub OnTogglePlatformPassword(ByVal sender As Object, ByVal e As EventArgs)
        If Me.TextPlatformPassword.UseSystemPasswordChar Then
            Me.TextPlatformPassword.UseSystemPasswordChar = False
            Me.TextPlatformPassword.PasswordChar = ChrW(0)
            Me.BtnShowPlatPass.Text = "Hide"
        Else
            Me.TextPlatformPassword.UseSystemPasswordChar = True
            Me.TextPlatformPassword.PasswordChar = "*"c
            Me.BtnShowPlatPass.Text = "Show"
        End If
    End Sub
    ''' <summary>
    ''' Same toggle as the platform password, applied to the second password box.
    ''' </summary>
    Private Sub OnToggleActivisionPassword(ByVal sender As Object, ByVal e As EventArgs)
        If Me.TextActivisionPassword.UseSystemPasswordChar Then
            Me.TextActivisionPassword.UseSystemPasswordChar = False
            Me.TextActivisionPassword.PasswordChar = ChrW(0)
            Me.BtnShowActPass.Text = "Hide"
        Else
            Me.TextActivisionPassword.UseSystemPasswordChar = True
            Me.TextActivisionPassword.PasswordChar = "*"c
            Me.BtnShowActPass.Text = "Show"
        End If
    End Sub
    Private Sub OnFetchInfo(ByVal sender As Object, ByVal e As EventArgs)
        Me.StartFetchInfo()
    End Sub

    ''' <summary>
    ''' Needs the email and password, while the player name may be blank. The fetch form is shown
    ''' modeless with Show(Me), so this method returns at once; every result is handled in the
    ''' FormClosed lambda, which also disposes the fetch form.
    ''' </summary>
    Private Sub StartFetchInfo()
        Dim actEmail As String = Me.TextActivisionEmail.Text?.Trim()
        Dim actPassword As String = Me.TextActivisionPassword.Text
        Dim playerName As String = Me.TextPlayerName.Text?.Trim()
        If String.IsNullOrWhiteSpace(actEmail) OrElse String.IsNullOrWhiteSpace(actPassword) Then
            MessageBox.Show("Please fill in the Activision email and password first.", "Fetch info", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim fetchForm As New FetchPlayerInfoForm(actEmail, actPassword, playerName, True)
        ' Runs once when the fetch form closes, whatever the outcome. Success updates the name and
        ' ban fields, and failure goes to OfferManualFetchFallback.
        AddHandler fetchForm.FormClosed, Sub(s, ev)
                                             If fetchForm.FetchSucceeded Then
                                                 ' A non-empty fetched name replaces what the user
                                                 ' typed; an empty one leaves the box as it was.
                                                 If Not String.IsNullOrEmpty(fetchForm.ResultPlayerName) Then
                                                     Me.TextPlayerName.Text = fetchForm.ResultPlayerName
                                                 End If

                                                 ' When the name came back masked, the user is asked
                                                 ' to supply or confirm it. Choosing No focuses and
                                                 ' selects the box for retyping but changes nothing
                                                 ' by itself.
                                                 If fetchForm.ResultPlayerNameMasked Then
                                                     If String.IsNullOrWhiteSpace(Me.TextPlayerName.Text) Then
                                                         MessageBox.Show("Activision masked the player ID on this fetch. Please type or confirm the player name manually before saving.", "Player name masked", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                         Me.TextPlayerName.Focus()
                                                     Else
                                                         Dim keepMasked = MessageBox.Show("Activision masked the player ID on this fetch." & vbCrLf & vbCrLf &
                                                                                          "Keep the existing player name: " & Me.TextPlayerName.Text & " ?",
                                                                                          "Player name masked",
                                                                                          MessageBoxButtons.YesNo,
                                                                                          MessageBoxIcon.Question)
                                                         If keepMasked = DialogResult.No Then
                                                             Me.TextPlayerName.Focus()
                                                             Me.TextPlayerName.SelectAll()
                                                         End If
                                                     End If
                                                 End If
                                                 ' OnSave reads _fetchWasPerformed and
                                                 ' _fetchedIsBanned to decide whether to apply the
                                                 ' permanent ban flag.
                                                 Me._fetchWasPerformed = True
                                                 Me._fetchedIsBanned = fetchForm.ResultIsBanned
                                                 Me._fetchedIsShadowBanned = fetchForm.ResultIsShadowBanned
                                                 If fetchForm.ResultIsBanned Then
                                                     MessageBox.Show("This account appears to be PERMANENTLY BANNED on Activision.",
                                                                     "Ban detected", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                 End If
                                                 ' For an existing account the records are written at
                                                 ' once. For a new one the result waits on the public
                                                 ' properties, because there is no account in
                                                 ' TrackerData yet.
                                                 If fetchForm.ResultIsShadowBanned Then
                                                     Me.ShadowBanDetected = True
                                                     Me.DetectedShadowBanGames = fetchForm.ResultShadowBanGames
                                                     If Me.EditingAccount IsNot Nothing Then
                                                         Me.ProcessShadowBanImmediatelyAfterFetch()
                                                     End If
                                                 Else
                                                     Me.ShadowBanDetected = False
                                                     Me.DetectedShadowBanGames = ""

                                                     ' Removing records needs all three conditions: a
                                                     ' confirmed status, no permanent ban and no shadow
                                                     ' ban. Example: a confirmed status with
                                                     ' ResultIsBanned True makes this False, so the
                                                     ' ElseIf below shows the unchanged message and
                                                     ' removes nothing.
                                                     Dim confirmedClean As Boolean = fetchForm.ResultBanStatusConfirmed AndAlso
                                                                    Not fetchForm.ResultIsBanned AndAlso
                                                                    Not fetchForm.ResultIsShadowBanned
                                                     If Me.EditingAccount IsNot Nothing AndAlso confirmedClean Then
                                                         ' An empty or masked name means the fetch may not
                                                         ' have identified this player, so removal then needs
                                                         ' the user's explicit consent.
                                                         Dim hasUsablePlayerIdentity As Boolean =
                                                             Not String.IsNullOrWhiteSpace(fetchForm.ResultPlayerName) AndAlso
                                                             Not fetchForm.ResultPlayerNameMasked

                                                         If hasUsablePlayerIdentity Then
                                                             Me.RemoveActiveShadowBansIfFetchIsClean()
                                                         Else
                                                             Dim allowCleanRemovalWithMaskedPlayer = MessageBox.Show("Fetch returned a confirmed CLEAN ban status, but Activision masked the player ID/name." & vbCrLf & vbCrLf &
                                                                                                                     "Do you want to remove active shadow ban records for this account now?",
                                                                                                                     "Confirmed clean - masked player ID",
                                                                                                                     MessageBoxButtons.YesNo,
                                                                                                                     MessageBoxIcon.Question)
                                                             If allowCleanRemovalWithMaskedPlayer = DialogResult.Yes Then
                                                                 Me.RemoveActiveShadowBansIfFetchIsClean()
                                                             End If
                                                         End If
                                                     ElseIf Me.EditingAccount IsNot Nothing Then
                                                         ' An unconfirmed status offers a retry. A confirmed
                                                         ' status that still failed the check above, which
                                                         ' here can only mean a permanent ban, just reports
                                                         ' that the records were kept.
                                                         If Not fetchForm.ResultBanStatusConfirmed Then
                                                             Dim retryFetch = MessageBox.Show("Ban status could not be fully confirmed, so " &
                                                                                              "existing active shadow ban records were left unchanged." & vbCrLf & vbCrLf &
                                                                                              "Do you want to retry fetch now?",
                                                                                              "Shadow ban status not confirmed",
                                                                                              MessageBoxButtons.YesNo,
                                                                                              MessageBoxIcon.Warning)
                                                             If retryFetch = DialogResult.Yes Then
                                                                 ' BeginInvoke queues the new fetch behind the
                                                                 ' current handler, so this handler finishes and
                                                                 ' disposes the old fetch form before the next one
                                                                 ' opens.
                                                                 Me.BeginInvoke(CType(Sub() Me.StartFetchInfo(), MethodInvoker))
                                                             End If
                                                         Else
                                                             MessageBox.Show("Ban status was not fully confirmed, so existing active shadow ban records were left unchanged.",
                                                                             "Shadow ban unchanged",
                                                                             MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                         End If
                                                     End If
                                                 End If
                                             End If
                                             If Not fetchForm.FetchSucceeded Then
                                                 OfferManualFetchFallback()
                                             End If
                                             ' Disposed here because the fetch form was shown
                                             ' modeless and nothing else disposes it.
                                             fetchForm.Dispose()
                                         End Sub
        fetchForm.Show(Me)
    End Sub

    ''' <summary>
    ''' Lets the user set the result by hand after a failed fetch: Yes records no shadow ban, No
    ''' asks for a game and records a shadow ban, and Cancel leaves everything as it was. It never
    ''' touches the permanent ban fields read by OnSave.
    ''' </summary>
    Private Sub OfferManualFetchFallback()
        Dim selection = MessageBox.Show(
            "Fetch did not complete. Activision may still be blocking this attempt." & vbCrLf & vbCrLf &
            "Choose a manual result now?" & vbCrLf & "Yes = Mark CLEAN" & vbCrLf & "No = Mark SHADOW BANNED" & vbCrLf & "Cancel = Keep unchanged",
            "Fetch fallback",
            MessageBoxButtons.YesNoCancel,
            MessageBoxIcon.Question)
        If selection = DialogResult.Cancel Then Return

        If selection = DialogResult.Yes Then
            Me.ShadowBanDetected = False
            Me.DetectedShadowBanGames = ""
            If Me.EditingAccount IsNot Nothing Then
                ' Checked here so the user gets a message when there is nothing to remove, since
                ' RemoveActiveShadowBansIfFetchIsClean returns silently when nothing matches.
                If Me.TrackerData.ShadowBanRecords.Any(Function(r) r.AccountId = Me.EditingAccount.Id AndAlso r.IsActive) Then
                    RemoveActiveShadowBansIfFetchIsClean()
                Else
                    MessageBox.Show("No active shadow ban records were found for this account.", "Manual clean", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                MessageBox.Show("Marked as clean for this account entry.", "Manual clean", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return
        End If

        ' The dialog label uses the typed display name, falling back to the account name box.
        Dim gameIdx As Integer = PickGameForShadowBan(If(Not String.IsNullOrWhiteSpace(Me.TextDisplayName.Text), Me.TextDisplayName.Text, Me.TextAccountName.Text))
        ' A value of -1 means the user skipped, which leaves the properties unchanged.
        If gameIdx >= 0 Then
            ' The combo index is cast directly to Game, which relies on PickGameForShadowBan
            ' listing its items in Game's numeric order.
            Dim selectedGame = CType(gameIdx, Game)
            Dim gameLabel = ShadowBanRecord.GameDisplayName(selectedGame)
            Me.ShadowBanDetected = True
            Me.DetectedShadowBanGames = gameLabel
            ' For an existing account the pick is written at once; for a new entry only the public
            ' properties carry it.
            If Me.EditingAccount IsNot Nothing Then
                ProcessShadowBanImmediatelyAfterFetch()
            Else
                MessageBox.Show("Manual shadow ban result saved. It will be recorded when you save this account.", "Manual shadow ban", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes every active shadow ban record of the edited account, collecting the game names
    ''' first because they are gone after RemoveAll. The data is saved here, outside OnSave, so
    ''' pressing Cancel afterwards does not bring the records back in memory. Callers must have
    ''' checked that EditingAccount is not Nothing.
    ''' </summary>
    Private Sub RemoveActiveShadowBansIfFetchIsClean()
        Dim accountId = Me.EditingAccount.Id
        Dim activeClears = Me.TrackerData.ShadowBanRecords _
            .Where(Function(r) r.AccountId = accountId AndAlso r.IsActive) _
            .ToList()

        ' No active record means no save and no message.
        If activeClears.Count = 0 Then
            Return
        End If

        ' Distinct keeps one name per game when several active records exist for the same game.
        Dim clearedGameNames = activeClears.Select(Function(r) ShadowBanRecord.GameDisplayName(r.Game)).Distinct().ToList()
        ' Uses the same predicate as the query above, so exactly the listed records are removed.
        Me.TrackerData.ShadowBanRecords.RemoveAll(Function(r) r.AccountId = accountId AndAlso r.IsActive)
        Storage.Save(Me.TrackerData)

        Dim accountLabel = If(Not String.IsNullOrWhiteSpace(Me.EditingAccount.DisplayName),
                              Me.EditingAccount.DisplayName,
                              Me.EditingAccount.AccountName)

        MessageBox.Show(
            "Fetch found no active shadow ban for " & accountLabel & "." & vbCrLf & vbCrLf &
            "Removed active shadow ban record(s): " & String.Join(", ", clearedGameNames),
            "Shadow ban cleared",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Turns the detected game list into active ShadowBanRecord entries for the edited account. It
    ''' adds a record only where that game has no active record yet, so running it twice for the
    ''' same games adds nothing the second time. New records share one timestamp, the data is saved
    ''' only when something was added, and the public result properties are cleared at the end so
    ''' the result is not applied again.
    ''' </summary>
    Private Sub ProcessShadowBanImmediatelyAfterFetch()
        Dim accountId = Me.EditingAccount.Id
        Dim accountLabel = If(Not String.IsNullOrWhiteSpace(Me.EditingAccount.DisplayName), Me.EditingAccount.DisplayName, Me.EditingAccount.AccountName)
        Dim gamesFromFetch = ParseDetectedGames(Me.DetectedShadowBanGames)
        ' An empty or unrecognized list falls back to asking the user, and Skip clears the result
        ' and writes nothing.
        If gamesFromFetch.Count = 0 Then
            Dim gameIdx As Integer = PickGameForShadowBan(accountLabel)
            If gameIdx < 0 Then
                Me.ShadowBanDetected = False
                Me.DetectedShadowBanGames = ""
                Return
            End If
            gamesFromFetch.Add(CType(gameIdx, Game))
        End If

        Dim recordedGames As New List(Of String)
        Dim alreadyActiveGames As New List(Of String)
        ' One timestamp for the whole batch, so all records from one fetch carry the same date.
        Dim matchDate As DateTime = DateTime.Now

        For Each gameItem In gamesFromFetch
            Dim existing = Me.TrackerData.ShadowBanRecords.FirstOrDefault(
                Function(r) r.AccountId = accountId AndAlso
                            r.Game = gameItem AndAlso
                            r.IsActive)

            ' Example: games A and B detected with A already active puts B in recordedGames and A
            ' in alreadyActiveGames.
            If existing IsNot Nothing Then
                alreadyActiveGames.Add(ShadowBanRecord.GameDisplayName(gameItem))
            Else
                Dim rec = New ShadowBanRecord(accountId, gameItem, matchDate, "Auto-detected from Activision ban appeal page")
                Me.TrackerData.ShadowBanRecords.Add(rec)
                recordedGames.Add(ShadowBanRecord.GameDisplayName(gameItem))
            End If
        Next

        ' The save is skipped when every game was already active, because nothing changed.
        If recordedGames.Count > 0 Then
            Storage.Save(Me.TrackerData)
        End If

        Dim summary = "Fetch result applied for " & accountLabel & "." & vbCrLf & vbCrLf
        If recordedGames.Count > 0 Then
            summary &= "Recorded shadow ban on: " & String.Join(", ", recordedGames) & vbCrLf
        End If
        If alreadyActiveGames.Count > 0 Then
            summary &= "Already active on: " & String.Join(", ", alreadyActiveGames) & vbCrLf
        End If
        ' Trim drops the trailing line break left by the last list line.
        MessageBox.Show(summary.Trim(), "Shadow ban update", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Me.ShadowBanDetected = False
        Me.DetectedShadowBanGames = ""
    End Sub

    ''' <summary>
    ''' Splits on commas, trims and upper-cases each part, and keeps only the four known tokens.
    ''' Duplicates are dropped and first-seen order is kept. Example: one known token written twice
    ''' in different case plus an unknown word gives a list with one Game, and null or blank input
    ''' gives an empty list.
    ''' </summary>
    Private Shared Function ParseDetectedGames(detectedGames As String) As List(Of Game)
        Dim result As New List(Of Game)
        If String.IsNullOrWhiteSpace(detectedGames) Then Return result

        Dim tokens As String() = detectedGames.Split({","c}, StringSplitOptions.None)
        For Each tokenRaw In tokens
            Select Case tokenRaw.Trim().ToUpperInvariant()
                Case "DMZ"
                    If Not result.Contains(Game.DMZ) Then result.Add(Game.DMZ)
                Case "MW3"
                    If Not result.Contains(Game.MW3) Then result.Add(Game.MW3)
                Case "BO6"
                    If Not result.Contains(Game.BO6) Then result.Add(Game.BO6)
                Case "BO7"
                    If Not result.Contains(Game.BO7) Then result.Add(Game.BO7)
            End Select
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds a small modal dialog in code and returns the chosen combo index, or -1 when the user
    ''' skips or closes it. AcceptButton and CancelButton map Enter to Record and Esc to Skip. The
    ''' item order here defines the index that callers cast to Game.
    ''' </summary>
    Private Shared Function PickGameForShadowBan(ByVal playerName As String) As Integer
        Using dlg As New Form With {
        .Text = "Shadow ban detected",
        .Size = New Size(340, 200),
        .StartPosition = FormStartPosition.CenterParent,
        .FormBorderStyle = FormBorderStyle.FixedDialog,
        .MaximizeBox = False,
        .MinimizeBox = False
    }
            Dim lbl As New Label With {
            .Text = "Shadow ban detected for " & playerName & "." & vbCrLf & "Which game is it for?",
            .AutoSize = True,
            .Location = New Point(20, 15)
        }
            Dim combo As New ComboBox With {
            .Location = New Point(20, 60),
            .Size = New Size(280, 23),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
            combo.Items.AddRange(New Object() {"DMZ", "MW3", "BO6", "BO7"})
            ' Preselecting the first item means Record always returns an index from 0 to 3.
            combo.SelectedIndex = 0

            Dim btnRecord As New Button With {
            .Text = "Record",
            .Location = New Point(20, 100),
            .Size = New Size(90, 28),
            .DialogResult = DialogResult.OK
        }
            Dim btnSkip As New Button With {
            .Text = "Skip",
            .Location = New Point(118, 100),
            .Size = New Size(90, 28),
            .DialogResult = DialogResult.Cancel
        }

            dlg.AcceptButton = btnRecord
            dlg.CancelButton = btnSkip
            dlg.Controls.AddRange(New Control() {lbl, combo, btnRecord, btnSkip})
            UiTheme.ApplyToForm(dlg)

            If dlg.ShowDialog() = DialogResult.OK Then
                Return combo.SelectedIndex
            End If
            Return -1
        End Using
    End Function

    ''' <summary>
    ''' DialogResult Cancel tells the opener that OnSave did not run, although the fetch handlers
    ''' may already have changed and saved shadow ban records.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Outcome of the OCR preview dialog, read by the loop in OnGrabLevel.
    ''' </summary>
    Private Enum OcrPreviewAction
        Accept
        Retry
        Cancel
    End Enum

    ''' <summary>
    ''' A mutable holder, so the button lambdas can set the outcome and level that the function
    ''' returns after the dialog closes.
    ''' </summary>
    Private Class OcrPreviewResult
        Public Property Action As OcrPreviewAction
        Public Property LevelValue As String
    End Class

    ''' <summary>
    ''' Shows the captured image, the raw OCR text and an editable level box, then returns which
    ''' button was pressed. The result starts as Cancel, so closing the window from its title bar
    ''' counts as Cancel. The buttons carry no DialogResult, so each handler sets the result and
    ''' closes the dialog itself.
    ''' </summary>
    Private Shared Function ShowOcrPreview(ByVal captured As Bitmap, ByVal ocrText As String, ByVal detectedLevel As String) As OcrPreviewResult
        Dim result As New OcrPreviewResult With {.Action = OcrPreviewAction.Cancel, .LevelValue = ""}

        Using dlg As New Form With {
            .Text = "Grab level - Result",
            .Size = New Size(380, 340),
            .StartPosition = FormStartPosition.CenterScreen,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MaximizeBox = False,
            .MinimizeBox = False,
            .TopMost = True
        }
            ' The image stays owned by OnGrabLevel, which disposes it after this dialog returns.
            Dim picPreview As New PictureBox With {
                .Location = New Point(15, 15),
                .Size = New Size(340, 120),
                .SizeMode = PictureBoxSizeMode.Zoom,
                .BorderStyle = BorderStyle.FixedSingle,
                .Image = captured
            }
            Dim lblOcr As New Label With {
                .Text = "OCR read: " & If(String.IsNullOrEmpty(ocrText), "(nothing)", """" & ocrText & """"),
                .AutoSize = False,
                .Size = New Size(340, 36),
                .Location = New Point(15, 145)
            }
            Dim lblLevel As New Label With {
                .Location = New Point(15, 185),
                .AutoSize = True,
                .Font = New Font("Segoe UI", 11.0!, FontStyle.Bold)
            }
            Dim txtLevel As New TextBox With {
                .Location = New Point(15, 210),
                .Size = New Size(80, 23)
            }
            ' A detected level prefills the box; otherwise the user can type one and press the
            ' button labelled Use.
            If Not String.IsNullOrEmpty(detectedLevel) Then
                lblLevel.Text = "Level detected: " & detectedLevel
                lblLevel.ForeColor = Color.DarkGreen
                txtLevel.Text = detectedLevel
            Else
                lblLevel.Text = "Could not detect level."
                lblLevel.ForeColor = Color.DarkRed
            End If

            Dim lblLevelHint As New Label With {
                .Text = "Level value:",
                .AutoSize = True,
                .Location = New Point(15, 192),
                .Font = New Font("Segoe UI", 8.5F)
            }
            Dim btnAccept As New Button With {
                .Text = If(Not String.IsNullOrEmpty(detectedLevel), "Accept", "Use"),
                .Size = New Size(100, 30),
                .Location = New Point(15, 255)
            }
            Dim btnRetry As New Button With {
                .Text = "Retry",
                .Size = New Size(100, 30),
                .Location = New Point(125, 255)
            }
            Dim btnCancelPreview As New Button With {
                .Text = "Cancel",
                .Size = New Size(100, 30),
                .Location = New Point(235, 255)
            }

            AddHandler btnAccept.Click, Sub(s, ev)
                                            ' The trimmed box text is what counts, so the user can
                                            ' correct a wrong reading before accepting. An empty
                                            ' box keeps the dialog open.
                                            Dim level = txtLevel.Text?.Trim()
                                            If String.IsNullOrEmpty(level) Then
                                                MessageBox.Show("No level to accept. Type one or retry.", "Grab level", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                Return
                                            End If
                                            result.Action = OcrPreviewAction.Accept
                                            result.LevelValue = level
                                            dlg.Close()
                                        End Sub
            AddHandler btnRetry.Click, Sub(s, ev)
                                           result.Action = OcrPreviewAction.Retry
                                           dlg.Close()
                                       End Sub
            AddHandler btnCancelPreview.Click, Sub(s, ev)
                                                   result.Action = OcrPreviewAction.Cancel
                                                   dlg.Close()
                                               End Sub

            dlg.Controls.AddRange(New Control() {picPreview, lblOcr, lblLevel, lblLevelHint, txtLevel, btnAccept, btnRetry, btnCancelPreview})
            UiTheme.ApplyToForm(dlg)
            dlg.ShowDialog()
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Only changes the previewed path, and OnSave copies the file into storage later. Cancelling
    ''' the picker keeps the current picture.
    ''' </summary>
    Private Sub OnBrowsePicture(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New OpenFileDialog With {
            .Title = "Choose profile picture",
            .Filter = "Images|*.jpg;*.jpeg;*.png;*.bmp;*.gif|All files|*.*"
        }
            If dlg.ShowDialog() <> DialogResult.OK Then
                Return
            End If
            Me.SelectedImagePath = dlg.FileName
            Me.LoadProfileImage()
        End Using
    End Sub

    Private Shared Function IsValidEmail(ByVal value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False
        Return Regex.IsMatch(value, "^[^@\s]+@[^@\s]+\.[^@\s]+$")
    End Function

    ''' <summary>
    ''' Validates in order and stops at the first failure with a message. The account name must be
    ''' present and email-shaped, the optional second email must be email-shaped and unused by other
    ''' accounts, and no other account may have the same name on the selected platform. Only then is
    ''' the account created or updated, the fetched ban flag and picture applied, the data saved and
    ''' the dialog closed with OK.
    ''' </summary>
    Private Sub OnSave(ByVal sender As Object, ByVal e As EventArgs)
        Dim accountName As String = Me.TextAccountName.Text?.Trim()
        If String.IsNullOrWhiteSpace(accountName) Then
            MessageBox.Show("A platform email is required.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not IsValidEmail(accountName) Then
            MessageBox.Show("Please enter a valid platform email address.", "Invalid email", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim actEmail As String = Me.TextActivisionEmail.Text?.Trim()
        ' The second email is optional and is validated only when present.
        If Not String.IsNullOrWhiteSpace(actEmail) AndAlso Not IsValidEmail(actEmail) Then
            MessageBox.Show("Please enter a valid Activision email address.", "Invalid email", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not String.IsNullOrWhiteSpace(actEmail) Then
            ' For a new entry the Account is not in the list yet, so only other accounts are
            ' compared. For an edit, the account's own Id is skipped so it does not clash with
            ' itself.
            Dim skipId As Guid = If(Me.EditingAccount IsNot Nothing, Me.EditingAccount.Id, Guid.Empty)
            Dim dupe = Me.TrackerData.Accounts.FirstOrDefault(
                Function(a) Not String.IsNullOrWhiteSpace(a.ActivisionEmail) AndAlso
                            String.Equals(a.ActivisionEmail, actEmail, StringComparison.OrdinalIgnoreCase) AndAlso
                            a.Id <> skipId)
            If dupe IsNot Nothing Then
                MessageBox.Show("This Activision email is already used by: " & dupe.DisplayName & " (" & Account.PlatformDisplayName(dupe.Platform) & ")." & vbCrLf &
                                "Each account must have a unique Activision email.", "Duplicate email", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        End If
        Dim selectedPlatform As Platform = CType(Me.ComboPlatform.SelectedIndex, Platform)
        Dim skipAccountId As Guid = If(Me.EditingAccount IsNot Nothing, Me.EditingAccount.Id, Guid.Empty)
        ' Names compare case-insensitively, so the same email in different case on the same
        ' platform counts as a duplicate. The same name on another platform is allowed.
        Dim existingOnPlatform = Me.TrackerData.Accounts.FirstOrDefault(
            Function(a) String.Equals(a.AccountName, accountName, StringComparison.OrdinalIgnoreCase) AndAlso
                        a.Platform = selectedPlatform AndAlso
                        a.Id <> skipAccountId)
        If existingOnPlatform IsNot Nothing Then
            MessageBox.Show("An account with this name already exists on " & Account.PlatformDisplayName(selectedPlatform) & ": " &
                            existingOnPlatform.DisplayName & "." & vbCrLf &
                            "Duplicate accounts on the same platform are not allowed.",
                            "Duplicate account", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim finalDisplayName As String = Me.TextDisplayName.Text?.Trim()
        ' A blank display name falls back to the account name.
        If String.IsNullOrWhiteSpace(finalDisplayName) Then
            finalDisplayName = accountName
        End If

        Dim savedAccount As Account
        ' A new account is added to TrackerData here, and its Id later becomes SavedAccountId. An
        ' edit changes the existing object in place, so the opener's reference sees the changes.
        If Me.EditingAccount Is Nothing Then
            savedAccount = New Account(selectedPlatform, accountName, finalDisplayName, Me.TextNotes.Text?.Trim())
            savedAccount.PlatformPassword = Me.TextPlatformPassword.Text
            Me.TrackerData.Accounts.Add(savedAccount)
        Else
            savedAccount = Me.EditingAccount
            savedAccount.Platform = selectedPlatform
            savedAccount.AccountName = accountName
            savedAccount.PlatformPassword = Me.TextPlatformPassword.Text
            savedAccount.DisplayName = finalDisplayName
            savedAccount.Notes = Me.TextNotes.Text?.Trim()
        End If

        ' These fields are set the same way for new and edited accounts.
        savedAccount.ActivisionEmail = actEmail
        savedAccount.ActivisionPassword = Me.TextActivisionPassword.Text
        savedAccount.PlayerName = Me.TextPlayerName.Text?.Trim()
        savedAccount.PlayerLevel = Me.TextPlayerLevel.Text?.Trim()

        If Me._fetchWasPerformed Then savedAccount.IsPermanentlyBanned = Me._fetchedIsBanned

        ' The picture is copied only when a file is selected and its full path differs, ignoring
        ' case, from the stored one. This way, saving an edit without choosing a new picture does
        ' not copy it again.
        If Not String.IsNullOrWhiteSpace(Me.SelectedImagePath) AndAlso File.Exists(Me.SelectedImagePath) Then
            Dim pathsMatch = False
            If Not String.IsNullOrWhiteSpace(savedAccount.ProfilePicturePath) Then
                pathsMatch = String.Equals(
                    Path.GetFullPath(Me.SelectedImagePath),
                    Path.GetFullPath(savedAccount.ProfilePicturePath),
                    StringComparison.OrdinalIgnoreCase)
            End If
            If Not pathsMatch Then
                Try
                    savedAccount.ProfilePicturePath = Storage.SaveAvatar(savedAccount.Id, Me.SelectedImagePath)
                Catch ex As Exception
                    ' A failed copy shows a warning, but the save still goes ahead with the old
                    ' picture path.
                    MessageBox.Show("Could not save profile picture: " & ex.Message, "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End If
        End If
        Storage.Save(Me.TrackerData)
        Me.SavedAccountId = savedAccount.Id
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Declared Async Sub because it is an event handler, so the UI stays responsive while OCR
    ''' runs. FindForm on this form returns the form itself, which is minimized so it does not cover
    ''' the screen being captured and restored at the end.
    ''' </summary>
    Private Async Sub OnGrabLevel(ByVal sender As Object, ByVal e As EventArgs)
        Dim ownerForm As Form = Me.FindForm()
        If ownerForm IsNot Nothing Then ownerForm.WindowState = FormWindowState.Minimized
        ' Gives the window time to finish minimizing before the capture form opens.
        Await Task.Delay(400)
        Dim retry As Boolean = False
        ' Each pass captures, runs OCR, extracts a level and shows the preview. Only Retry
        ' repeats; Accept, Cancel, a cancelled capture or an OCR error end the loop.
        Do
            retry = False
            Using captureForm As New ScreenCaptureForm()
                If captureForm.ShowDialog() = DialogResult.OK AndAlso captureForm.CapturedImage IsNot Nothing Then
                    Try
                        Dim ocrText = Await OcrHelper.RecognizeWithPreprocess(captureForm.CapturedImage)
                        Dim level = OcrHelper.ExtractLevel(ocrText)
                        Dim previewResult = AccountEditForm.ShowOcrPreview(captureForm.CapturedImage, ocrText, level)
                        Select Case previewResult.Action
                            Case OcrPreviewAction.Accept
                                Me.TextPlayerLevel.Text = previewResult.LevelValue
                            Case OcrPreviewAction.Retry
                                retry = True
                            Case Else
                        End Select
                    Catch ex As Exception
                        MessageBox.Show("OCR error: " & ex.Message, "Grab level", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Finally
                        ' Disposed on every pass that captured an image, after the preview dialog
                        ' that displayed it has closed.
                        captureForm.CapturedImage.Dispose()
                    End Try
                End If
            End Using
        Loop While retry
        ' Restores the window after the loop, including when the capture was cancelled.
        If ownerForm IsNot Nothing Then ownerForm.WindowState = FormWindowState.Normal
    End Sub
End Class
