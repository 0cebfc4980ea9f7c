Partial Public Class ShadowBanStatusForm
    Inherits Form

    Private ListActive As ListView
    Private ListRecent As ListView
    Private BtnMarkCleared As Button
    Private BtnClose As Button

    Private Sub InitializeComponent()
        Me.AutoScaleDimensions = New SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = AutoScaleMode.Dpi
        Me.Text = "Shadow ban status"
        Me.Size = New Size(620, 455)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        MinimumSize = New Size(500, 380)

        Dim lblActive As New Label() With {
            .Text = "Currently in shadow ban (until end date/time):",
            .AutoSize = True,
            .Location = New Point(12, 12),
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        }

        ListActive = New ListView() With {
            .View = View.Details,
            .FullRowSelect = True,
            .Location = New Point(12, 32),
            .Size = New Size(580, 140),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        ListActive.Columns.Add("Account", 160)
        ListActive.Columns.Add("Game", 60)
        ListActive.Columns.Add("Start", 120)
        ListActive.Columns.Add("End", 120)
        ListActive.Columns.Add("Time remaining", 120)

        Dim lblRecent As New Label() With {
            .Text = "Recent shadow bans (cleared):",
            .AutoSize = True,
            .Location = New Point(12, 182),
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        }

        ListRecent = New ListView() With {
            .View = View.Details,
            .FullRowSelect = True,
            .Location = New Point(12, 202),
            .Size = New Size(580, 150),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        ListRecent.Columns.Add("Account", 160)
        ListRecent.Columns.Add("Game", 60)
        ListRecent.Columns.Add("Start", 120)
        ListRecent.Columns.Add("End", 120)
        ListRecent.Columns.Add("Status", 120)

        BtnMarkCleared = New Button() With {
            .Text = "Mark selected active as cleared",
            .Location = New Point(12, 365),
            .Size = New Size(210, 28)
        }
        BtnMarkCleared.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        AddHandler BtnMarkCleared.Click, AddressOf OnMarkSelectedActiveCleared

        BtnClose = New Button() With {
            .Text = "Close",
            .Location = New Point(502, 365),
            .Size = New Size(90, 28)
        }
        BtnClose.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right

        Me.Controls.Add(lblActive)
        Me.Controls.Add(ListActive)
        Me.Controls.Add(lblRecent)
        Me.Controls.Add(ListRecent)
        Me.Controls.Add(BtnMarkCleared)
        Me.Controls.Add(BtnClose)
    End Sub
End Class
