''' <summary>
''' Dialog that shows which accounts are currently in a shadow ban (with end date/time)
''' and recent shadow bans.
''' </summary>
Partial Public Class ShadowBanStatusForm

    ''' <summary>
    ''' The data set this form reads, and the one it edits and saves back through Storage.Save on a
    ''' manual clear; the constructor never leaves it Nothing.
    ''' </summary>
    Private TrackerData As TrackerData

    Public Sub New()
        Me.New(New TrackerData())
    End Sub

    Public Sub New(data As TrackerData)
        ' A Nothing argument is swapped for a new TrackerData, so LoadData and the clear handler
        ' can read TrackerData without their own null checks.
        TrackerData = If(data, New TrackerData())
        InitializeComponent()
        UiTheme.ApplyToForm(Me)
        AddHandler BtnClose.Click, AddressOf BtnClose_Click
        ' LoadData runs after InitializeComponent because it fills ListActive and ListRecent,
        ' which only exist once the designer code has built them.
        LoadData()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Falls back to the record's AccountId when no account with that Id is found; otherwise
    ''' PlayerName is preferred when it has non-whitespace text, else DisplayName, followed by the
    ''' platform in parentheses.
    ''' </summary>
    Private Shared Function GetBanDisplayName(acc As Account, r As ShadowBanRecord) As String
        If acc Is Nothing Then
            Return r.AccountId.ToString()
        End If
        Return $"{(If(Not String.IsNullOrWhiteSpace(acc.PlayerName), acc.PlayerName, acc.DisplayName))} ({Account.PlatformDisplayName(acc.Platform)})"
    End Function

    Private Sub LoadData()
        If TrackerData Is Nothing Then
            Return
        End If

        ' Both lists are emptied first, so calling LoadData again after a change rebuilds them
        ' instead of adding duplicate rows.
        ListActive.Items.Clear()
        ListRecent.Items.Clear()

        ' Day and month with 24-hour time and no year; the confirmation and note in the clear
        ' handler use the same pattern.
        Dim dateFormat As String = "dd/MM HH:mm"

        ' Active shadow bans (sorted by end date).
        Dim activeRecords = TrackerData.ShadowBanRecords.
            Where(Function(r) r.IsActive).
            OrderBy(Function(r) r.EndDate).
            ToList()

        For Each r In activeRecords
            Dim acc = TrackerData.Accounts.FirstOrDefault(Function(a) a.Id = r.AccountId)
            Dim displayName = GetBanDisplayName(acc, r)

            Dim lvi As New ListViewItem(displayName)
            lvi.SubItems.Add(ShadowBanRecord.GameDisplayName(r.Game))
            lvi.SubItems.Add(r.StartDate.ToString(dateFormat))
            lvi.SubItems.Add(r.EndDate.ToString(dateFormat))
            lvi.SubItems.Add(r.TimeRemainingText)
            ' The record Id goes in the Tag so OnMarkSelectedActiveCleared can parse it back and
            ' find the record, since display names need not be unique.
            lvi.Tag = r.Id
            ListActive.Items.Add(lvi)
        Next

        ' Recent bans: last 20 completed/cleared within the past 2 days
        ' Compared in UTC, as IsActive does, so local and UTC end dates are both placed right.
        Dim since = DateTime.UtcNow.AddDays(-2)
        ' Example: at 10:00 UTC on the 12th, since is 10:00 on the 10th; an inactive record that
        ' ended at 09:59 that day is dropped, one ending at exactly 10:00 is kept, as only
        ' strictly earlier ends fail. Rows are newest first, with at most 20.
        Dim recentRecords = TrackerData.ShadowBanRecords.
            Where(Function(r) Not r.IsActive AndAlso Not (r.EndDate.ToUniversalTime() < since)).
            OrderByDescending(Function(r) r.EndDate.ToUniversalTime()).
            Take(20).
            ToList()

        ' Recent rows get no Tag, and their last column always reads "Completed", whether the ban
        ' ran out or was cleared by hand.
        For Each r In recentRecords
            Dim acc = TrackerData.Accounts.FirstOrDefault(Function(a) a.Id = r.AccountId)
            Dim displayName = GetBanDisplayName(acc, r)

            Dim lvi As New ListViewItem(displayName)
            lvi.SubItems.Add(ShadowBanRecord.GameDisplayName(r.Game))
            lvi.SubItems.Add(r.StartDate.ToString(dateFormat))
            lvi.SubItems.Add(r.EndDate.ToString(dateFormat))
            lvi.SubItems.Add("Completed")
            ListRecent.Items.Add(lvi)
        Next
    End Sub

    ''' <summary>
    ''' Manually marks the selected *active* shadow ban as cleared now.
    ''' This shortens the EndDate to the current time so it no longer counts as active,
    ''' and appends a note so it is clear this was done manually.
    ''' </summary>
    Private Sub OnMarkSelectedActiveCleared(sender As Object, e As EventArgs)
        ' With several rows selected, only the first is acted on.
        If ListActive.SelectedItems.Count = 0 Then
            MessageBox.Show("Select an active shadow ban first.", "Mark cleared", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim item = ListActive.SelectedItems(0)
        Dim id As Guid

        ' A missing or unparseable Tag stops here before anything is changed or saved.
        If item.Tag Is Nothing OrElse Not Guid.TryParse(item.Tag.ToString(), id) Then
            MessageBox.Show("Could not identify the selected record.", "Mark cleared", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim rec As ShadowBanRecord = TrackerData.ShadowBanRecords.FirstOrDefault(Function(r) r.Id = id)
        If rec Is Nothing Then
            ' The lists are rebuilt so the stale row disappears from view.
            MessageBox.Show("Selected record no longer exists.", "Mark cleared", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            LoadData()
            Return
        End If

        Dim acc = TrackerData.Accounts.FirstOrDefault(Function(a) a.Id = rec.AccountId)
        Dim displayName = GetBanDisplayName(acc, rec)

        Dim msg As String = $"Player: {displayName}{ControlChars.NewLine}" &
                            $"Game: {ShadowBanRecord.GameDisplayName(rec.Game)}{ControlChars.NewLine}" &
                            $"Start: {rec.StartDate.ToString("dd/MM HH:mm")}{ControlChars.NewLine}" &
                            $"Current end: {rec.EndDate.ToString("dd/MM HH:mm")}"

        Dim choice = MessageBox.Show(
            "Confirm manual clear for this active shadow ban:" & ControlChars.NewLine & ControlChars.NewLine &
            msg & ControlChars.NewLine & ControlChars.NewLine &
            "Do you want to mark this one as cleared now?",
            "Confirm clear",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question)

        ' Any answer other than Yes leaves the record and the file untouched.
        If choice <> DialogResult.Yes Then
            Return
        End If

        ' Mark as cleared by ending the ban now.
        rec.EndDate = DateTime.Now.AddSeconds(-5)

        Dim noteText = "Manually marked as cleared (" & DateTime.Now.ToString("dd/MM HH:mm") & ")"
        ' An empty or whitespace-only note is replaced; otherwise the new text is appended after "
        ' | " so earlier notes are kept.
        If String.IsNullOrWhiteSpace(rec.Notes) Then
            rec.Notes = noteText
        Else
            rec.Notes &= " | " & noteText
        End If

        ' The whole data set is written before the lists are rebuilt; if Save throws, the
        ' in-memory record stays changed but the lists are not reloaded.
        Storage.Save(TrackerData)

        ' The cleared record has just ended, so the reload moves it from the active list to the
        ' recent one.
        LoadData()

        MessageBox.Show("Selected shadow ban was marked as cleared.", "Marked cleared", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class
