<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class optReg
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents gbReg As System.Windows.Forms.GroupBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents lbNum As System.Windows.Forms.Label
    Private Sub InitializeComponent()
        Me.gbReg = New System.Windows.Forms.GroupBox
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.lbNum = New System.Windows.Forms.Label
        Me.gbReg.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbReg
        '
        Me.gbReg.Controls.Add(Me.TextBox1)
        Me.gbReg.Location = New System.Drawing.Point(8, 40)
        Me.gbReg.Size = New System.Drawing.Size(464, 256)
        Me.gbReg.Text = FrResource.GetText("Config.Cus.RegInfo")
        Me.gbReg.BackColor = Color.White
        '
        'TextBox1
        '
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox1.Location = New System.Drawing.Point(16, 16)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.Size = New System.Drawing.Size(394, 234)
        Me.TextBox1.Text = String.Format(FrResource.GetText("Config.Cus.Info"), SystemCtrl.getMachineCode(), SystemCtrl.GetLocalRegCode(), CStr(SystemCtrl.RegReadData_User("Software\Francophonie\Peldatia\Customer Info", "regDate", "")))
        Me.TextBox1.BackColor = Color.White
        '
        'lbNum
        '
        Me.lbNum.Location = New System.Drawing.Point(8, 8)
        Me.lbNum.Size = New System.Drawing.Size(320, 16)
        Me.lbNum.Text = FrResource.GetText("Config.Cus.Num") & Config.System_WordCount.ToString
        '
        'optReg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lbNum)
        Me.Controls.Add(Me.gbReg)
        Me.Name = "optReg"
        Me.Size = New System.Drawing.Size(477, 352)
        Me.gbReg.ResumeLayout(False)
        Me.gbReg.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
