''' <summary>
''' Dialog for changing the stored password: the constructor themes the form and wires Save and
''' Cancel, and Save runs three checks in order before calling Storage.SetPassword and closing.
''' </summary>
Public Class ChangePasswordForm

    Public Sub New()
        InitializeComponent()
        ' Theme.
        UiTheme.ApplyToForm(Me)

        AddHandler BtnSave.Click, AddressOf OnSave
        AddHandler BtnCancel.Click, AddressOf OnCancel
    End Sub

    Private Sub OnSave(sender As Object, e As EventArgs)
        ' Each failed check shows a warning and returns, leaving the form open with its fields
        ' intact; the current password is checked first, so a blank or mismatched new password is
        ' reported only once it passes.
        If Not Storage.VerifyPassword(TextCurrentPass.Text) Then
            MessageBox.Show("Current password is incorrect.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If String.IsNullOrWhiteSpace(TextNewPass.Text) Then
            MessageBox.Show("New password cannot be empty.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If TextNewPass.Text <> TextConfirmPass.Text Then
            MessageBox.Show("New password and confirmation do not match.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Storage.SetPassword(TextNewPass.Text)
        MessageBox.Show("Password changed successfully.", "Done", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Close()
    End Sub

    Private Sub OnCancel(sender As Object, e As EventArgs)
        Close()
    End Sub
End Class
