Partial Class AboutForm
    Inherits Form

    Private PictureLogo As PictureBox
    Private LabelTitle As Label
    Private LabelVersion As Label
    Private LabelDescription As Label
    Private BtnOk As Button

    Private Sub InitializeComponent()
        AutoScaleDimensions = New SizeF(96F, 96F)
        AutoScaleMode = AutoScaleMode.Dpi
        Text = "About Shadow Ban Tracker"
        Size = New Size(380, 400)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False

        ' Logo
        PictureLogo = New PictureBox With {
            .Location = New Point(30, 20),
            .Size = New Size(320, 120),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BorderStyle = BorderStyle.None
        }

        ' Title
        LabelTitle = New Label With {
            .Text = "Shadow Ban Tracker",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .AutoSize = False,
            .Size = New Size(360, 30),
            .Location = New Point(10, 152),
            .TextAlign = ContentAlignment.MiddleCenter
        }

        ' Version
        LabelVersion = New Label With {
            .Text = "Version 1.0",
            .Font = New Font("Segoe UI", 10, FontStyle.Regular),
            .AutoSize = False,
            .Size = New Size(360, 22),
            .Location = New Point(10, 184),
            .TextAlign = ContentAlignment.MiddleCenter
        }

        ' Description
        LabelDescription = New Label With {
            .Text = "Track shadow ban status for your Steam," & vbCrLf &
                    "Battle.net, and Xbox Game Pass accounts." & vbCrLf &
                    "Shadow bans last 5 days from the recorded start.",
            .Font = New Font("Segoe UI", 9, FontStyle.Regular),
            .AutoSize = False,
            .Size = New Size(360, 54),
            .Location = New Point(10, 216),
            .TextAlign = ContentAlignment.MiddleCenter
        }

        ' OK button
        BtnOk = New Button With {
            .Text = "OK",
            .Size = New Size(80, 28),
            .Location = New Point(150, 286)
        }

        Controls.Add(PictureLogo)
        Controls.Add(LabelTitle)
        Controls.Add(LabelVersion)
        Controls.Add(LabelDescription)
        Controls.Add(BtnOk)
    End Sub
End Class
