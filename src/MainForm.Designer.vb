Partial Class MainForm
    Inherits Form

    Private ListAccounts As ListView
    Private ImageListLarge As ImageList
    Private BtnAdd As Button
    Private BtnEdit As Button
    Private BtnRecordBan As Button
    Private BtnRemove As Button
    Private BtnStatus As Button
    Private BtnCopyUser As Button
    Private BtnCopyPass As Button
    Private BtnCopyActUser As Button
    Private BtnCopyActPass As Button
    Private MenuMain As MenuStrip
    Private MenuBrandLogo As ToolStripLabel
    Private PanelAccountsCard As ModernPanel
    Private PanelActionsCard As ModernPanel
    Private PanelBans As ModernPanel
    Private LabelBans As Label
    Private TrayIcon As NotifyIcon
    Private TrayMenu As ContextMenuStrip
    Private TrayTimer As Timer
    Private MenuToggleTray As ToolStripMenuItem
    Private MenuThemeLight As ToolStripMenuItem
    Private MenuThemeDark As ToolStripMenuItem

    Private Sub InitializeComponent()
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi

        Text = "Shadow Ban Tracker v" & UpdateService.GetCurrentVersion() & " – Steam / Battle.net / Xbox Game Pass"
        Size = New Size(780, 550)
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False

        Try
            Dim appIcoPath As String = IO.Path.Combine(AppContext.BaseDirectory, "app.ico")
            If IO.File.Exists(appIcoPath) Then Icon = New Icon(appIcoPath)
        Catch
        End Try

        MenuMain = New MenuStrip
        MenuMain.AutoSize = False
        MenuMain.Height = 46
        Dim menuSettings = New ToolStripMenuItem("Settings")
        Dim menuChangePass = New ToolStripMenuItem("Change password")
        AddHandler menuChangePass.Click, AddressOf OnChangePassword
        menuSettings.DropDownItems.Add(menuChangePass)
        MenuToggleTray = New ToolStripMenuItem("Show tray icon") With {.CheckOnClick = True, .Checked = True}
        AddHandler MenuToggleTray.Click, AddressOf OnToggleTrayIcon
        menuSettings.DropDownItems.Add(MenuToggleTray)
        menuSettings.DropDownItems.Add(New ToolStripSeparator())
        Dim menuManageLicense = New ToolStripMenuItem("Manage license...")
        AddHandler menuManageLicense.Click, AddressOf OnManageLicense
        menuSettings.DropDownItems.Add(menuManageLicense)
        Dim menuDeactivateDevice = New ToolStripMenuItem("Deactivate this device")
        AddHandler menuDeactivateDevice.Click, AddressOf OnDeactivateDevice
        menuSettings.DropDownItems.Add(menuDeactivateDevice)
        Dim menuTheme = New ToolStripMenuItem("Theme")
        MenuThemeLight = New ToolStripMenuItem("Light") With {.CheckOnClick = True}
        MenuThemeDark = New ToolStripMenuItem("Dark") With {.CheckOnClick = True}
        AddHandler MenuThemeLight.Click, Sub(s, ev) ApplyThemeChoice(UiTheme.AppTheme.Light)
        AddHandler MenuThemeDark.Click, Sub(s, ev) ApplyThemeChoice(UiTheme.AppTheme.Dark)
        menuTheme.DropDownItems.Add(MenuThemeLight)
        menuTheme.DropDownItems.Add(MenuThemeDark)
        menuSettings.DropDownItems.Add(menuTheme)
        UpdateThemeMenuChecks()
        menuSettings.DropDownItems.Add(New ToolStripSeparator())
        Dim menuExport = New ToolStripMenuItem("Export accounts...")
        AddHandler menuExport.Click, AddressOf OnExportAccounts
        menuSettings.DropDownItems.Add(menuExport)
        Dim menuImport = New ToolStripMenuItem("Import accounts...")
        AddHandler menuImport.Click, AddressOf OnImportAccounts
        menuSettings.DropDownItems.Add(menuImport)
        menuSettings.DropDownItems.Add(New ToolStripSeparator())
        Dim menuCheckUpdatesSettings = New ToolStripMenuItem("Check for updates...")
        AddHandler menuCheckUpdatesSettings.Click, AddressOf OnCheckForUpdates
        menuSettings.DropDownItems.Add(menuCheckUpdatesSettings)

        Dim menuHelp = New ToolStripMenuItem("Help")
        Dim menuCheckUpdatesHelp = New ToolStripMenuItem("Check for updates...")
        AddHandler menuCheckUpdatesHelp.Click, AddressOf OnCheckForUpdates
        menuHelp.DropDownItems.Add(menuCheckUpdatesHelp)
        menuHelp.DropDownItems.Add(New ToolStripSeparator())
        Dim menuAbout = New ToolStripMenuItem("About")
        AddHandler menuAbout.Click, AddressOf OnAbout
        menuHelp.DropDownItems.Add(menuAbout)

        MenuBrandLogo = New ToolStripLabel("Shadow Ban Tracker") With {
            .Alignment = ToolStripItemAlignment.Right,
            .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
            .DisplayStyle = ToolStripItemDisplayStyle.Text
        }

        MenuMain.Items.Add(menuSettings)
        MenuMain.Items.Add(menuHelp)
        MenuMain.Items.Add(MenuBrandLogo)
        MainMenuStrip = MenuMain

        ImageListLarge = New ImageList With {
            .ImageSize = New Size(56, 56),
            .ColorDepth = ColorDepth.Depth32Bit
        }

        PanelAccountsCard = New ModernPanel With {.Location = New Point(12, 50), .Size = New Size(552, 320), .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left, .Padding = New Padding(8)}
        ListAccounts = New ListView With {
            .View = View.LargeIcon,
            .LargeImageList = ImageListLarge,
            .Location = New Point(8, 8),
            .Size = New Size(536, 304),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom,
            .FullRowSelect = True,
            .MultiSelect = False,
            .ShowItemToolTips = True,
            .HideSelection = False,
            .HoverSelection = True,
            .HotTracking = True
        }
        AddHandler ListAccounts.DoubleClick, AddressOf OnEditAccount
        AddHandler ListAccounts.HandleCreated, Sub(s, ev)
                                                   Dim iconSpacingX As Integer = 106
                                                   Dim iconSpacingY As Integer = 96
                                                   SendMessage(ListAccounts.Handle, LVM_SETICONSPACING, IntPtr.Zero, New IntPtr(iconSpacingY * 65536 + iconSpacingX))
                                               End Sub

        PanelActionsCard = New ModernPanel With {
            .Location = New Point(576, 50),
            .Size = New Size(170, 320),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .Padding = New Padding(12, 10, 12, 10)
        }
        Const btnX As Integer = 12
        Const btnWidth As Integer = 146
        Const btnHeight As Integer = 26
        Dim actionsTitle As New Label With {
            .Text = "Quick actions",
            .Location = New Point(btnX, 8),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        }
        Dim shortcutsTitle As New Label With {
            .Text = "Copy shortcuts",
            .Location = New Point(btnX, 182),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        }

        BtnAdd = New Button With {.Text = "Add account", .Location = New Point(btnX, 30), .Size = New Size(btnWidth, btnHeight)}
        AddHandler BtnAdd.Click, AddressOf OnAddAccount
        BtnEdit = New Button With {.Text = "Edit account", .Location = New Point(btnX, 60), .Size = New Size(btnWidth, btnHeight)}
        AddHandler BtnEdit.Click, AddressOf OnEditAccountClick
        BtnRecordBan = New Button With {.Text = "Record shadow ban", .Location = New Point(btnX, 90), .Size = New Size(btnWidth, btnHeight)}
        AddHandler BtnRecordBan.Click, AddressOf OnRecordBan
        BtnStatus = New Button With {.Text = "View ban status", .Location = New Point(btnX, 120), .Size = New Size(btnWidth, btnHeight)}
        AddHandler BtnStatus.Click, AddressOf OnViewStatus
        BtnRemove = New Button With {.Text = "Remove account", .Location = New Point(btnX, 150), .Size = New Size(btnWidth, btnHeight)}
        AddHandler BtnRemove.Click, AddressOf OnRemoveAccount
        BtnCopyUser = New Button With {.Text = "Copy Platform Email", .Location = New Point(btnX, 202), .Size = New Size(btnWidth, btnHeight)}
        AddHandler BtnCopyUser.Click, AddressOf OnCopyUsername
        BtnCopyPass = New Button With {.Text = "Copy Platform Pass", .Location = New Point(btnX, 230), .Size = New Size(btnWidth, btnHeight)}
        AddHandler BtnCopyPass.Click, AddressOf OnCopyPassword
        BtnCopyActUser = New Button With {.Text = "Copy Activision Email", .Location = New Point(btnX, 258), .Size = New Size(btnWidth, btnHeight)}
        AddHandler BtnCopyActUser.Click, AddressOf OnCopyActivisionEmail
        BtnCopyActPass = New Button With {.Text = "Copy Activision Pass", .Location = New Point(btnX, 286), .Size = New Size(btnWidth, btnHeight)}
        AddHandler BtnCopyActPass.Click, AddressOf OnCopyActivisionPassword

        LabelBans = New Label With {.Text = "Active shadow bans:", .AutoSize = True, .Location = New Point(12, 378), .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)}

        PanelBans = New ModernPanel With {
            .Location = New Point(12, 398),
            .Size = New Size(740, 100),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .AutoScroll = True,
            .Padding = New Padding(6)
        }

        ' System tray icon
        TrayIcon = New NotifyIcon With {.Text = "Shadow Ban Tracker", .Visible = True}
        Try
            Dim cleanTrayIcon = LoadTrayIconFromPng("sb-mark-clean.png", 16)
            If cleanTrayIcon Is Nothing Then cleanTrayIcon = LoadTrayIconFromPng("tray-icon-blue.png", 16)
            If cleanTrayIcon IsNot Nothing Then
                TrayIcon.Icon = cleanTrayIcon
            Else
                Dim trayIco As String = IO.Path.Combine(AppContext.BaseDirectory, "app.ico")
                TrayIcon.Icon = If(IO.File.Exists(trayIco), New Icon(trayIco), SystemIcons.Information)
            End If
        Catch
            TrayIcon.Icon = SystemIcons.Information
        End Try
        TrayMenu = New ContextMenuStrip
        Dim menuOpen = New ToolStripMenuItem("Open")
        AddHandler menuOpen.Click, Sub(s, ev)
                                       Show()
                                       WindowState = FormWindowState.Normal
                                       Activate()
                                   End Sub
        Dim menuExitTray = New ToolStripMenuItem("Exit")
        AddHandler menuExitTray.Click, Sub(s, ev)
                                           If ShowThemedConfirmExit() = DialogResult.Yes Then
                                               TrayIcon.Visible = False
                                               Application.Exit()
                                           End If
                                       End Sub
        TrayMenu.Items.Add(menuOpen)
        TrayMenu.Items.Add(New ToolStripSeparator())
        TrayMenu.Items.Add(menuExitTray)
        UiTheme.ApplyToContextMenu(TrayMenu)
        TrayIcon.ContextMenuStrip = TrayMenu
        AddHandler TrayIcon.DoubleClick, Sub(s, ev)
                                             Show()
                                             WindowState = FormWindowState.Normal
                                             Activate()
                                         End Sub

        TrayTimer = New System.Windows.Forms.Timer With {.Interval = 60000}
        AddHandler TrayTimer.Tick, AddressOf OnTrayTimerTick
        TrayTimer.Start()

        Controls.Add(MenuMain)
        PanelAccountsCard.Controls.Add(ListAccounts)
        PanelActionsCard.Controls.Add(actionsTitle)
        PanelActionsCard.Controls.Add(shortcutsTitle)
        PanelActionsCard.Controls.Add(BtnAdd)
        PanelActionsCard.Controls.Add(BtnEdit)
        PanelActionsCard.Controls.Add(BtnRecordBan)
        PanelActionsCard.Controls.Add(BtnStatus)
        PanelActionsCard.Controls.Add(BtnRemove)
        PanelActionsCard.Controls.Add(BtnCopyUser)
        PanelActionsCard.Controls.Add(BtnCopyPass)
        PanelActionsCard.Controls.Add(BtnCopyActUser)
        PanelActionsCard.Controls.Add(BtnCopyActPass)
        Controls.Add(PanelAccountsCard)
        Controls.Add(PanelActionsCard)
        Controls.Add(LabelBans)
        Controls.Add(PanelBans)

    End Sub

End Class
