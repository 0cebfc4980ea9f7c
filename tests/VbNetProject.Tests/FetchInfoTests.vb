''' <summary>
''' Job 9: Fetch info against the Activision stand-in (stubs/StandInServer), with a window manager
''' running, as on a desktop, where the fetch window has to close itself over the account dialog.
''' </summary>
Public Class FetchInfoTests
    Inherits UiTest

    ''' <summary>
    ''' Runs before each test, so every fetch happens with a window manager placing the windows.
    ''' </summary>
    <SetUp>
    Public Sub UseWindowManager()
        StartWindowManager()
    End Sub

    ''' <summary>
    ''' Saves one Steam account with fetch credentials to disk and returns both the data and the
    ''' account, because the editor form needs both.
    ''' </summary>
    Private Shared Function SavedAccount() As (TrackerData, Account)
        Dim data As New TrackerData()
        Dim acc As New Account(Platform.Steam, "player@example.com", "Player") With {
            .ActivisionEmail = "shadow@example.com", .ActivisionPassword = "Shadow#Pass2"}
        data.Accounts.Add(acc)
        Storage.Save(data)
        Return (data, acc)
    End Function

    ''' <summary>
    ''' Types credentials into the open account form and starts the fetch; each test picks its
    ''' outcome through the credentials it passes.
    ''' </summary>
    Private Shared Sub FetchAs(f As Form, email As String, password As String)
        Ui.Field(Of TextBox)(f, "TextActivisionEmail").Text = email
        Ui.Field(Of TextBox)(f, "TextActivisionPassword").Text = password
        Ui.Find(Of Button)(f, "Fetch info").PerformClick()
    End Sub

    ''' <summary>
    ''' Shows the editor modally for the saved account; the queued steps run while it is open, and
    ''' its result is returned after it closes.
    ''' </summary>
    Private Shared Function OpenEditor(setup As (TrackerData, Account)) As DialogResult
        Using form As New AccountEditForm(setup.Item2, setup.Item1)
            Return form.ShowDialog()
        End Using
    End Function

    ''' <summary>
    ''' Counts the status requests in the server log, so the difference between two counts gives the
    ''' number of requests made in between.
    ''' </summary>
    Private Shared Function StatusReads() As Integer
        Return IO.File.ReadAllLines(IO.Path.Combine(StandIn.Folder, "server.log")).Count(Function(l) l.StartsWith("GET support.activision.com"))
    End Function

    ''' <summary>
    ''' Lists the account's active ban games read back from disk, comma-joined in saved order.
    ''' </summary>
    Private Shared Function ActiveGames(accountId As Guid) As String
        Return String.Join(",", Storage.Load().ShadowBanRecords.Where(Function(r) r.AccountId = accountId AndAlso r.IsActive).Select(Function(r) r.Game.ToString()))
    End Function

    <Test>
    Public Sub EditingRecordsShadowBansFoundThenConfirmedCleanClearsThem()
        Dim setup = SavedAccount()
        Dim acc = setup.Item2
        Dim afterFirst As String = Nothing
        Ui.OnWindow("Edit account", Sub(f) FetchAs(f, "shadow@example.com", "Shadow#Pass2"))
        Ui.OnWindow("Shadow ban update", Sub(f)
                                             ' This is read while the update box is still open, so
                                             ' the bans must already be saved before the box
                                             ' shows.
                                             afterFirst = ActiveGames(acc.Id)
                                             Ui.Find(Of Button)(f, "OK").PerformClick()
                                         End Sub)
        ' The second fetch, in the same editor, reports the account clean and must clear the bans
        ' the first fetch recorded.
        Ui.OnWindow("Edit account", Sub(f) FetchAs(f, "clean@example.com", "Clean#Pass1"))
        Ui.Click("Shadow ban cleared", "OK")
        Ui.Click("Edit account", "Save")
        Assert.That(OpenEditor(setup), [Is].EqualTo(DialogResult.OK))

        ' The first fetch recorded MW3 and then BO6.
        Assert.That(afterFirst, [Is].EqualTo("MW3,BO6"))
        Assert.That(ActiveGames(acc.Id), [Is].Empty)
        ' The player name comes from the reply to the clean fetch.
        Assert.That(Storage.Load().Accounts.Single().PlayerName, [Is].EqualTo("CleanPlayer#1111111"))
    End Sub

    <Test>
    Public Sub WrongPasswordEndsInManualFallbackThatRecordsThePickedGame()
        Dim setup = SavedAccount()
        Ui.OnWindow("Edit account", Sub(f) FetchAs(f, "shadow@example.com", "wrong password"))
        ' Declining the fallback offer after the failed login leads on to the manual ban dialog.
        Ui.Click("Fetch fallback", "No")
        Ui.OnWindow("Shadow ban detected", Sub(f)
                                               ' Index 3 in this game box is BO7, the game asserted
                                               ' below.
                                               Ui.Find(Of ComboBox)(f).SelectedIndex = 3
                                               Ui.Find(Of Button)(f, "Record").PerformClick()
                                           End Sub)
        Ui.Click("Shadow ban update", "OK")
        ' Cancel leaves the editor unsaved, so the BO7 ban must be saved by the manual dialog
        ' itself.
        Ui.Click("Edit account", "Cancel")
        OpenEditor(setup)

        Assert.That(ActiveGames(setup.Item2.Id), [Is].EqualTo("BO7"))
    End Sub

    <Test>
    Public Sub UnconfirmedStatusLeavesBansAndOffersRetry()
        Dim setup = SavedAccount()
        ' An active DMZ ban exists before the fetch, to show that an unconfirmed status leaves it
        ' alone.
        setup.Item1.ShadowBanRecords.Add(New ShadowBanRecord(setup.Item2.Id, Game.DMZ, Date.Now))
        Storage.Save(setup.Item1)
        Dim readsBefore = StatusReads()
        Ui.OnWindow("Edit account", Sub(f) FetchAs(f, "review@example.com", "Review#Pass5"))
        ' Yes retries the fetch once, and the second prompt is declined with No.
        Ui.Click("Shadow ban status not confirmed", "Yes")
        Ui.Click("Shadow ban status not confirmed", "No")
        Ui.Click("Edit account", "Cancel")
        OpenEditor(setup)

        Assert.That(ActiveGames(setup.Item2.Id), [Is].EqualTo("DMZ"))
        Assert.That(StatusReads() - readsBefore, [Is].EqualTo(2), "the fetch and its retry")
    End Sub

    <Test>
    Public Sub AddingFlagsPermanentBanAndKeepsTypedNameWhenIdIsMasked()
        Ui.OnWindow("Add account", Sub(f)
                                       Ui.Field(Of TextBox)(f, "TextAccountName").Text = "new@example.com"
                                       Ui.Field(Of TextBox)(f, "TextPlayerName").Text = "Typed Name"
                                       FetchAs(f, "masked@example.com", "Masked#Pass4")
                                   End Sub)
        ' Answering Yes to the masked-name prompt keeps the name typed into the form.
        Ui.Click("Player name masked", "Yes")
        Dim nameAfterMasked As String = Nothing
        Ui.OnWindow("Add account", Sub(f)
                                       nameAfterMasked = Ui.Field(Of TextBox)(f, "TextPlayerName").Text
                                       FetchAs(f, "banned@example.com", "Banned#Pass3")
                                   End Sub)
        Ui.Click("Ban detected", "OK")
        Ui.Click("Add account", "Save")
        ' Passing Nothing as the account opens the form for adding; the queued Save makes it
        ' return OK.
        Using form As New AccountEditForm(Nothing, Storage.Load())
            Assert.That(form.ShowDialog(), [Is].EqualTo(DialogResult.OK))
            ' A permanent ban is not reported as a shadow ban detection.
            Assert.That(form.ShadowBanDetected, [Is].False)
        End Using

        Assert.That(nameAfterMasked, [Is].EqualTo("Typed Name"))
        Dim saved = Storage.Load().Accounts.Single()
        Assert.That(saved.IsPermanentlyBanned, [Is].True)
        ' The player name from the banned reply replaces the typed name kept earlier.
        Assert.That(saved.PlayerName, [Is].EqualTo("BannedPlayer#3333333"))
    End Sub
End Class
