Imports System.IO

''' <summary>Jobs 2 to 4: first-run password, login, and reset through the recovery key.</summary>
Public Class SignInTests
    Inherits UiTest

    Private Const LoginTitle As String = "Shadow Ban Tracker – Login"

    ''' <summary>The unsalted SHA-256 that login.dat held before salting, as uppercase hex.</summary>
    Private Shared Function UnsaltedHash(password As String) As String
        Return CryptoHash.Sha256Hex(password).ToUpperInvariant()
    End Function

    Private Shared ReadOnly Property LoginFile As String
        Get
            ' This is Storage's data folder, which the SetUp empties before each test, so every
            ' test begins with no login.dat.
            Return Path.Combine(Storage.GetAppDataFolder(), "login.dat")
        End Get
    End Property

    ''' <summary>
    ''' Sets the password box by its private field name, then clicks the action button. The confirm
    ''' box is filled only when a value is given, as on the first-run screen.
    ''' </summary>
    Private Shared Sub TypeAndSubmit(f As Form, password As String, Optional confirm As String = Nothing)
        Ui.Field(Of TextBox)(f, "TextPassword").Text = password
        If confirm IsNot Nothing Then Ui.Field(Of TextBox)(f, "TextConfirm").Text = confirm
        Ui.Field(Of Button)(f, "BtnAction").PerformClick()
    End Sub

    Private Shared Sub ClickForgot(f As Form)
        ' The link is found by its text. Its protected OnLinkClicked is then called through
        ' reflection with its first link, as a real click would raise it.
        Dim link = Ui.Find(Of LinkLabel)(f, "Forgot password?")
        Ui.Invoke(link, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(link.Links(0)))
    End Sub

    <Test>
    Public Sub FirstRunRefusesEmptyAndMismatchThenSetsPasswordAndShowsKeyOnce()
        Dim key As String = Nothing
        ' Steps are only queued here. They run in order once ShowDialog below starts the modal
        ' loop. A blank password with a matching confirm is refused with an Invalid message.
        Ui.OnWindow(LoginTitle, Sub(f) TypeAndSubmit(f, " ", " "))
        Ui.Click("Invalid", "OK")
        Ui.OnWindow(LoginTitle, Sub(f) TypeAndSubmit(f, "secret1", "secret2"))
        Ui.Click("Invalid", "OK")
        Ui.OnWindow(LoginTitle, Sub(f) TypeAndSubmit(f, "secret1", "secret1"))
        ' After the password is set, the key window opens. Its only text box holds the key, which
        ' is read before the copy button puts it on the clipboard.
        Ui.OnWindow("Your Recovery Key", Sub(f)
                                             key = Ui.Find(Of TextBox)(f).Text
                                             Ui.Find(Of Button)(f, "Copy to clipboard").PerformClick()
                                         End Sub)
        Ui.Click("Copied", "OK")
        Ui.Click("Your Recovery Key", "I have saved my key")
        ' The whole queued sequence runs inside this one dialog, which must return OK once the
        ' password is set.
        Using login As New LoginForm()
            Assert.That(login.ShowDialog(), [Is].EqualTo(DialogResult.OK))
        End Using

        ' Four dashed groups of four characters, from an alphabet without I, O, 0 and 1.
        Assert.That(key, Does.Match("^[A-HJ-NP-Z2-9]{4}(-[A-HJ-NP-Z2-9]{4}){3}$"))
        Assert.That(Clipboard.GetText(), [Is].EqualTo(key))
        Assert.That(Storage.VerifyPassword("secret1"), [Is].True)
        ' The file must not contain the plain unsalted hash, which shows the stored password was
        ' salted.
        Assert.That(File.ReadAllText(LoginFile), Does.Not.Contain(UnsaltedHash("secret1")), "salted")
        Assert.That(Storage.VerifyRecoveryKey(key), [Is].True)
    End Sub

    <Test>
    Public Sub LoginRefusesWrongPasswordThenAcceptsStoredOneAndShowHideToggles()
        ' Stored as a version before salting wrote it: it still signs in, and is then salted.
        File.WriteAllText(LoginFile, UnsaltedHash("right horse"))
        ' Show turns the box to plain text and the button to Hide. A second click restores Show
        ' before the wrong password is submitted.
        Ui.OnWindow(LoginTitle, Sub(f)
                                    Dim show = Ui.Field(Of Button)(f, "BtnShowPass")
                                    show.PerformClick()
                                    Assert.That(Ui.Field(Of TextBox)(f, "TextPassword").UseSystemPasswordChar, [Is].False)
                                    Assert.That(show.Text, [Is].EqualTo("Hide"))
                                    show.PerformClick()
                                    Assert.That(show.Text, [Is].EqualTo("Show"))
                                    TypeAndSubmit(f, "wrong")
                                End Sub)
        ' After the failure, the next queued step answers the login window again, with the right
        ' password.
        Ui.Click("Login failed", "OK")
        Ui.OnWindow(LoginTitle, Sub(f) TypeAndSubmit(f, "right horse"))
        Using login As New LoginForm()
            Assert.That(login.ShowDialog(), [Is].EqualTo(DialogResult.OK))
        End Using
        ' Signing in with the unsalted hash rewrote login.dat, so that hash is gone while the
        ' password still verifies.
        Assert.That(File.ReadAllText(LoginFile), Does.Not.Contain(UnsaltedHash("right horse")))
        Assert.That(Storage.VerifyPassword("right horse"), [Is].True)
    End Sub

    <Test>
    Public Sub ForgotPasswordResetsWithKeyTypedLowerCaseWithoutDashes()
        ' The key is stored dashed and uppercase but typed below lowercased and without dashes, so
        ' recovery must accept both forms as the same key.
        Storage.SetPassword("forgotten")
        Storage.SetRecoveryKey("ABCD-EF23-GH45-JK67")
        Ui.OnWindow(LoginTitle, AddressOf ClickForgot)
        Ui.OnWindow("Password Recovery", Sub(f)
                                             Ui.Field(Of TextBox)(f, "TextRecoveryKey").Text = "abcdef23gh45jk67"
                                             Ui.Field(Of TextBox)(f, "TextNewPassword").Text = "fresh"
                                             Ui.Field(Of TextBox)(f, "TextConfirmPassword").Text = "fresh"
                                             Ui.Find(Of Button)(f, "Reset password").PerformClick()
                                         End Sub)
        ' The reset shows three message boxes in this order: a new key, its copy to the clipboard,
        ' then the confirmation.
        Ui.Click("New Recovery Key", "OK")
        Ui.Click("Copied", "OK")
        Ui.Click("Password reset", "OK")
        ' On the login window after the reset, the action button is expected to read Set password.
        ' The test only checks this and closes the form.
        Ui.OnWindow(LoginTitle, Sub(f)
                                    Assert.That(Ui.Field(Of Button)(f, "BtnAction").Text, [Is].EqualTo("Set password"))
                                    f.Close()
                                End Sub)
        Using login As New LoginForm()
            login.ShowDialog()
        End Using

        Assert.That(Storage.VerifyPassword("fresh"), [Is].True)
        ' The old key no longer verifies. The new one, taken from the clipboard and given
        ' lowercase without dashes, does.
        Assert.That(Storage.VerifyRecoveryKey("ABCD-EF23-GH45-JK67"), [Is].False)
        Assert.That(Storage.VerifyRecoveryKey(Clipboard.GetText().ToLowerInvariant().Replace("-", "")), [Is].True)
    End Sub

    <Test>
    Public Sub ForgotPasswordWithoutStoredKeyWarns()
        ' Only a password is stored and no recovery key, so Forgot password gives the No recovery
        ' key warning.
        Storage.SetPassword("forgotten")
        Ui.OnWindow(LoginTitle, AddressOf ClickForgot)
        Ui.Click("No recovery key", "OK")
        Ui.OnWindow(LoginTitle, Sub(f) f.Close())
        Using login As New LoginForm()
            login.ShowDialog()
        End Using
        ' Closing the login window after the warning leaves the stored password unchanged.
        Assert.That(Storage.VerifyPassword("forgotten"), [Is].True)
    End Sub
End Class
