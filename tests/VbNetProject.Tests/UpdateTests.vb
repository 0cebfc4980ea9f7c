Imports System.IO

''' <summary>Job 20: Check for updates against the update server's stand-in.</summary>
Public Class UpdateTests
    Inherits UiTest

    Private Shared Function NextVersion() As String
        ' Raises only the build part, so 1.2.3 gives 1.2.4, a version newer than the running one.
        Dim current = Version.Parse(UpdateService.GetCurrentVersion())
        Return $"{current.Major}.{current.Minor}.{current.Build + 1}"
    End Function

    Private Shared Function DownloadPath(version As String) As String
        Return Path.Combine(Path.GetTempPath(), "ShadowBanTracker", "updates", $"ShadowBanTracker-{version.Replace("."c, "_"c)}.exe")
    End Function

    ''' <summary>Clicks the menu item and runs the window until the steps are done and it closes or settles.</summary>
    Private Shared Sub CheckFromMenu(topMenu As String, Optional untilClosed As Boolean = False)
        Using main As New MainForm()
            main.Show()
            ' Finds Check for updates among the items of the given top menu and clicks it. The
            ' queued steps then answer the windows the check opens.
            Ui.MenuItem(main, topMenu).DropDownItems.OfType(Of ToolStripMenuItem).First(Function(i) i.Text = "Check for updates...").PerformClick()
            ' Waits until every queued step has run and, when untilClosed is set, until the main
            ' window has hidden.
            Assert.That(Ui.WaitUntil(Function() Ui.Pending = 0 AndAlso (Not untilClosed OrElse Not main.Visible)), [Is].True)
            ' Then gives other windows up to two seconds to close, unless closing was already
            ' awaited.
            Ui.WaitUntil(Function() Application.OpenForms.Count = 1 OrElse untilClosed, 2)
        End Using
    End Sub

    <Test>
    Public Sub NewerVersionIsDownloadedVerifiedAndLaunchedThenTheAppExits()
        ' The installer that the stand-in ships leaves a file named as itself with ".log" added.
        Dim installer = File.ReadAllBytes(Path.Combine(StandIn.Folder, "ShadowBanTracker-1.0.1-setup.exe"))
        Dim version = NextVersion()
        Dim marker = DownloadPath(version) & ".log"
        StandIn.SetRelease(version, installer)
        ' A download and marker left from an earlier run are removed, so the asserts see only this
        ' run's files.
        If File.Exists(DownloadPath(version)) Then File.Delete(DownloadPath(version))
        If File.Exists(marker) Then File.Delete(marker)
        Ui.Click("Update available", "Yes")
        Ui.Click("Update", "OK")
        CheckFromMenu("Help", untilClosed:=True)
        ' The app exits after launching the installer. Any quit message left behind is taken here,
        ' before the asserts.
        Ui.TakeQuitMessage()

        Assert.That(File.ReadAllBytes(DownloadPath(version)), [Is].EqualTo(installer))
        Assert.That(Ui.WaitUntil(Function() File.Exists(marker)), [Is].True, "installer launched")
        ' The menu check also records its time in the saved data.
        Assert.That(Storage.Load().LastUpdateCheckUtc, [Is].GreaterThan(Date.UtcNow.AddMinutes(-1)))
    End Sub

    <Test>
    Public Sub InstallerChangedAfterTheCheckFailsItsHashAndIsDeleted()
        Dim version = NextVersion()
        StandIn.SetRelease(version, {1, 2, 3})
        Ui.OnWindow("Update available", Sub(f)
                                            ' The served installer changes after the check but
                                            ' before Yes, so the downloaded bytes no longer match
                                            ' and an Update error follows.
                                            File.WriteAllBytes(Path.Combine(StandIn.Folder, "test-installer.bin"), {9, 9, 9})
                                            Ui.Find(Of Button)(f, "Yes").PerformClick()
                                        End Sub)
        Ui.Click("Update error", "OK")
        CheckFromMenu("Settings")

        ' The download that failed its check must not remain on disk.
        Assert.That(File.Exists(DownloadPath(version)), [Is].False)
    End Sub

    <Test>
    Public Sub StartupCheckRunsOnceAfterTheWindowShows()
        ' OpenMainAfterStart sets the start-up flag and answers the offered update with No. After
        ' the window shows, the check has run once and cleared the flag.
        OpenMainAfterStart(New TrackerData()).Dispose()
        Assert.That(UpdateService.StartupCheckRequested, [Is].False)
        Assert.That(Storage.Load().LastUpdateCheckUtc, [Is].GreaterThan(Date.UtcNow.AddMinutes(-1)))
    End Sub

    <Test>
    Public Sub SameVersionIsAlreadyTheLatestAndAThemeChosenMeanwhileIsKept()
        StandIn.SetRelease(UpdateService.GetCurrentVersion(), {1})
        ' With the running version served, the direct check finds no update, and the menu check
        ' below shows Updates with OK.
        Dim update = UpdateService.CheckForUpdate("stable", UpdateService.GetCurrentVersion())
        Assert.That(update.UpdateAvailable, [Is].False)
        Ui.Click("Updates", "OK")
        Using main = OpenMain(New TrackerData())
            ' Dark is chosen while this check still waits for its answer. The theme saved then
            ' must survive the check's own save.
            Ui.MenuItem(main, "Check for updates...").PerformClick()
            ' Saved while the check awaits its answer, which only the message loop can hand on.
            Ui.MenuItem(main, "Dark").PerformClick()
            Assert.That(Ui.WaitUntil(Function() Ui.Pending = 0), [Is].True)
        End Using
        Assert.That(Storage.Load().ThemeName, [Is].EqualTo("Dark"))
    End Sub
End Class
