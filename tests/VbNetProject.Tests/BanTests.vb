''' <summary>Jobs 11 and 12: recording a shadow ban and the ban status window.</summary>
Public Class BanTests
    Inherits UiTest

    <Test>
    Public Sub RecordRefusesFutureStartAndSecondActiveBanOnOneGameAndEndsFiveDaysAfterStart()
        ' The target is the second account in the list, which is why the account box selects index
        ' 1.
        Dim acc = NewAccount("Target")
        ' A start one day in the past leaves a ban with about four days to run.
        Dim start = Date.Now.AddDays(-1)
        Using main = OpenMain(New TrackerData With {.Accounts = New List(Of Account) From {NewAccount("Other"), acc}})
            ' Fills the record dialog; game index 2 is the game the saved record must show, BO6,
            ' and the padded notes must be trimmed on save.
            Dim fill = Sub(f As Form, startAt As Date)
                           Ui.Field(Of ComboBox)(f, "ComboAccount").SelectedIndex = 1
                           Ui.Field(Of ComboBox)(f, "ComboGame").SelectedIndex = 2
                           Ui.Field(Of DateTimePicker)(f, "DateTimeStart").Value = startAt
                           Ui.Field(Of TextBox)(f, "TextNotes").Text = " seen in lobby "
                           Ui.Find(Of Button)(f, "Save").PerformClick()
                       End Sub
            ' A start one hour ahead is refused with a Validation message, and the same dialog
            ' then takes the corrected start.
            Ui.OnWindow("Record shadow ban", Sub(f) fill(f, Date.Now.AddHours(1)))
            Ui.Click("Validation", "OK")
            Ui.OnWindow("Record shadow ban", Sub(f) fill(f, start))
            Ui.Click("Saved", "OK")
            ' This first click drives both queued steps, the refused future start and then the
            ' saved one.
            Ui.Find(Of Button)(main, "Record shadow ban").PerformClick()

            ' A second ban on the same account and game while the first is still active is
            ' refused, and Cancel closes the dialog without saving.
            Ui.OnWindow("Record shadow ban", Sub(f) fill(f, Date.Now))
            Ui.Click("Already shadow banned", "OK")
            Ui.Click("Record shadow ban", "Cancel")
            Ui.Find(Of Button)(main, "Record shadow ban").PerformClick()
            Assert.That(Ui.Field(Of ListView)(main, "ListAccounts").Items(1).ToolTipText, [Is].EqualTo("Status: SHADOW BANNED"))
        End Using

        ' Single also proves that none of the refused attempts saved a record.
        Dim rec = Storage.Load().ShadowBanRecords.Single()
        Assert.That((rec.AccountId, rec.Game, rec.Notes), [Is].EqualTo((acc.Id, Game.BO6, "seen in lobby")))
        ' The saved start is checked to within one second of the chosen start.
        Assert.That(rec.StartDate, [Is].EqualTo(start).Within(TimeSpan.FromSeconds(1)))
        ' Each ban ends exactly five days after its start.
        Assert.That(rec.EndDate - rec.StartDate, [Is].EqualTo(TimeSpan.FromDays(5)))
        ' Worked: the ban started one day ago and lasts five days, so four days less the seconds
        ' the test took remain, shown as "3d 23h" followed by minutes.
        Assert.That(rec.TimeRemainingText, Does.StartWith("3d 23h"))
    End Sub

    <Test>
    Public Sub StatusListsActiveAndRecentBansAndMarksTheSelectedActiveOneCleared()
        Dim acc = NewAccount("Listed")
        acc.PlayerName = "ListedPlayer"
        Dim data As New TrackerData With {.Accounts = New List(Of Account) From {acc}}
        ' Each ban lasts five days, so MW3 (started one day ago) is still active, DMZ (started six
        ' days ago) ended one day ago, and BO7 (started nine days ago) ended four days ago.
        data.ShadowBanRecords.Add(New ShadowBanRecord(acc.Id, Game.MW3, Date.Now.AddDays(-1)))
        data.ShadowBanRecords.Add(New ShadowBanRecord(acc.Id, Game.DMZ, Date.Now.AddDays(-6)))
        data.ShadowBanRecords.Add(New ShadowBanRecord(acc.Id, Game.BO7, Date.Now.AddDays(-9)))
        ' Each row reduces to its game column (sub-item 1) and its time column (sub-item 4),
        ' joined by a space.
        Dim rows = Function(f As Form, list As String) Ui.Field(Of ListView)(f, list).Items.Cast(Of ListViewItem)().
                                                          Select(Function(i) i.SubItems(1).Text & " " & i.SubItems(4).Text).ToList()
        Dim endShown As String = Nothing
        Using main = OpenMain(data)
            Ui.OnWindow("Shadow ban status", Sub(f)
                                                 ' MW3 has 5 − 1 days less a few seconds left, which
                                                 ' reads as "3d 23h left".
                                                 Assert.That(rows(f, "ListActive"), [Is].EqualTo({"MW3 3d 23h left"}))
                                                 ' Only DMZ counts as recent; BO7, which ended four
                                                 ' days ago, is left out.
                                                 Assert.That(rows(f, "ListRecent"), [Is].EqualTo({"DMZ Completed"}))
                                                 ' Pressing Mark with nothing selected shows the Mark
                                                 ' cleared message and leaves the window open for the
                                                 ' next step.
                                                 Ui.Find(Of Button)(f, "Mark selected active as cleared").PerformClick()
                                             End Sub)
            Ui.Click("Mark cleared", "OK")
            Ui.OnWindow("Shadow ban status", Sub(f)
                                                 ' With the active row selected, the same button asks
                                                 ' for confirmation instead.
                                                 Ui.Field(Of ListView)(f, "ListActive").Items(0).Selected = True
                                                 Ui.Find(Of Button)(f, "Mark selected active as cleared").PerformClick()
                                             End Sub)
            Ui.Click("Confirm clear", "Yes")
            Ui.Click("Marked cleared", "OK")
            Ui.OnWindow("Shadow ban status", Sub(f)
                                                 Assert.That(rows(f, "ListActive"), [Is].Empty)
                                                 ' Clearing ends MW3 now, so MW3 moves to the recent
                                                 ' list ahead of DMZ, which ended a day ago.
                                                 Assert.That(rows(f, "ListRecent"), [Is].EqualTo({"MW3 Completed", "DMZ Completed"}))
                                                 ' The end column (sub-item 3) is kept so it can be
                                                 ' compared with the clock after the window closes.
                                                 endShown = Ui.Field(Of ListView)(f, "ListRecent").Items(0).SubItems(3).Text
                                                 Ui.Find(Of Button)(f, "Close").PerformClick()
                                             End Sub)
            ' One click opens the status window, and all three queued steps act on it.
            Ui.Find(Of Button)(main, "View ban status").PerformClick()
            ' The main panel then holds only one label, which says that no ban is active.
            Assert.That(Ui.All(Of Label)(Ui.Field(Of Panel)(main, "PanelBans")).Single().Text, [Is].EqualTo("No active shadow bans."))
            Assert.That(Ui.Field(Of ListView)(main, "ListAccounts").Items(0).ToolTipText, Does.EndWith("Status: Clean"))
        End Using

        ' Messages(0) is the no-selection message; the confirmation after it names the player and
        ' the platform.
        Assert.That(Ui.Messages(1), Does.Contain("Player: ListedPlayer (Steam)"))
        Dim cleared = Storage.Load().ShadowBanRecords.Single(Function(r) r.Game = Game.MW3)
        Assert.That(cleared.IsActive, [Is].False)
        ' Clearing writes a marker at the start of the notes.
        Assert.That(cleared.Notes, Does.StartWith("Manually marked as cleared ("))
        ' The end shown is the moment of clearing; one minute earlier is also accepted in case the
        ' minute turned over during the test.
        Assert.That(endShown, [Is].EqualTo(Date.Now.ToString("dd/MM HH:mm")).Or.EqualTo(Date.Now.AddMinutes(-1).ToString("dd/MM HH:mm")))
    End Sub
End Class
