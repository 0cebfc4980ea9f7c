Option Strict On

Partial Class AccountEditForm
    Inherits Form

    Private ComboPlatform As ComboBox
    Private TextAccountName As TextBox
    Private TextPlatformPassword As TextBox
    Private TextDisplayName As TextBox
    Private TextNotes As TextBox
    Private TextActivisionEmail As TextBox
    Private TextActivisionPassword As TextBox
    Private TextPlayerName As TextBox
    Private TextPlayerLevel As TextBox
    Private PictureProfile As PictureBox
    Private BtnBrowsePic As Button
    Private BtnShowPlatPass As Button
    Private BtnShowActPass As Button
    Private BtnFetchInfo As Button
    Private BtnGrabLevel As Button
    Private BtnSave As Button
    Private BtnCancel As Button

    Private Sub InitializeComponent()
        Me.AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        Me.AutoScaleMode = AutoScaleMode.Dpi
        Me.Size = New Size(420, 540)
        Me.MinimumSize = New Size(420, 520)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.AutoScroll = False
        Dim lblPlatform As New Label With {
            .Text = "Platform:",
            .AutoSize = True,
            .Location = New Point(20, 20)
        }
        Me.ComboPlatform = New ComboBox With {
            .Location = New Point(20, 38),
            .Size = New Size(200, 23),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        Me.ComboPlatform.Items.AddRange(New Object() {"Steam", "Battle.net", "Xbox Game Pass"})
        Dim lblAccountName As New Label With {
            .Text = "Email:",
            .AutoSize = True,
            .Location = New Point(20, 70)
        }
        Me.TextAccountName = New TextBox With {
            .Location = New Point(20, 88),
            .Size = New Size(360, 23)
        }
        Dim lblPlatPass As New Label With {
            .Text = "Password:",
            .AutoSize = True,
            .Location = New Point(20, 118)
        }
        Me.TextPlatformPassword = New TextBox With {
            .Location = New Point(20, 136),
            .Size = New Size(310, 23),
            .PasswordChar = "*"c,
            .UseSystemPasswordChar = True
        }
        Me.BtnShowPlatPass = New Button With {
            .Text = "Show",
            .Location = New Point(336, 135),
            .Size = New Size(50, 25),
            .Font = New Font("Segoe UI", 7.5F)
        }
        Dim lblDisplayName As New Label With {
            .Text = "Display name:",
            .AutoSize = True,
            .Location = New Point(20, 166)
        }
        Me.TextDisplayName = New TextBox With {
            .Location = New Point(20, 184),
            .Size = New Size(360, 23)
        }
        Dim lblNotes As New Label With {
            .Text = "Notes:",
            .AutoSize = True,
            .Location = New Point(20, 214)
        }
        Me.TextNotes = New TextBox With {
            .Location = New Point(20, 232),
            .Size = New Size(360, 40),
            .Multiline = True
        }
        Dim lblActivision As New Label With {
            .Text = "Activision information:",
            .AutoSize = True,
            .Location = New Point(20, 280),
            .Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)
        }
        Dim lblActEmail As New Label With {
            .Text = "Email:",
            .AutoSize = True,
            .Location = New Point(20, 302)
        }
        Me.TextActivisionEmail = New TextBox With {
            .Location = New Point(20, 320),
            .Size = New Size(200, 23)
        }
        Dim lblActPass As New Label With {
            .Text = "Password:",
            .AutoSize = True,
            .Location = New Point(230, 302)
        }
        Me.TextActivisionPassword = New TextBox With {
            .Location = New Point(230, 320),
            .Size = New Size(100, 23),
            .PasswordChar = "*"c,
            .UseSystemPasswordChar = True
        }
        Me.BtnShowActPass = New Button With {
            .Text = "Show",
            .Location = New Point(336, 319),
            .Size = New Size(50, 25),
            .Font = New Font("Segoe UI", 7.5F)
        }
        Dim lblPlayerName As New Label With {
            .Text = "Player name:",
            .AutoSize = True,
            .Location = New Point(20, 348)
        }
        Me.TextPlayerName = New TextBox With {
            .Location = New Point(20, 366),
            .Size = New Size(200, 23)
        }
        Dim lblPlayerLevel As New Label With {
            .Text = "Player level:",
            .AutoSize = True,
            .Location = New Point(230, 348)
        }
        Me.TextPlayerLevel = New TextBox With {
            .Location = New Point(230, 366),
            .Size = New Size(55, 23)
        }
        Me.BtnGrabLevel = New Button With {
            .Text = "Grab",
            .Location = New Point(289, 365),
            .Size = New Size(48, 25),
            .Font = New Font("Segoe UI", 7.5F)
        }
        Me.BtnFetchInfo = New Button With {
            .Text = "Fetch info",
            .Location = New Point(341, 365),
            .Size = New Size(62, 25),
            .Font = New Font("Segoe UI", 7.5F)
        }
        Dim lblProfileLabel As New Label With {
            .Text = "Profile picture:",
            .AutoSize = True,
            .Location = New Point(20, 400)
        }
        Me.PictureProfile = New PictureBox With {
            .Location = New Point(20, 418),
            .Size = New Size(64, 64),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BorderStyle = BorderStyle.FixedSingle
        }
        Me.BtnBrowsePic = New Button With {
            .Text = "Browse...",
            .Location = New Point(94, 436),
            .Size = New Size(80, 28)
        }
        Me.BtnSave = New Button With {
            .Text = "Save",
            .Location = New Point(182, 436),
            .Size = New Size(80, 28)
        }
        Me.BtnCancel = New Button With {
            .Text = "Cancel",
            .Location = New Point(270, 436),
            .Size = New Size(80, 28)
        }
        Me.CancelButton = Me.BtnCancel
        Me.AcceptButton = Me.BtnSave
        Me.Controls.Add(lblPlatform)
        Me.Controls.Add(Me.ComboPlatform)
        Me.Controls.Add(lblAccountName)
        Me.Controls.Add(Me.TextAccountName)
        Me.Controls.Add(lblPlatPass)
        Me.Controls.Add(Me.TextPlatformPassword)
        Me.Controls.Add(Me.BtnShowPlatPass)
        Me.Controls.Add(lblDisplayName)
        Me.Controls.Add(Me.TextDisplayName)
        Me.Controls.Add(lblNotes)
        Me.Controls.Add(Me.TextNotes)
        Me.Controls.Add(lblActivision)
        Me.Controls.Add(lblActEmail)
        Me.Controls.Add(Me.TextActivisionEmail)
        Me.Controls.Add(lblActPass)
        Me.Controls.Add(Me.TextActivisionPassword)
        Me.Controls.Add(Me.BtnShowActPass)
        Me.Controls.Add(lblPlayerName)
        Me.Controls.Add(Me.TextPlayerName)
        Me.Controls.Add(lblPlayerLevel)
        Me.Controls.Add(Me.TextPlayerLevel)
        Me.Controls.Add(Me.BtnGrabLevel)
        Me.Controls.Add(Me.BtnFetchInfo)
        Me.Controls.Add(lblProfileLabel)
        Me.Controls.Add(Me.PictureProfile)
        Me.Controls.Add(Me.BtnBrowsePic)
        Me.Controls.Add(Me.BtnSave)
        Me.Controls.Add(Me.BtnCancel)
    End Sub
End Class
