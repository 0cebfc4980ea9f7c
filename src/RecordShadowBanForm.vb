' Collects an account, a game, a start time and optional notes, checks them when Save is pressed,
' then appends one ShadowBanRecord and writes the whole TrackerData through Storage.Save. The
' constructor fills the account list from TrackerData.Accounts and wires both buttons. OnSave runs
' its checks in order and returns at the first failure, before anything is added or saved. The
' dialog closes with OK only after a successful save; the Cancel button, or Esc through
' CancelButton, closes it with Cancel.
Option Strict On
Option Explicit On

''' <summary>
''' Small dialog for recording the start of a shadow ban manually. Lets the admin pick
''' the account and game and enter when the shadow ban actually began - including date
''' and time. Saving appends a ShadowBanRecord to TrackerData.ShadowBanRecords.
''' </summary>
Public Class RecordShadowBanForm
    Inherits Form

    Private ComboAccount As ComboBox
    Private ComboGame As ComboBox
    Private DateTimeStart As DateTimePicker
    Private TextNotes As TextBox
    Private BtnSave As Button
    Private BtnCancel As Button

    ''' <summary>
    ''' This is the data object passed in by the caller; OnSave adds the new record to its
    ''' ShadowBanRecords and then saves this same object.
    ''' </summary>
    Private TrackerData As TrackerData

    Public Sub New(data As TrackerData)
        TrackerData = data
        InitializeComponent()
        UiTheme.ApplyToForm(Me)
        For Each a In TrackerData.Accounts
            ComboAccount.Items.Add(New AccountItem(a))
        Next
        ' The first account is preselected; with no accounts the box stays empty and Save stops at
        ' the account check.
        If ComboAccount.Items.Count > 0 Then ComboAccount.SelectedIndex = 0

        AddHandler BtnSave.Click, AddressOf OnSave
        AddHandler BtnCancel.Click, AddressOf BtnCancel_Click
    End Sub

    Private Sub InitializeComponent()
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = AutoScaleMode.Dpi
        Text = "Record shadow ban"
        Size = New Size(420, 340)
        MinimumSize = New Size(420, 320)
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        Dim lblAccount = New Label With {.Text = "Account:", .AutoSize = True, .Location = New Point(20, 20)}
        ComboAccount = New ComboBox With {
            .Location = New Point(20, 38), .Size = New Size(360, 23),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }

        Dim lblGame = New Label With {.Text = "Game:", .AutoSize = True, .Location = New Point(20, 72)}
        ComboGame = New ComboBox With {
            .Location = New Point(20, 90), .Size = New Size(200, 23),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ComboGame.Items.AddRange(New Object() {"DMZ", "MW3", "BO6", "BO7"})
        ComboGame.SelectedIndex = 0

        Dim lblStart = New Label With {.Text = "Shadow ban start (date and time - set when it started):", .AutoSize = True, .Location = New Point(20, 122)}
        DateTimeStart = New DateTimePicker With {
            .Location = New Point(20, 140), .Size = New Size(260, 23),
            .Format = DateTimePickerFormat.Custom,
            .CustomFormat = "dd/MM/yyyy HH:mm",
            .ShowUpDown = True,
            .Value = DateTime.Now
        }

        Dim lblNotes = New Label With {.Text = "Notes (optional):", .AutoSize = True, .Location = New Point(20, 172)}
        TextNotes = New TextBox With {
            .Location = New Point(20, 190), .Size = New Size(360, 50),
            .Multiline = True
        }

        BtnSave = New Button With {.Text = "Save", .Location = New Point(20, 258), .Size = New Size(90, 28)}
        BtnCancel = New Button With {.Text = "Cancel", .Location = New Point(118, 258), .Size = New Size(90, 28)}

        CancelButton = BtnCancel
        AcceptButton = BtnSave

        Controls.AddRange(New Control() {
            lblAccount, ComboAccount, lblGame, ComboGame,
            lblStart, DateTimeStart, lblNotes, TextNotes,
            BtnSave, BtnCancel
        })
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs)
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub OnSave(sender As Object, e As EventArgs)
        If ComboAccount.SelectedItem Is Nothing Then
            MessageBox.Show("Select an account.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If ComboGame.SelectedIndex < 0 Then
            MessageBox.Show("Select a game.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim acc As Account = CType(ComboAccount.SelectedItem, AccountItem).Account
        ' The game comes from the item's position, so the order DMZ, MW3, BO6, BO7 in ComboGame
        ' must follow the Game enum's values: index 0 becomes the value 0, and index 2 becomes the
        ' value 2.
        Dim game As Game = CType(ComboGame.SelectedIndex, Game)

        ' An account can only be shadow banned once per game - reject if there's already
        ' an active shadow ban on this (account, game) pair.
        Dim existing As ShadowBanRecord = TrackerData.ShadowBanRecords.FirstOrDefault(
            Function(r) r.AccountId = acc.Id AndAlso r.Game = game AndAlso r.IsActive)
        If existing IsNot Nothing Then
            MessageBox.Show(acc.DisplayName & " already has an active shadow ban on " &
                            ShadowBanRecord.GameDisplayName(game) & " (ends " &
                            existing.EndDate.ToString("dd/MM HH:mm") & ", " & existing.TimeRemainingText &
                            ")." & vbCrLf & vbCrLf & "An account cannot have two shadow bans on the same game.",
                            "Already shadow banned", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim startDt As DateTime = DateTimeStart.Value

        ' The start is compared with the clock at the moment Save is pressed, so a time even a
        ' minute ahead is refused while any past time is accepted.
        If startDt > DateTime.Now Then
            MessageBox.Show("The start time cannot be in the future.", "Validation",
                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Notes are trimmed, so notes made only of spaces are stored as an empty string.
        Dim rec As New ShadowBanRecord(acc.Id, game, startDt, TextNotes.Text?.Trim())

        TrackerData.ShadowBanRecords.Add(rec)
        ' The data is saved right after the add, so the record is written before the confirmation
        ' appears.
        Storage.Save(TrackerData)

        MessageBox.Show("Shadow ban recorded on " & ShadowBanRecord.GameDisplayName(game) &
                        ". Expected end: " & rec.EndDate.ToString("dd/MM HH:mm") & " (" & Storage.ShadowBanDays & " days).",
                        "Saved", MessageBoxButtons.OK, MessageBoxIcon.Information)
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>ComboBox item that wraps an account for display + identity.</summary>
    Private Class AccountItem
        Public ReadOnly Account As Account
        Public Sub New(a As Account)
            Account = a
        End Sub
        Public Overrides Function ToString() As String
            ' Account is both this field's name and the type's name, so the shared
            ' PlatformDisplayName is reached through the fully qualified type. The text built here
            ' is what ComboAccount shows for each entry.
            Return Global.VbNetProject.VbNetProject.Account.PlatformDisplayName(Account.Platform) & " – " & Account.DisplayName & " (" & Account.AccountName & ")"
        End Function
    End Class
End Class
