Imports System.IO

''' <summary>Jobs 5 and 17 against the licence server's stand-in, which refuses every key.</summary>
Public Class LicenceTests
    Inherits UiTest

    ''' <summary>
    ''' Any key will do, because every key is refused.
    ''' </summary>
    Private Shared Sub TypeKey(f As Form)
        Ui.Find(Of TextBox)(f).Text = "sbt-test-key-0001"
        Ui.Find(Of Button)(f, "OK").PerformClick()
    End Sub

    <Test>
    Public Sub GateRefusesTypedKeyAndSavesNone()
        Ui.OnWindow("License activation", AddressOf TypeKey)
        Ui.Click("Activation failed", "OK")
        ' With no saved key the gate prompts for one, and after the refusal it returns False.
        Assert.That(LicenseService.EnsureLicensedOrPrompt(Storage.Load()), [Is].False)

        Dim saved = Storage.Load()
        ' The refused key is not stored, but the device hash is, and the validity date stays at
        ' Date.MinValue.
        Assert.That(saved.LicenseKey, [Is].Empty)
        Assert.That(saved.LicenseDeviceHash, [Is].Not.Empty)
        Assert.That(saved.LicenseValidUntilUtc, [Is].EqualTo(Date.MinValue))
    End Sub

    <Test>
    Public Sub GateWithRefusedSavedKeyOffersAnotherKeyThatIsRefusedToo()
        ' A refused saved key brings up the "License invalid" question, and Yes goes on to the key
        ' prompt.
        Storage.Save(New TrackerData With {.LicenseKey = "OLD-KEY"})
        Ui.Click("License invalid", "Yes")
        Ui.OnWindow("License activation", AddressOf TypeKey)
        Ui.Click("Activation failed", "OK")
        Assert.That(LicenseService.EnsureLicensedOrPrompt(Storage.Load()), [Is].False)
        ' The refused new key does not replace the saved key.
        Assert.That(Storage.Load().LicenseKey, [Is].EqualTo("OLD-KEY"))
    End Sub

    <Test>
    Public Sub ServerNotAnsweringGivesNoOfflineGraceToAKeyNeverValidated()
        Storage.Save(New TrackerData With {.LicenseKey = "OLD-KEY", .LicenseDeviceHash = "device"})
        ' The server's process id is read from its folder so that the test can pause the server.
        Dim pid = IO.File.ReadAllText(Path.Combine(StandIn.Folder, "pid")).Trim()
        ' No declines entering a new key, and OK closes the failure message that follows.
        Ui.Click("License invalid", "No")
        Ui.Click("License invalid", "OK")
        ' A paused server takes the connection but never answers, so the request times out.
        Process.Start("kill", "-STOP " & pid).WaitForExit()
        ' Finally resumes the server even if the assertion fails, so later tests do not find a
        ' paused server.
        Try
            Assert.That(LicenseService.EnsureLicensedOrPrompt(Storage.Load()), [Is].False)
        Finally
            Process.Start("kill", "-CONT " & pid).WaitForExit()
        End Try
        ' Both messages give network_error as the reason when no answer arrives.
        Assert.That(Ui.Messages, [Is].EqualTo({
            "Saved license is not valid on this device (network_error)." & vbCrLf & vbCrLf & "Do you want to enter a different license key now?",
            "License validation failed: network_error"}))
        ' The status becomes "unknown", not active, because a key that was never validated gets no
        ' offline grace.
        Assert.That(Storage.Load().LicenseStatus, [Is].EqualTo("unknown"))
    End Sub

    <Test>
    Public Sub ManageLicenseAndDeactivateEndInRefusalsAndChangeNothing()
        ' A saved key marked active is set up, so any write by the menu items would show up in the
        ' file.
        Storage.Save(New TrackerData With {.LicenseKey = "OLD-KEY", .LicenseDeviceHash = "device", .LicenseStatus = "active"})
        Dim dataFile = Path.Combine(Storage.GetAppDataFolder(), "tracker-data.json")
        Dim before = File.ReadAllText(dataFile)
        ' The main form is built directly and never shown; its menu items are clicked in code.
        Using main As New MainForm()
            Ui.OnWindow("License activation", AddressOf TypeKey)
            Ui.Click("Activation failed", "OK")
            Ui.MenuItem(main, "Manage license...").PerformClick()
            ' Deactivate ends in a "License" box, which is answered OK.
            Ui.Click("License", "OK")
            Ui.MenuItem(main, "Deactivate this device").PerformClick()
        End Using
        ' The data file text must be exactly the same, so neither refusal wrote anything.
        Assert.That(File.ReadAllText(dataFile), [Is].EqualTo(before))
    End Sub
End Class
