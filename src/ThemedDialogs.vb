''' <summary>
''' Shows themed message boxes and confirmation dialogs.
''' </summary>
Public Module ThemedDialogs

    ''' <summary>
    ''' Shows a themed dialog. Use buttons = MessageBoxButtons.YesNo for Yes/No, and check
    ''' DialogResult.OK (or Yes) for confirm.
    ''' </summary>
    Public Function Show(owner As IWin32Window,
                       message As String,
                       title As String,
                       Optional buttons As MessageBoxButtons = MessageBoxButtons.OK,
                       Optional icon As MessageBoxIcon = MessageBoxIcon.Information) As DialogResult
        ' A new form is built on every call, and the Using block disposes it, along with its
        ' controls, once ShowDialog returns.
        Using dlg As New Form() With {
            .Text = title,
            .Size = New Size(420, 190),
            .StartPosition = FormStartPosition.CenterParent,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MaximizeBox = False,
            .MinimizeBox = False,
            .ShowInTaskbar = False
        }
            Dim iconSize As Integer = 32
            Dim pic As New PictureBox() With {
                .Location = New Point(16, 28),
                .Size = New Size(iconSize, iconSize),
                .SizeMode = PictureBoxSizeMode.StretchImage
            }
            ' Error, Warning and Question each get their own image, and MessageBoxIcon aliases
            ' with equal values (Hand, Stop, Exclamation, Asterisk) fall into the same cases; None
            ' and anything else show the Information icon.
            Select Case icon
                Case MessageBoxIcon.Error
                    pic.Image = SystemIcons.Error.ToBitmap()
                Case MessageBoxIcon.Warning
                    pic.Image = SystemIcons.Warning.ToBitmap()
                Case MessageBoxIcon.Question
                    pic.Image = SystemIcons.Question.ToBitmap()
                Case Else
                    pic.Image = SystemIcons.Information.ToBitmap()
            End Select

            ' Text that does not fit the fixed 338 by 78 label is cut off with an ellipsis instead
            ' of growing the dialog.
            Dim lbl As New Label() With {
                .Text = message,
                .Location = New Point(58, 24),
                .Size = New Size(338, 78),
                .AutoEllipsis = True
            }

            Dim btnOk As New Button() With {.Size = New Size(86, 30)}
            Dim btnCancel As New Button() With {.Size = New Size(86, 30)}
            Dim okResult As DialogResult = DialogResult.OK
            Dim cancelResult As DialogResult = DialogResult.None

            ' Only YesNo gets two buttons; any other value, for example OKCancel or YesNoCancel,
            ' shows a single OK button that returns OK.
            If buttons = MessageBoxButtons.YesNo Then
                btnOk.Text = "Yes"
                btnCancel.Text = "No"
                okResult = DialogResult.Yes
                cancelResult = DialogResult.No
                btnOk.Location = New Point(230, 116)
                btnCancel.Location = New Point(322, 116)
                dlg.Controls.Add(btnCancel)
                dlg.CancelButton = btnCancel
            Else
                btnOk.Text = "OK"
                btnOk.Location = New Point(322, 116)
                ' With one button, Escape also clicks OK, so the caller sees OK either way.
                dlg.CancelButton = btnOk
            End If
            AddHandler btnOk.Click, Sub()
                                        dlg.DialogResult = okResult
                                        dlg.Close()
                                    End Sub
            AddHandler btnCancel.Click, Sub()
                                            dlg.DialogResult = cancelResult
                                            dlg.Close()
                                        End Sub

            dlg.Controls.Add(pic)
            dlg.Controls.Add(lbl)
            dlg.Controls.Add(btnOk)

            ' Enter clicks OK, or Yes in YesNo mode.
            dlg.AcceptButton = btnOk

            ' The theme is applied last, once every control is already on the form.
            UiTheme.ApplyToForm(dlg)

            ' Closing with the title-bar button returns Cancel, which is neither Yes nor No in
            ' YesNo mode.
            Return dlg.ShowDialog(owner)
        End Using
    End Function
End Module
