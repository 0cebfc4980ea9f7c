Partial Class ChangePasswordForm
    Inherits Form

    Private TextCurrentPass As TextBox
    Private TextNewPass As TextBox
    Private TextConfirmPass As TextBox
    Private BtnSave As Button
    Private BtnCancel As Button

    Private Sub InitializeComponent()
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Text = "Change password"
        Size = New Size(380, 280)
        MinimumSize = New Size(380, 280)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        Dim lblCurrent As New Label With {.Text = "Current password:", .AutoSize = True, .Location = New Point(20, 20)}
        TextCurrentPass = New TextBox With {
            .Location = New Point(20, 38), .Size = New Size(320, 23),
            .PasswordChar = "*"c, .UseSystemPasswordChar = True
        }

        Dim lblNew As New Label With {.Text = "New password:", .AutoSize = True, .Location = New Point(20, 72)}
        TextNewPass = New TextBox With {
            .Location = New Point(20, 90), .Size = New Size(320, 23),
            .PasswordChar = "*"c, .UseSystemPasswordChar = True
        }

        Dim lblConfirm As New Label With {.Text = "Confirm new password:", .AutoSize = True, .Location = New Point(20, 124)}
        TextConfirmPass = New TextBox With {
            .Location = New Point(20, 142), .Size = New Size(320, 23),
            .PasswordChar = "*"c, .UseSystemPasswordChar = True
        }

        BtnSave = New Button With {.Text = "Change", .Location = New Point(20, 190), .Size = New Size(90, 28)}
        BtnCancel = New Button With {.Text = "Cancel", .Location = New Point(118, 190), .Size = New Size(90, 28)}
        AcceptButton = BtnSave
        CancelButton = BtnCancel

        Controls.Add(lblCurrent)
        Controls.Add(TextCurrentPass)
        Controls.Add(lblNew)
        Controls.Add(TextNewPass)
        Controls.Add(lblConfirm)
        Controls.Add(TextConfirmPass)
        Controls.Add(BtnSave)
        Controls.Add(BtnCancel)
    End Sub
End Class
