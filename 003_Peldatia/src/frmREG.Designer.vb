Partial Class frmREG
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents BtnOK As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents Label4 As System.Windows.Forms.LinkLabel
    Friend WithEvents Label5 As System.Windows.Forms.LinkLabel
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents t1 As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents lbProxy As System.Windows.Forms.LinkLabel
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BtnOK = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Button1 = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.Label4 = New System.Windows.Forms.LinkLabel
        Me.Label5 = New System.Windows.Forms.LinkLabel
        Me.ToolTip1 = New System.Windows.Forms.ToolTip
        Me.t1 = New System.Windows.Forms.MaskedTextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.lbProxy = New System.Windows.Forms.LinkLabel
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnOK
        '
        Me.BtnOK.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.BtnOK.Location = New System.Drawing.Point(320, 386)
        Me.BtnOK.Size = New System.Drawing.Size(96, 24)
        Me.BtnOK.TabIndex = 1
        Me.BtnOK.Text = FrResource.GetText("BtnOk")
        Me.BtnOK.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(24, 124)
        Me.Label1.Size = New System.Drawing.Size(115, 13)
        Me.Label1.Text = FrResource.GetText("frmReg.Label1")
        Me.ToolTip1.SetToolTip(Me.Label1, FrResource.GetText("frmReg.Tips"))
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(24, 78)
        Me.Label2.Size = New System.Drawing.Size(79, 13)
        Me.Label2.Text = FrResource.GetText("frmReg.Label2")
        '
        'Button1
        '
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Button1.Location = New System.Drawing.Point(424, 386)
        Me.Button1.Size = New System.Drawing.Size(96, 24)
        Me.Button1.Text = FrResource.GetText("frmReg.btnCancel")
        Me.Button1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(0, 378)
        Me.GroupBox1.Size = New System.Drawing.Size(544, 5)
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = FrResource.GetImage("frmReg.Bar1.jpg")
        Me.PictureBox1.Location = New System.Drawing.Point(-3, 0)
        Me.PictureBox1.Size = New System.Drawing.Size(544, 54)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = FrResource.GetImage("frmReg.Bar2.jpg")
        Me.PictureBox2.Location = New System.Drawing.Point(0, 386)
        Me.PictureBox2.Size = New System.Drawing.Size(552, 30)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'Label4
        '
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Label4.Image = FrResource.GetImage("frmReg.Tip.jpg")
        Me.Label4.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label4.LinkBehavior = System.Windows.Forms.LinkBehavior.NeverUnderline
        Me.Label4.Location = New System.Drawing.Point(24, 160)
        Me.Label4.AutoSize = True
        Me.Label4.Text = FrResource.GetText("frmReg.Label4")

        '
        'Label5
        '
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Label5.Image = Me.Label4.Image
        Me.Label5.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label5.LinkBehavior = System.Windows.Forms.LinkBehavior.NeverUnderline
        Me.Label5.Location = New System.Drawing.Point(24, 184)
        Me.Label5.AutoSize = True
        Me.Label5.Text = FrResource.GetText("frmReg.Label5")
        '
        'lbProxy
        '
        Me.lbProxy.Image = Me.Label4.Image
        Me.lbProxy.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lbProxy.Text = FrResource.GetText("frmReg.Label7")
        Me.lbProxy.Location = New System.Drawing.Point(24, 208)
        Me.lbProxy.AutoSize = True
        Me.lbProxy.LinkBehavior = System.Windows.Forms.LinkBehavior.NeverUnderline

        '
        'ToolTip1
        '
        Me.ToolTip1.AutomaticDelay = 1000
        '
        't1
        '
        Me.t1.AsciiOnly = True
        Me.t1.HideSelection = False
        Me.t1.Mask = "AAAAA-AAAAA-AAAAA-AAAAA"

        Me.t1.BackColor = System.Drawing.Color.White
        Me.t1.Location = New System.Drawing.Point(172, 74)
        Me.t1.Size = New System.Drawing.Size(300, 20)

        Me.t1.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.t1.Font = New System.Drawing.Font("Times New Roman", 10.0!, System.Drawing.FontStyle.Bold)
        Me.t1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(t1, FrResource.GetText("frmReg.Tips1"))
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(24, 236)
        Me.Label10.Size = New System.Drawing.Size(488, 140)
        Me.Label10.Text = FrResource.GetText("frmReg.lines")
        '
        'frmREG
        '
        Me.AcceptButton = Me.BtnOK

        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(538, 417)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.t1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lbProxy)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.BtnOK)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.PictureBox2)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = FrResource.GetIcon("frmReg.ico")
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = FrResource.GetText("frmReg.Name")

        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
