Partial Class optAutoUpdate
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents rbEnable As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents rbDisable As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lbPass As System.Windows.Forms.Label
    Friend WithEvents tbPass As System.Windows.Forms.TextBox
    Friend WithEvents tbUser As System.Windows.Forms.TextBox
    Friend WithEvents lbUser As System.Windows.Forms.Label

    'Windows Form Designer generated code
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.rbEnable = New System.Windows.Forms.RadioButton
        Me.rbDisable = New System.Windows.Forms.RadioButton
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.tbPass = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.lbPass = New System.Windows.Forms.Label
        Me.tbUser = New System.Windows.Forms.TextBox
        Me.lbUser = New System.Windows.Forms.Label
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(6, 16)
        Me.Label1.Size = New System.Drawing.Size(410, 42)
        Me.Label1.Text = FrResource.GetText("Config.AutoUpt.Label1")
        '
        'rbEnable
        '
        Me.rbEnable.AutoSize = True
        Me.rbEnable.Location = New System.Drawing.Point(6, 70)
        Me.rbEnable.Size = New System.Drawing.Size(14, 13)
        Me.rbEnable.Text = FrResource.GetText("Config.AutoUpt.rbEnable")
        '
        'rbDisable
        '
        Me.rbDisable.AutoSize = True
        Me.rbDisable.Location = New System.Drawing.Point(6, 89)
        Me.rbDisable.Size = New System.Drawing.Size(14, 13)
        Me.rbDisable.Text = FrResource.GetText("Config.AutoUpt.rbDisable")
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rbDisable)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.rbEnable)
        Me.GroupBox1.Location = New System.Drawing.Point(2, 90)
        Me.GroupBox1.Size = New System.Drawing.Size(464, 112)
        Me.GroupBox1.Text = FrResource.GetText("Config.AutoUpt.GB")
        '
        'Label2
        '
        Me.Label2.ForeColor = System.Drawing.Color.Gray
        Me.Label2.Location = New System.Drawing.Point(-1, 214)
        Me.Label2.Size = New System.Drawing.Size(438, 44)
        Me.Label2.Text = FrResource.GetText("Config.AutoUpt.Label2")
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.lbPass)
        Me.GroupBox2.Controls.Add(Me.tbUser)
        Me.GroupBox2.Controls.Add(Me.tbPass)
        Me.GroupBox2.Controls.Add(Me.lbUser)
        Me.GroupBox2.Location = New System.Drawing.Point(2, 2)
        Me.GroupBox2.Size = New System.Drawing.Size(464, 82)
        Me.GroupBox2.Text = FrResource.GetText("Config.AutoUpt.lb1")
        '
        'tbPass
        '
        Me.tbPass.Location = New System.Drawing.Point(255, 50)
        Me.tbPass.Size = New System.Drawing.Size(100, 20)
        Me.tbPass.UseSystemPasswordChar = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 25)
        Me.Label6.Size = New System.Drawing.Size(425, 13)
        Me.Label6.Text = FrResource.GetText("Config.AutoUpt.lb2")
        '
        'lbPass
        '
        Me.lbPass.AutoSize = True
        Me.lbPass.Location = New System.Drawing.Point(206, 53)
        Me.lbPass.Size = New System.Drawing.Size(43, 13)
        Me.lbPass.Text = FrResource.GetText("Config.AutoUpt.lb3")
        '
        'tbUser
        '
        Me.tbUser.Location = New System.Drawing.Point(67, 50)
        Me.tbUser.Size = New System.Drawing.Size(100, 20)
        '
        'lbUser
        '
        Me.lbUser.AutoSize = True
        Me.lbUser.Location = New System.Drawing.Point(6, 53)
        Me.lbUser.Size = New System.Drawing.Size(55, 13)
        Me.lbUser.Text = FrResource.GetText("Config.AutoUpt.lb4")
        '
        'optAutoUpdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(470, 310)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "optAutoUpdateNew"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
