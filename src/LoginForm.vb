' Runs the password gate for the tracker in one of two modes, chosen in the constructor from
' whether a password is already stored: first-run mode sets a new password with confirmation, and
' login mode checks the entered password. Either mode closes the form with DialogResult.OK on
' success. IsFirstRun drives both the layout in ApplyFirstRunSettings and the branch taken in
' OnActionClick. A successful recovery from the forgot link sets IsFirstRun again and re-runs the
' layout. The window icon is loaded from files beside the executable, and the title bar is tinted
' through DWM once the window has a handle.
Imports System.Runtime.InteropServices
Imports System.IO

Public Class LoginForm

    Private BtnForgot As LinkLabel

    ''' <summary>
    ''' True when no password is stored. A successful recovery-key reset in OnForgotPassword sets it
    ''' back to True so that the next click stores a new password.
    ''' </summary>
    Private IsFirstRun As Boolean
    ''' <summary>
    ''' Gap between the bottom of the client area and the action button. With a 200-pixel client and
    ''' a 30-pixel button, the button's top lands at 200 - 30 - 24 = 146.
    ''' </summary>
    Private Const ButtonMarginFromBottom As Integer = 24

    ''' <summary>
    ''' The dark-mode flag is sent under both 20 and 19. The caption and text colour attributes (35,
    ''' 36) are sent only in the dark theme.
    ''' </summary>
    Private Const DWMWA_USE_IMMERSIVE_DARK_MODE As Integer = 20
    Private Const DWMWA_USE_IMMERSIVE_DARK_MODE_OLD As Integer = 19
    Private Const DWMWA_CAPTION_COLOR As Integer = 35
    Private Const DWMWA_TEXT_COLOR As Integer = 36

    <DllImport("dwmapi.dll")> _
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, dwAttribute As Integer, ByRef pvAttribute As Integer, cbAttribute As Integer) As Integer
    End Function

    Public Sub New()
        ' Read before the designer controls exist because it depends only on storage;
        ' ApplyFirstRunSettings needs it already set.
        IsFirstRun = Not Storage.HasStoredPassword()

        InitializeComponent()

        Dim appIcon = LoadWindowIcon()
        If appIcon IsNot Nothing Then Me.Icon = appIcon

        ' Built in code, not by the designer, so it can only be placed after InitializeComponent
        ' has created BtnAction. OnFormLoad moves it again to follow the button.
        BtnForgot = New LinkLabel With {
            .Text = "Forgot password?",
            .AutoSize = True,
            .Location = New Point(150, BtnAction.Top + 8)
            }
        Me.Controls.Add(BtnForgot)

        ' Must come after BtnForgot is created, because both branches set its Visible property.
        ApplyFirstRunSettings()

        UiTheme.ApplyToForm(Me)
        ' Called after the form-wide theme so these fixed blue link colours are the last ones set.
        ApplyForgotLinkTheme()

        AddHandler BtnAction.Click, AddressOf OnActionClick
        AddHandler BtnForgot.LinkClicked, AddressOf OnForgotPassword
        AddHandler BtnShowPass.Click, AddressOf OnTogglePassword
        AddHandler BtnShowConfirm.Click, AddressOf OnToggleConfirm
        AddHandler Me.Load, AddressOf OnFormLoad

        ' DwmSetWindowAttribute needs Me.Handle, so it is applied again once the window is shown.
        AddHandler Me.Shown, Sub(s, ev)
                                 ApplyTitleBarThemeForCurrentTheme()
                             End Sub

        ' Pressing Enter anywhere on the form runs OnActionClick.
        Me.AcceptButton = BtnAction

    End Sub

    ''' <summary>
    ''' First run shows the confirm row, hides the forgot link and uses a 250-high client. Login
    ''' hides the confirm row and uses 200. Both place the button with the same formula as
    ''' PositionButton.
    ''' </summary>
    Private Sub ApplyFirstRunSettings()
        If IsFirstRun Then
            LabelTitle.Text = "Create a password to protect your tracker"
            BtnAction.Text = "Set password"

            LabelConfirm.Visible = True
            TextConfirm.Visible = True
            BtnShowConfirm.Visible = True

            BtnForgot.Visible = False

            Me.ClientSize = New Size(380, 250)
            BtnAction.Top = 250 - BtnAction.Height - ButtonMarginFromBottom
        Else
            LabelConfirm.Visible = False
            TextConfirm.Visible = False
            BtnShowConfirm.Visible = False

            BtnForgot.Visible = True

            Me.ClientSize = New Size(380, 200)
            PositionButton(200)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the button position from the client height actually in effect at load, then keeps
    ''' the link 8 pixels below the button's top so the two stay aligned.
    ''' </summary>
    Private Sub OnFormLoad(sender As Object, e As EventArgs)
        PositionButton(Me.ClientSize.Height)
        BtnForgot.Top = BtnAction.Top + 8
        ApplyForgotLinkTheme()
        ApplyTitleBarThemeForCurrentTheme()
    End Sub

    Private Sub ApplyForgotLinkTheme()
        If BtnForgot IsNot Nothing Then
            BtnForgot.LinkColor = Color.FromArgb(46, 107, 230)
            BtnForgot.ActiveLinkColor = Color.FromArgb(58, 120, 240)
            BtnForgot.VisitedLinkColor = Color.FromArgb(46, 107, 230)
            ' Clearing the visited state keeps the link drawn in LinkColor after it has been
            ' clicked.
            BtnForgot.LinkVisited = False
        End If
    End Sub

    ''' <summary>
    ''' Tries app.ico first, then two PNG fallbacks in order. Returns Nothing when none is usable,
    ''' in which case the constructor leaves the designer icon in place.
    ''' </summary>
    Private Shared Function LoadWindowIcon() As Icon
        Try
            Dim icoPath = Path.Combine(AppContext.BaseDirectory, "app.ico")
            If File.Exists(icoPath) Then
                Return New Icon(icoPath)
            End If
        Catch
        End Try

        Dim cleanMarkIcon = LoadIconFromPng("sb-mark-clean.png", 32)
        If cleanMarkIcon IsNot Nothing Then Return cleanMarkIcon

        Return LoadIconFromPng("tray-icon-blue.png", 32)
    End Function

    ''' <summary>
    ''' Scales the PNG onto a size-by-size bitmap, turns it into a native icon handle, and returns a
    ''' clone. Icon.FromHandle does not own the handle, so the clone keeps the image alive after
    ''' DestroyIcon frees the handle. Any failure returns Nothing.
    ''' </summary>
    Private Shared Function LoadIconFromPng(fileName As String, size As Integer) As Icon
        Try
            Dim pngPath = Path.Combine(AppContext.BaseDirectory, fileName)
            If Not File.Exists(pngPath) Then Return Nothing
            Using img As Image = Image.FromFile(pngPath)
                If Not IsUsableIconImage(img) Then Return Nothing
                Using bmp As New Bitmap(img)
                    Using scaled As New Bitmap(size, size)
                        Using g As Graphics = Graphics.FromImage(scaled)
                            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                            g.DrawImage(bmp, 0, 0, size, size)
                        End Using
                        Dim hIcon = scaled.GetHicon()
                        Try
                            Using ico = Icon.FromHandle(hIcon)
                                ' The Finally block still runs after this Return, so the handle is
                                ' destroyed only once the clone exists.
                                Return DirectCast(ico.Clone(), Icon)
                            End Using
                        Finally
                            DestroyIcon(hIcon)
                        End Try
                    End Using
                End Using
            End Using
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts sides from 16 to 512 pixels that are nearly square. For example, 64×66 passes
    ''' (difference 2), while 64×67 or 8×8 is rejected.
    ''' </summary>
    Private Shared Function IsUsableIconImage(img As Image) As Boolean
        If img Is Nothing Then Return False
        If img.Width < 16 OrElse img.Height < 16 Then Return False
        If img.Width > 512 OrElse img.Height > 512 Then Return False
        Return Math.Abs(img.Width - img.Height) <= 2
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Any exception, such as a failing native call, is swallowed so that theming never blocks
    ''' login. The DWM return codes are not checked.
    ''' </summary>
    Private Sub ApplyTitleBarThemeForCurrentTheme()
        Try
            Dim dark = (UiTheme.CurrentTheme = UiTheme.AppTheme.Dark)
            Dim useDark As Integer = If(dark, 1, 0)
            ' The size of an Integer, 4 bytes, as the DWM call expects for these attributes.
            Dim attrSize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(GetType(Integer))

            DwmSetWindowAttribute(Me.Handle, DWMWA_USE_IMMERSIVE_DARK_MODE, useDark, attrSize)
            DwmSetWindowAttribute(Me.Handle, DWMWA_USE_IMMERSIVE_DARK_MODE_OLD, useDark, attrSize)

            If dark Then
                ' ToWin32 produces a COLORREF value, which is the colour form DWM takes.
                Dim captionColor As Integer = ColorTranslator.ToWin32(Color.FromArgb(20, 34, 58))
                Dim textColor As Integer = ColorTranslator.ToWin32(Color.FromArgb(242, 246, 255))
                DwmSetWindowAttribute(Me.Handle, DWMWA_CAPTION_COLOR, captionColor, attrSize)
                DwmSetWindowAttribute(Me.Handle, DWMWA_TEXT_COLOR, textColor, attrSize)
            End If
        Catch
        End Try
    End Sub

    Private Sub PositionButton(clientHeight As Integer)
        BtnAction.Top = clientHeight - BtnAction.Height - ButtonMarginFromBottom
    End Sub

    Private Const ButtonFixedTop As Integer = -1

    ''' <summary>
    ''' Switches the field between masked and plain text. The button caption names the action the
    ''' next click will perform.
    ''' </summary>
    Private Sub OnTogglePassword(sender As Object, e As EventArgs)
        If TextPassword.UseSystemPasswordChar Then
            TextPassword.UseSystemPasswordChar = False
            TextPassword.PasswordChar = ChrW(0)
            BtnShowPass.Text = "Hide"
        Else
            TextPassword.UseSystemPasswordChar = True
            TextPassword.PasswordChar = "*"c
            BtnShowPass.Text = "Show"
        End If
    End Sub

    Private Sub OnToggleConfirm(sender As Object, e As EventArgs)
        If TextConfirm.UseSystemPasswordChar Then
            TextConfirm.UseSystemPasswordChar = False
            TextConfirm.PasswordChar = ChrW(0)
            BtnShowConfirm.Text = "Hide"
        Else
            TextConfirm.UseSystemPasswordChar = True
            TextConfirm.PasswordChar = "*"c
            BtnShowConfirm.Text = "Show"
        End If
    End Sub

    ''' <summary>
    ''' Without a stored recovery key it warns and stops. If the recovery dialog returns OK, the
    ''' form switches to first-run mode so the user sets a new password through OnActionClick.
    ''' </summary>
    Private Sub OnForgotPassword(sender As Object, e As LinkLabelLinkClickedEventArgs)
        If Not Storage.HasRecoveryKey() Then
            MessageBox.Show(
                "No recovery key was set for this installation." & vbCrLf &
                "You cannot reset the password without a recovery key.",
                "No recovery key",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning
            )
            Return
        End If

        Using dlg As New RecoveryKeyForm()
            If dlg.ShowDialog() = DialogResult.OK Then
                MessageBox.Show(
                    "Password has been reset. You can now set a new password.",
                    "Password reset",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information
                )

                IsFirstRun = True
                ApplyFirstRunSettings()
                ' Clears the old entry and moves focus so the new password can be typed straight
                ' away.
                TextPassword.Clear()
                TextPassword.Focus()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' In first-run mode a blank or whitespace-only password, or a mismatched confirmation, keeps
    ''' the form open. Otherwise it stores the password and a freshly generated key, then shows the
    ''' key before closing.
    ''' </summary>
    Private Sub OnActionClick(sender As Object, e As EventArgs)
        If IsFirstRun Then
            If String.IsNullOrWhiteSpace(TextPassword.Text) Then
                MessageBox.Show("Please enter a password.", "Invalid",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            If TextPassword.Text <> TextConfirm.Text Then
                MessageBox.Show("Password and confirmation do not match.", "Invalid",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Dim newKey As String = Storage.GenerateRecoveryKey()
            Storage.SetPassword(TextPassword.Text)
            Storage.SetRecoveryKey(newKey)

            ' Runs modally, so the login form closes only after the user dismisses the key dialog.
            ShowRecoveryKey(newKey)

            Me.DialogResult = DialogResult.OK
            Me.Close()
        Else
            ' A wrong password only shows a message and leaves the form open for another try;
            ' attempts are not counted.
            If Storage.VerifyPassword(TextPassword.Text) Then
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Else
                MessageBox.Show("Incorrect password.", "Login failed",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a fixed dialog in code to show the key once, with a copy button and a close button.
    ''' The Using block disposes it after ShowDialog returns.
    ''' </summary>
    Private Sub ShowRecoveryKey(key As String)
        Using frm As New Form()
            frm.Text = "Your Recovery Key"
            frm.Size = New Size(420, 260)
            frm.StartPosition = FormStartPosition.CenterParent
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.MaximizeBox = False
            frm.MinimizeBox = False

            Dim lbl As New Label With {
                .Text = "IMPORTANT: Write down or save this recovery key." & vbCrLf &
                        "You will need it to reset your password if you forget it." & vbCrLf &
                        "This key will only be shown ONCE.",
                .AutoSize = False,
                .Size = New Size(380, 60),
                .Location = New Point(15, 15),
                .Font = New Drawing.Font("Segoe UI", 9.0!, FontStyle.Regular),
                .ForeColor = Color.DarkRed
            }

            Dim txt As New TextBox With {
                .Text = key,
                .Location = New Point(15, 85),
                .Size = New Size(370, 35),
                .Font = New Drawing.Font("Consolas", 16.0!, FontStyle.Bold),
                .TextAlign = HorizontalAlignment.Center,
                .ReadOnly = True,
                .BackColor = Color.White
            }

            Dim btnCopy As New Button With {
                .Text = "Copy to clipboard",
                .Location = New Point(15, 130),
                .Size = New Size(140, 30)
            }
            AddHandler btnCopy.Click, Sub(s, ev)
                                          ' Copies the key captured by this lambda, which is the
                                          ' same string shown in the read-only box.
                                          Clipboard.SetText(key)
                                          MessageBox.Show("Recovery key copied to clipboard.", "Copied",
                                                          MessageBoxButtons.OK, MessageBoxIcon.Information)
                                      End Sub

            Dim btnClose As New Button With {
                .Text = "I have saved my key",
                .Location = New Point(15, 175),
                .Size = New Size(370, 32)
            }
            ' Closing ends ShowDialog; disposal is left to the enclosing Using.
            AddHandler btnClose.Click, Sub(s, ev) frm.Close()

            frm.AcceptButton = btnClose
            frm.Controls.Add(lbl)
            frm.Controls.Add(txt)
            frm.Controls.Add(btnCopy)
            frm.Controls.Add(btnClose)

            frm.ShowDialog()
        End Using
    End Sub

End Class
