' Resets the stored password by means of the recovery key and then replaces that key. OnReset
' requires a key that passes Storage.VerifyRecoveryKey, then a non-blank new password that matches
' its confirmation. Any failure shows a message and returns before the password is set. On success
' it sets the password, generates and stores a new key, shows that key, copies it to the clipboard
' and closes with OK.
Option Strict On
Option Explicit On

Public Class RecoveryKeyForm
    Inherits Form

    Private TextRecoveryKey As TextBox
    Private TextNewPassword As TextBox
    Private TextConfirmPassword As TextBox
    Private BtnReset As Button
    Private BtnCancel As Button

    Public Sub New()
        InitializeComponent()
        UiTheme.ApplyToForm(Me)

        ' Event wiring
        AddHandler BtnReset.Click, AddressOf OnReset
        ' Esc also reaches this handler, because BtnCancel is made the CancelButton below.
        AddHandler BtnCancel.Click, Sub(s As Object, ev As EventArgs)
                                        DialogResult = DialogResult.Cancel
                                        Close()
                                    End Sub

        AcceptButton = BtnReset
        CancelButton = BtnCancel
    End Sub

    Private Sub InitializeComponent()
        ' Create UI components
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = AutoScaleMode.Dpi
        Text = "Password Recovery"
        Size = New Size(400, 300)
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        Dim lblInstruction = New Label With {
    .Text = "Enter your recovery key and choose a new password.",
    .AutoSize = True,
    .Location = New Point(15, 15),
    .Font = New Font("Segoe UI", 9)
}

        Dim lblRecoveryKey = New Label With {.Text = "Recovery key:", .AutoSize = True, .Location = New Point(15, 45)}
        TextRecoveryKey = New TextBox With {
            .Location = New Point(15, 63),
            .Size = New Size(350, 23),
            .Font = New Font("Consolas", 11),
            .CharacterCasing = CharacterCasing.Upper
        }

        Dim lblNewPassword = New Label With {.Text = "New password:", .AutoSize = True, .Location = New Point(15, 98)}
        TextNewPassword = New TextBox With {.Location = New Point(15, 116), .Size = New Size(350, 23), .UseSystemPasswordChar = True, .PasswordChar = "*"c}

        Dim lblConfirmPassword = New Label With {.Text = "Confirm new password:", .AutoSize = True, .Location = New Point(15, 148)}
        TextConfirmPassword = New TextBox With {.Location = New Point(15, 166), .Size = New Size(350, 23), .UseSystemPasswordChar = True, .PasswordChar = "*"c}

        BtnReset = New Button With {.Text = "Reset password", .Location = New Point(15, 210), .Size = New Size(120, 32)}
        BtnCancel = New Button With {.Text = "Cancel", .Location = New Point(145, 210), .Size = New Size(90, 32)}

        Controls.Add(lblInstruction)
        Controls.Add(lblRecoveryKey)
        Controls.Add(TextRecoveryKey)
        Controls.Add(lblNewPassword)
        Controls.Add(TextNewPassword)
        Controls.Add(lblConfirmPassword)
        Controls.Add(TextConfirmPassword)
        Controls.Add(BtnReset)
        Controls.Add(BtnCancel)
    End Sub

    Private Sub OnReset(sender As Object, e As EventArgs)
        ' The key is trimmed before checking, and the box upper-cases what is typed, so the key
        ' reaches verification in capitals.
        Dim recoveryKey = TextRecoveryKey.Text.Trim()

        ' Validate recovery key
        If String.IsNullOrWhiteSpace(recoveryKey) Then
            MessageBox.Show("Please enter your recovery key.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Verify recovery key
        If Not Storage.VerifyRecoveryKey(recoveryKey) Then
            MessageBox.Show("Invalid recovery key. Please check and try again.", "Invalid key", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' Validate new password
        If String.IsNullOrWhiteSpace(TextNewPassword.Text) Then
            MessageBox.Show("Please enter a new password.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Only a wholly blank password is refused above. The text is never trimmed, so leading or
        ' trailing spaces stay part of the password and must match in both boxes.
        If TextNewPassword.Text <> TextConfirmPassword.Text Then
            MessageBox.Show("Password and confirmation do not match.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Set new password
        Storage.SetPassword(TextNewPassword.Text)

        ' Generate a new recovery key
        Dim newKey = Storage.GenerateRecoveryKey()
        ' The new key is stored before it is displayed, so it is already in effect even if the
        ' user closes the message without noting it; the clipboard copy below is a second chance
        ' to keep it.
        Storage.SetRecoveryKey(newKey)

        ' Display new recovery key to user
        MessageBox.Show("Password has been reset successfully!" & vbCrLf & vbCrLf &
                          "Your NEW recovery key is:" & vbCrLf & vbCrLf &
                       newKey & vbCrLf & vbCrLf &
                        "Write this down! It replaces your old recovery key.",
                       "New Recovery Key", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' Copy new recovery key to clipboard
        Clipboard.SetText(newKey)
        MessageBox.Show("New recovery key has been copied to your clipboard.", "Copied", MessageBoxButtons.OK, MessageBoxIcon.Information)

        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
