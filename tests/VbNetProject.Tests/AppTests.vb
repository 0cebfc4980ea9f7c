Imports System.Reflection

''' <summary>Jobs 1, 15, 16, 18, 21 and 22: start, the Settings and Help menus, the tray and dialogs.</summary>
Public Class AppTests
    Inherits UiTest

    ''' <summary>
    ''' Expected window background for the Dark theme, kept as an ARGB integer because Color
    ''' equality also compares how a colour was made, so two colours with equal channels can still
    ''' differ; every colour check here goes through ToArgb for that reason.
    ''' </summary>
    Private Shared ReadOnly DarkBack As Integer = Color.FromArgb(14, 22, 36).ToArgb()

    <Test>
    Public Sub StartAppliesSavedThemeThenLoginThenStopsAtTheRefusedLicence()
        ' The theme is saved before start, so the login window must already carry the Dark
        ' background when it first appears.
        Storage.Save(New TrackerData With {.ThemeName = "Dark"})
        ' With a password set, start goes through the login window before it reaches the licence
        ' gate.
        Storage.SetPassword("pw")
        ' The window steps are queued before Main runs because the call to Main blocks while these
        ' modal windows are open; they are answered in the order they appear.
        Ui.OnWindow("Shadow Ban Tracker – Login", Sub(f)
                                                      Assert.That(f.BackColor.ToArgb(), [Is].EqualTo(DarkBack))
                                                      Ui.Field(Of TextBox)(f, "TextPassword").Text = "pw"
                                                      Ui.Field(Of Button)(f, "BtnAction").PerformClick()
                                                  End Sub)
        ' The licence server used in these tests refuses whatever key is typed, so start ends at
        ' the failure message below.
        Ui.OnWindow("License activation", Sub(f)
                                              Ui.Find(Of TextBox)(f).Text = "any-key"
                                              Ui.Find(Of Button)(f, "OK").PerformClick()
                                          End Sub)
        Ui.Click("Activation failed", "OK")
        ' Program and Main are looked up with public and non-public flags, so the call works
        ' whatever their access; the outer array is Invoke's argument list and the inner empty
        ' array is Main's one parameter.
        Dim program = GetType(MainForm).Assembly.GetType("VbNetProject.Program")
        program.GetMethod("Main", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(Nothing, {New String() {}})

        ' A refused licence must end start before any main window is created.
        Assert.That(Application.OpenForms.Cast(Of Form).Any(Function(f) TypeOf f Is MainForm), [Is].False)
        ' The update check at start must not have been requested either, since start never got
        ' past the licence gate.
        Assert.That(UpdateService.StartupCheckRequested, [Is].False)
    End Sub

    <Test>
    Public Sub DataFileThatCannotBeReadIsNotTakenForEmptyData()
        Storage.Save(New TrackerData With {.ThemeName = "Dark"})
        ' FileShare.None shuts every other open of the data file out until End Using, so Load
        ' cannot read it.
        Using locked As New IO.FileStream(IO.Path.Combine(Storage.GetAppDataFolder(), "tracker-data.json"), IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            ' A failed read must surface as an IOException instead of handing back an empty
            ' TrackerData that would look like a first run.
            Assert.That(Sub() Storage.Load(), Throws.InstanceOf(Of IO.IOException))
        End Using
        ' Once the lock is released, the saved Dark theme loads again, which shows the failed read
        ' left the file as it was.
        Assert.That(Storage.Load().ThemeName, [Is].EqualTo("Dark"))
    End Sub

    <Test>
    Public Sub ChangePasswordRefusesWrongCurrentEmptyAndMismatchThenChanges()
        Storage.SetPassword("old")
        ' Fills the three boxes of the open dialog and presses Change, so each queued step below
        ' is one attempt.
        Dim submit = Sub(f As Form, current As String, newPass As String, confirm As String)
                         Ui.Field(Of TextBox)(f, "TextCurrentPass").Text = current
                         Ui.Field(Of TextBox)(f, "TextNewPass").Text = newPass
                         Ui.Field(Of TextBox)(f, "TextConfirmPass").Text = confirm
                         Ui.Find(Of Button)(f, "Change").PerformClick()
                     End Sub
        Using main = OpenMain(New TrackerData())
            ' The attempts come in this order: a wrong current password, a new password of one
            ' space that must count as empty, a new and confirm that differ, then a valid change;
            ' each refusal ends in an Error box and the last attempt in Done.
            Ui.OnWindow("Change password", Sub(f) submit(f, "wrong", "new1", "new1"))
            Ui.Click("Error", "OK")
            Ui.OnWindow("Change password", Sub(f) submit(f, "old", " ", " "))
            Ui.Click("Error", "OK")
            Ui.OnWindow("Change password", Sub(f) submit(f, "old", "new1", "new2"))
            Ui.Click("Error", "OK")
            Ui.OnWindow("Change password", Sub(f) submit(f, "old", "new1", "new1"))
            Ui.Click("Done", "OK")
            ' This one click drives all four queued attempts, so each refusal must leave the
            ' dialog open for the next attempt.
            Ui.MenuItem(main, "Change password").PerformClick()
        End Using
        ' The first attempt must be refused because of the current password and not for any other
        ' reason.
        Assert.That(Ui.Messages(0), [Is].EqualTo("Current password is incorrect."))
        ' Only the last attempt may change the stored password.
        Assert.That(Storage.VerifyPassword("new1"), [Is].True)
    End Sub

    <Test>
    Public Sub TrayToggleCloseToTrayOpenDoubleClickAndConfirmedExit()
        Using main = OpenMain(New TrackerData())
            ' TrayIcon is a private field of the main form and is read by name.
            Dim tray = Ui.Field(Of NotifyIcon)(main, "TrayIcon")
            Dim toggle = Ui.MenuItem(main, "Show tray icon")
            ' The menu item acts as a toggle: the first click clears both its check and the icon,
            ' and the second click shows the icon again.
            toggle.PerformClick()
            Assert.That((toggle.Checked, tray.Visible), [Is].EqualTo((False, False)))
            toggle.PerformClick()
            Assert.That(tray.Visible, [Is].True)

            ' While the tray icon is shown, closing the main window only hides it, and the form is
            ' not disposed.
            main.Close()
            Assert.That((main.Visible, main.IsDisposed), [Is].EqualTo((False, False)))
            ' The notice may sit on any open form, so the search goes through all of them.
            Assert.That(Application.OpenForms.Cast(Of Form).Any(
                Function(f) Ui.All(Of Label)(f).Any(Function(l) l.Text = "App is still running in the system tray.")), [Is].True)
            ' Finds a tray menu entry by its exact text; First throws if there is no such entry.
            Dim trayItem = Function(text As String) Ui.Field(Of ContextMenuStrip)(main, "TrayMenu").Items.OfType(Of ToolStripMenuItem).First(Function(i) i.Text = text)
            trayItem("Open").PerformClick()
            Assert.That(main.Visible, [Is].True)
            main.Hide()
            ' Ui.Invoke calls the icon's double-click handling by name, as a real double-click
            ' would.
            Ui.Invoke(tray, "OnDoubleClick", EventArgs.Empty)
            Assert.That(main.Visible, [Is].True)

            ' The first exit confirmation is answered with Enter, which must not confirm: the icon
            ' is still there after that attempt.
            Ui.OnWindow("Confirm exit", Sub(f) Ui.Invoke(f, "ProcessDialogKey", Keys.Enter))
            trayItem("Exit").PerformClick()
            Assert.That(tray.Visible, [Is].True)
            ' The second confirmation is answered Yes, and only then does exit hide the window and
            ' the icon.
            Ui.Click("Confirm exit", "Yes")
            trayItem("Exit").PerformClick()
            ' The hide after a confirmed exit is waited for, not checked at once.
            Assert.That(Ui.WaitUntil(Function() Not main.Visible), [Is].True)
            Assert.That(tray.Visible, [Is].False)
            Ui.TakeQuitMessage()
        End Using
    End Sub

    <Test>
    Public Sub ThemeChoiceIsSavedAndAppliedToWindowMenusAndChecks()
        Using main = OpenMain(New TrackerData())
            Dim trayMenu = Ui.Field(Of ContextMenuStrip)(main, "TrayMenu")
            ' Choosing a theme saves it at once, because Storage.Load reads it back from disk
            ' while the window is still open.
            Ui.MenuItem(main, "Dark").PerformClick()
            Assert.That(Storage.Load().ThemeName, [Is].EqualTo("Dark"))
            Assert.That(main.BackColor.ToArgb(), [Is].EqualTo(DarkBack))
            ' The tray menu is recoloured as well, with its own shade that differs from the window
            ' background.
            Assert.That(trayMenu.BackColor.ToArgb(), [Is].EqualTo(Color.FromArgb(23, 35, 56).ToArgb()))
            ' The two theme items work as a pair, and only the chosen one is checked.
            Assert.That((Ui.MenuItem(main, "Dark").Checked, Ui.MenuItem(main, "Light").Checked), [Is].EqualTo((True, False)))

            Ui.MenuItem(main, "Light").PerformClick()
            Assert.That(Storage.Load().ThemeName, [Is].EqualTo("Light"))
            ' Light gives a white window background.
            Assert.That(main.BackColor.ToArgb(), [Is].EqualTo(Color.White.ToArgb()))
            Assert.That((Ui.MenuItem(main, "Dark").Checked, Ui.MenuItem(main, "Light").Checked), [Is].EqualTo((False, True)))
        End Using
    End Sub

    <Test>
    Public Sub AboutShowsTheProductVersion()
        ' The label text is copied out while the About window is open and compared after the main
        ' window is gone.
        Dim shown As String = Nothing
        Using main = OpenMain(New TrackerData())
            Ui.OnWindow("About Shadow Ban Tracker", Sub(f)
                                                        shown = Ui.Field(Of Label)(f, "LabelVersion").Text
                                                        Assert.That(Ui.Field(Of PictureBox)(f, "PictureLogo").Image, [Is].Not.Null)
                                                        Ui.Find(Of Button)(f, "OK").PerformClick()
                                                    End Sub)
            Ui.MenuItem(main, "About").PerformClick()
        End Using
        ' The label joins "Version " and the version that UpdateService reports for the running
        ' program.
        Assert.That(shown, [Is].EqualTo("Version " & UpdateService.GetCurrentVersion()))
        ' What Application.ProductVersion gives when the program itself is the entry assembly.
        Assert.That(GetType(MainForm).Assembly.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)().InformationalVersion, [Is].EqualTo("1.0.0"))
    End Sub

    <Test>
    Public Sub ThemedDialogAnswersOkOrYesNo()
        ' ThemedDialogs.Show blocks until it is answered, so every answer is queued before its
        ' call.
        Ui.OnWindow("Note", Sub(f)
                                Assert.That(Ui.Find(Of Label)(f).Text, [Is].EqualTo("Saved it."))
                                Ui.Find(Of Button)(f, "OK").PerformClick()
                            End Sub)
        ' With no owner and no buttons given, the dialog offers OK and returns DialogResult.OK.
        Assert.That(ThemedDialogs.Show(Nothing, "Saved it.", "Note"), [Is].EqualTo(DialogResult.OK))
        ' No and Yes come back as DialogResult.No and DialogResult.Yes respectively.
        Ui.Click("Question", "No")
        Assert.That(ThemedDialogs.Show(Nothing, "Go?", "Question", MessageBoxButtons.YesNo), [Is].EqualTo(DialogResult.No))
        Ui.Click("Question", "Yes")
        Assert.That(ThemedDialogs.Show(Nothing, "Go?", "Question", MessageBoxButtons.YesNo), [Is].EqualTo(DialogResult.Yes))
    End Sub
End Class
