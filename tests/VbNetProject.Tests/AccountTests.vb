Imports System.IO

''' <summary>Jobs 6, 7, 8, 13 and 14: the account list and the account buttons of the main window.</summary>
Public Class AccountTests
    Inherits UiTest

    ''' <summary>
    ''' Writes a 40×40 PNG with every pixel set to one colour, under a fresh random name in the temp
    ''' folder, and returns its path. Tests can then compare tile pixels, or the copied file's
    ''' bytes, against a known picture.
    ''' </summary>
    Private Shared Function SolidPicture(color As Color) As String
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
        Using bmp As New Bitmap(40, 40)
            Using g = Graphics.FromImage(bmp)
                g.Clear(color)
            End Using
            bmp.Save(file, Imaging.ImageFormat.Png)
        End Using
        Return file
    End Function

    ''' <summary>
    ''' A loose test for red rather than an exact colour: red above 200 with green and blue below
    ''' 80. For example, (220, 30, 30) passes, and (255, 128, 128) fails on green.
    ''' </summary>
    Private Shared Function IsRed(c As Color) As Boolean
        Return c.R > 200 AndAlso c.G < 80 AndAlso c.B < 80
    End Function

    <Test>
    Public Sub ListDrawsPictureOrLetterWithBanMarksTooltipsBanPanelAndTrayThenRefreshes()
        Dim clean = NewAccount("Clean")
        clean.ProfilePicturePath = SolidPicture(Color.Blue)
        clean.PlayerName = "CleanGuy"
        clean.PlayerLevel = "88"
        Dim shadowed = NewAccount("Shadowed")
        Dim banned = NewAccount("Banned")
        banned.IsPermanentlyBanned = True
        Dim data As New TrackerData()
        data.Accounts.AddRange({clean, shadowed, banned})
        ' The start is three seconds short of five days ago. By the timing this test relies on
        ' (see the comment before the sleep), the MW3 ban is still active when first drawn and has
        ' ended once the 3.5-second sleep has passed.
        Dim ban As New ShadowBanRecord(shadowed.Id, Game.MW3, Date.Now.AddDays(-5).AddSeconds(3))
        data.ShadowBanRecords.Add(ban)
        data.ShadowBanRecords.Add(New ShadowBanRecord(banned.Id, Game.BO6, Date.Now))

        Using main = OpenMain(data)
            Dim list = Ui.Field(Of ListView)(main, "ListAccounts")
            Dim images = Ui.Field(Of ImageList)(main, "ImageListLarge")
            ' Looks up each item's tile in the large image list by the item's ImageKey and casts
            ' it to Bitmap so single pixels can be read.
            Dim tile = Function(i As Integer) DirectCast(images.Images(list.Items(i).ImageKey), Bitmap)
            ' The item text is the platform, an en dash and the display name. "[BANNED]" is added
            ' only for the account with IsPermanentlyBanned set.
            Assert.That(list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text),
                        [Is].EqualTo({"Steam – Clean", "Steam – Shadowed", "Steam – Banned [BANNED]"}))
            ' Clean has a profile picture: the pixel at (28, 28) must be exactly the picture's
            ' blue. The pixel near the left edge at (2, 28) must have green above 150, so the
            ' picture does not cover the tile there.
            Assert.That(tile(0).GetPixel(28, 28).ToArgb(), [Is].EqualTo(Color.Blue.ToArgb()))
            Assert.That(tile(0).GetPixel(2, 28).G, [Is].GreaterThan(150))
            ' Shadowed has no picture, so (10, 45) must be exactly LightGray. The two checks after
            ' this separate the marks: a red (28, 28) with a non-red (45, 10) is the half cross of
            ' a shadow ban, and red at both points is the full cross of a permanent ban.
            Assert.That(tile(1).GetPixel(10, 45).ToArgb(), [Is].EqualTo(Color.LightGray.ToArgb()))
            Assert.That(IsRed(tile(1).GetPixel(28, 28)) AndAlso Not IsRed(tile(1).GetPixel(45, 10)), [Is].True, "half cross")
            Assert.That(IsRed(tile(2).GetPixel(28, 28)) AndAlso IsRed(tile(2).GetPixel(45, 10)), [Is].True, "full cross")
            ' Player and Level lines appear only for the account whose PlayerName and PlayerLevel
            ' were set. The other two tooltips carry the status line alone.
            Assert.That(list.Items(0).ToolTipText, [Is].EqualTo("Player: CleanGuy" & vbCrLf & "Level: 88" & vbCrLf & "Status: Clean"))
            Assert.That(list.Items(1).ToolTipText, [Is].EqualTo("Status: SHADOW BANNED"))
            Assert.That(list.Items(2).ToolTipText, [Is].EqualTo("Status: PERMANENTLY BANNED"))
            Dim panel = Ui.Field(Of Panel)(main, "PanelBans")
            ' Polls with Ui.WaitUntil until a label for the active MW3 ban appears in the ban
            ' panel, rather than reading the panel just once.
            Assert.That(Ui.WaitUntil(Function() Ui.All(Of Label)(panel).Any(Function(l) l.Text.StartsWith("- Shadowed (Steam)  |  MW3  |"))), [Is].True)
            Dim tray = Ui.Field(Of NotifyIcon)(main, "TrayIcon")
            ' The tray text begins with the header and the first active ban and is cut to exactly
            ' 63 characters, ending in "...".
            Assert.That(tray.Text, Does.StartWith("Active Shadow Bans:" & vbCrLf & "Shadowed (Steam) MW3 ").And.EndsWith("..."))
            Assert.That(tray.Text.Length, [Is].EqualTo(63))

            ' The ban ends a few seconds after it was drawn; the 60-second refresh redraws everything.
            Threading.Thread.Sleep(3500)
            ' The labels are captured before the refresh so the next assertion can check that
            ' every one of them was disposed when the panel was redrawn.
            Dim drawn = Ui.All(Of Label)(panel)
            ' Calls the tray timer's handler directly instead of waiting for the 60-second timer.
            Ui.Invoke(main, "OnTrayTimerTick", main, EventArgs.Empty)
            Assert.That(drawn.All(Function(l) l.IsDisposed), [Is].True, "labels replaced on refresh are freed")
            ' After the refresh, the MW3 record has run out. Shadowed reads Clean, only Banned's
            ' BO6 label is left in the panel, and the tray shows BO6. That record started at
            ' setup, 3.5 seconds or more earlier, so its remaining time reads 4d 23h.
            Assert.That(list.Items(1).ToolTipText, [Is].EqualTo("Status: Clean"))
            Assert.That(Ui.All(Of Label)(panel).Single().Text, Does.StartWith("- Banned (Steam)  |  BO6  |"))
            Assert.That(tray.Text, Does.StartWith("Active Shadow Bans:" & vbCrLf & "Banned (Steam) BO6 4d 23h left"))
        End Using
    End Sub

    <Test>
    Public Sub AddRefusesInvalidAndDuplicateEmailsThenSavesWithBrowsedPicture()
        Dim existing = NewAccount("Existing")
        Dim picture = SolidPicture(Color.Green)
        Using main = OpenMain(New TrackerData With {.Accounts = New List(Of Account) From {existing}})
            ' Fills in the account email and the Activision email, then presses Save on the given
            ' dialog.
            Dim fill = Sub(f As Form, email As String, actEmail As String)
                           Ui.Field(Of TextBox)(f, "TextAccountName").Text = email
                           Ui.Field(Of TextBox)(f, "TextActivisionEmail").Text = actEmail
                           Ui.Find(Of Button)(f, "Save").PerformClick()
                       End Sub
            ' These handlers are set up before the Add account click at the end, which is what
            ' opens the dialog. Here an empty account email must bring up a message titled
            ' Validation, answered with OK.
            Ui.OnWindow("Add account", Sub(f) fill(f, "", ""))
            Ui.Click("Validation", "OK")
            Ui.OnWindow("Add account", Sub(f) fill(f, "not-an-email", ""))
            Ui.Click("Invalid email", "OK")
            ' Checked separately from the account email: a valid account email with a malformed
            ' Activision email "bad@" is still refused as an invalid email.
            Ui.OnWindow("Add account", Sub(f) fill(f, "new@example.com", "bad@"))
            Ui.Click("Invalid email", "OK")
            ' The Activision email differs from the existing account's only in letter case, yet it
            ' is refused as a duplicate, so the comparison ignores case.
            Ui.OnWindow("Add account", Sub(f) fill(f, "new@example.com", "EXISTING@atvi.example"))
            Ui.Click("Duplicate email", "OK")
            ' The same account email in different case, on the same platform as the existing
            ' account, is refused as a duplicate account.
            Ui.OnWindow("Add account", Sub(f) fill(f, "EXISTING@example.com", "new@atvi.example"))
            Ui.Click("Duplicate account", "OK")
            Ui.OnWindow("Add account", Sub(f) Ui.Find(Of Button)(f, "Browse...").PerformClick())
            Ui.ChooseFile("Choose profile picture", picture)
            Ui.OnWindow("Add account", Sub(f)
                                           Assert.That(Ui.Field(Of PictureBox)(f, "PictureProfile").Image, [Is].Not.Null)
                                           Ui.Field(Of ComboBox)(f, "ComboPlatform").SelectedIndex = 1
                                           ' A comma inside the password checks that the value is
                                           ' stored unchanged, as asserted after saving.
                                           Ui.Field(Of TextBox)(f, "TextPlatformPassword").Text = "p,w"
                                           Dim show = Ui.Field(Of Button)(f, "BtnShowPlatPass")
                                           show.PerformClick()
                                           Assert.That(show.Text, [Is].EqualTo("Hide"))
                                           Assert.That(Ui.Field(Of TextBox)(f, "TextPlatformPassword").UseSystemPasswordChar, [Is].False)
                                           ' A display name of blanks only is replaced by the
                                           ' account email, as the saved DisplayName shows below.
                                           Ui.Field(Of TextBox)(f, "TextDisplayName").Text = "  "
                                           fill(f, "EXISTING@example.com", "new@atvi.example")
                                       End Sub)
            Ui.Find(Of Button)(main, "Add account").PerformClick()
            Assert.That(Ui.Field(Of ListView)(main, "ListAccounts").Items.Count, [Is].EqualTo(2))
        End Using

        ' Reads the saved data back. The chosen picture must have been copied into the avatars
        ' folder with identical bytes, so the saved path points to the copy rather than the temp
        ' file.
        Dim added = Storage.Load().Accounts.Last()
        Assert.That(added.Platform, [Is].EqualTo(Platform.BattleNet))
        Assert.That(added.DisplayName, [Is].EqualTo("EXISTING@example.com"))
        Assert.That(added.PlatformPassword, [Is].EqualTo("p,w"))
        Assert.That(Path.GetDirectoryName(added.ProfilePicturePath), [Is].EqualTo(Storage.GetAvatarsFolder()))
        Assert.That(File.ReadAllBytes(added.ProfilePicturePath), [Is].EqualTo(File.ReadAllBytes(picture)))
    End Sub

    <Test>
    Public Sub EditAsksForSelectionThenSavesChangesFromDoubleClick()
        Dim acc = NewAccount("Before")
        Using main = OpenMainAfterStart(New TrackerData With {.Accounts = New List(Of Account) From {acc}})
            Dim list = Ui.Field(Of ListView)(main, "ListAccounts")
            ' Armed before pressing Edit account with nothing selected: a message titled Edit must
            ' appear and is answered with OK.
            Ui.Click("Edit", "OK")
            Ui.Find(Of Button)(main, "Edit account").PerformClick()

            ' The edit dialog is opened here by a double-click on the selected item instead of by
            ' the button. The level " 42 " is expected to be saved trimmed to "42", with the Id
            ' unchanged.
            Ui.OnWindow("Edit account", Sub(f)
                                            Ui.Field(Of TextBox)(f, "TextDisplayName").Text = "After"
                                            Ui.Field(Of TextBox)(f, "TextPlayerLevel").Text = " 42 "
                                            Ui.Find(Of Button)(f, "Save").PerformClick()
                                        End Sub)
            list.Items(0).Selected = True
            Ui.Invoke(list, "OnDoubleClick", EventArgs.Empty)
            Assert.That(list.Items(0).Text, [Is].EqualTo("Steam – After"))
        End Using
        Dim saved = Storage.Load().Accounts.Single()
        Assert.That((saved.Id, saved.DisplayName, saved.PlayerLevel), [Is].EqualTo((acc.Id, "After", "42")))
    End Sub

    <Test>
    Public Sub RemoveAsksThenDropsAccountWithItsBanHistoryOnly()
        Dim gone = NewAccount("Gone")
        Dim kept = NewAccount("Kept")
        Dim data As New TrackerData With {.Accounts = New List(Of Account) From {gone, kept}}
        data.ShadowBanRecords.Add(New ShadowBanRecord(gone.Id, Game.DMZ, Date.Now.AddDays(-9)))
        data.ShadowBanRecords.Add(New ShadowBanRecord(gone.Id, Game.BO6, Date.Now))
        data.ShadowBanRecords.Add(New ShadowBanRecord(kept.Id, Game.BO6, Date.Now))
        Using main = OpenMainAfterStart(data)
            Dim list = Ui.Field(Of ListView)(main, "ListAccounts")
            list.Items(0).Selected = True
            ' The first removal is answered No and must leave both accounts saved. The second is
            ' answered Yes.
            Ui.Click("Confirm", "No")
            Ui.Find(Of Button)(main, "Remove account").PerformClick()
            Assert.That(Storage.Load().Accounts.Count, [Is].EqualTo(2))
            Ui.Click("Confirm", "Yes")
            Ui.Find(Of Button)(main, "Remove account").PerformClick()
            Assert.That(list.Items.Count, [Is].EqualTo(1))
        End Using
        Dim saved = Storage.Load()
        Assert.That(saved.Accounts.Single().Id, [Is].EqualTo(kept.Id))
        ' Both of Gone's records (DMZ and BO6) go with it. Kept's BO6 record must be the only one
        ' left.
        Assert.That(saved.ShadowBanRecords.Select(Function(r) r.AccountId), [Is].EqualTo({kept.Id}))
    End Sub

    <Test>
    Public Sub CopyShortcutsPutEachCredentialOnTheClipboardOrSayItIsMissing()
        Dim full = NewAccount("Copy")
        Dim missing = NewAccount("Missing")
        missing.ActivisionPassword = ""
        Using main = OpenMain(New TrackerData With {.Accounts = New List(Of Account) From {full, missing}})
            Dim list = Ui.Field(Of ListView)(main, "ListAccounts")
            list.Items(0).Selected = True
            Dim copied As New List(Of String)
            For Each button In {"Copy Platform Email", "Copy Platform Pass", "Copy Activision Email", "Copy Activision Pass"}
                Ui.Click("Copied", "OK")
                Ui.Find(Of Button)(main, button).PerformClick()
                copied.Add(Clipboard.GetText())
            Next
            list.Items(1).Selected = True
            ' Missing has an empty Activision password. Copying it brings up a message titled Copy
            ' instead, and the clipboard must still hold the last value copied, "Copy-atvi".
            Ui.Click("Copy", "OK")
            Ui.Find(Of Button)(main, "Copy Activision Pass").PerformClick()
            Assert.That(copied, [Is].EqualTo({"copy@example.com", "Copy-pass", "copy@atvi.example", "Copy-atvi"}))
            Assert.That(Clipboard.GetText(), [Is].EqualTo("Copy-atvi"))
        End Using
    End Sub
End Class
