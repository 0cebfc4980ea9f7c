Partial Class LoginForm
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi

        Me.LabelTitle = New System.Windows.Forms.Label()
        Me.lblPass = New System.Windows.Forms.Label()
        Me.TextPassword = New System.Windows.Forms.TextBox()
        Me.LabelConfirm = New System.Windows.Forms.Label()
        Me.TextConfirm = New System.Windows.Forms.TextBox()
        Me.BtnAction = New System.Windows.Forms.Button()
        Me.SuspendLayout()

        Me.LabelTitle.AutoSize = True
        Me.LabelTitle.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.LabelTitle.Location = New System.Drawing.Point(20, 20)
        Me.LabelTitle.Name = "LabelTitle"
        Me.LabelTitle.Size = New System.Drawing.Size(177, 19)
        Me.LabelTitle.TabIndex = 0
        Me.LabelTitle.Text = "Enter password to continue"

        Me.lblPass.AutoSize = True
        Me.lblPass.Location = New System.Drawing.Point(20, 55)
        Me.lblPass.Name = "lblPass"
        Me.lblPass.Size = New System.Drawing.Size(60, 15)
        Me.lblPass.TabIndex = 1
        Me.lblPass.Text = "Password:"

        Me.TextPassword.Location = New System.Drawing.Point(20, 75)
        Me.TextPassword.Name = "TextPassword"
        Me.TextPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextPassword.Size = New System.Drawing.Size(270, 23)
        Me.TextPassword.TabIndex = 2
        Me.TextPassword.UseSystemPasswordChar = True

        Me.BtnShowPass = New System.Windows.Forms.Button()
        Me.BtnShowPass.Location = New System.Drawing.Point(295, 74)
        Me.BtnShowPass.Name = "BtnShowPass"
        Me.BtnShowPass.Size = New System.Drawing.Size(55, 25)
        Me.BtnShowPass.TabIndex = 10
        Me.BtnShowPass.Text = "Show"

        Me.LabelConfirm.AutoSize = True
        Me.LabelConfirm.Location = New System.Drawing.Point(20, 108)
        Me.LabelConfirm.Name = "LabelConfirm"
        Me.LabelConfirm.Size = New System.Drawing.Size(107, 15)
        Me.LabelConfirm.TabIndex = 3
        Me.LabelConfirm.Text = "Confirm password:"

        Me.TextConfirm.Location = New System.Drawing.Point(20, 128)
        Me.TextConfirm.Name = "TextConfirm"
        Me.TextConfirm.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextConfirm.Size = New System.Drawing.Size(270, 23)
        Me.TextConfirm.TabIndex = 4
        Me.TextConfirm.UseSystemPasswordChar = True

        Me.BtnShowConfirm = New System.Windows.Forms.Button()
        Me.BtnShowConfirm.Location = New System.Drawing.Point(295, 127)
        Me.BtnShowConfirm.Name = "BtnShowConfirm"
        Me.BtnShowConfirm.Size = New System.Drawing.Size(55, 25)
        Me.BtnShowConfirm.TabIndex = 11
        Me.BtnShowConfirm.Text = "Show"

        Me.BtnAction.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnAction.Location = New System.Drawing.Point(20, 171)
        Me.BtnAction.Name = "BtnAction"
        Me.BtnAction.Size = New System.Drawing.Size(120, 32)
        Me.BtnAction.TabIndex = 5
        Me.BtnAction.Text = "Login"

        Me.ClientSize = New System.Drawing.Size(380, 221)
        Me.Controls.Add(Me.LabelTitle)
        Me.Controls.Add(Me.lblPass)
        Me.Controls.Add(Me.TextPassword)
        Me.Controls.Add(Me.BtnShowPass)
        Me.Controls.Add(Me.LabelConfirm)
        Me.Controls.Add(Me.TextConfirm)
        Me.Controls.Add(Me.BtnShowConfirm)
        Me.Controls.Add(Me.BtnAction)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(380, 260)
        Me.Name = "LoginForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Shadow Ban Tracker – Login"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private TextPassword As System.Windows.Forms.TextBox
    Private TextConfirm As System.Windows.Forms.TextBox
    Private LabelConfirm As System.Windows.Forms.Label
    Private BtnAction As System.Windows.Forms.Button
    Private BtnShowPass As System.Windows.Forms.Button
    Private BtnShowConfirm As System.Windows.Forms.Button
    Private LabelTitle As System.Windows.Forms.Label
    Friend WithEvents lblPass As System.Windows.Forms.Label

End Class
