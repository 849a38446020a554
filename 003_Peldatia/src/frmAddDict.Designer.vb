Partial Class frmAddDict
    Inherits System.Windows.Forms.Form

    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cbMain As System.Windows.Forms.CheckBox
    Friend WithEvents cbMouse As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lbTxt As System.Windows.Forms.TextBox
    Private Sub InitializeComponent()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.cbMain = New System.Windows.Forms.CheckBox
        Me.cbMouse = New System.Windows.Forms.CheckBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.lbTxt = New System.Windows.Forms.TextBox
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = Global.Peldatia.FrResource.GetImage("FrmAddDic.Dic.png")
        Me.PictureBox1.Location = New System.Drawing.Point(20, 19)
        Me.PictureBox1.Size = New System.Drawing.Size(49, 49)
        '
        'Label1
        '
        Me.Label1.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label1.Location = New System.Drawing.Point(88, 19)
        Me.Label1.Size = New System.Drawing.Size(430, 49)
        Me.Label1.Text = Global.Peldatia.FrResource.GetText("FrmAddDict.Label1")
        '
        'cbMain
        '
        Me.cbMain.AutoSize = True
        Me.cbMain.Checked = True
        Me.cbMain.Location = New System.Drawing.Point(91, 85)
        Me.cbMain.Size = New System.Drawing.Size(218, 17)
        Me.cbMain.Text = Global.Peldatia.FrResource.GetText("FrmAddDict.cbMain")
        '
        'cbMouse
        '
        Me.cbMouse.AutoSize = True
        Me.cbMouse.Checked = True
        Me.cbMouse.Location = New System.Drawing.Point(91, 108)
        Me.cbMouse.Size = New System.Drawing.Size(182, 17)
        Me.cbMouse.Text = Global.Peldatia.FrResource.GetText("FrmAddDict.cbMouse")
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lbTxt)
        Me.GroupBox1.Controls.Add(Me.PictureBox2)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 165)
        Me.GroupBox1.Size = New System.Drawing.Size(524, 185)
        Me.GroupBox1.Text = Global.Peldatia.FrResource.GetText("FrmAddDict.Group1")
        '
        'lbTxt
        '
        Me.lbTxt.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.lbTxt.Multiline = True
        Me.lbTxt.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lbTxt.ReadOnly = True
        Me.lbTxt.Location = New System.Drawing.Point(82, 21)
        Me.lbTxt.Size = New System.Drawing.Size(439, 152)
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = Global.Peldatia.FrResource.GetImage("FrmAddDic.Info.png")
        Me.PictureBox2.Location = New System.Drawing.Point(20, 19)
        Me.PictureBox2.Size = New System.Drawing.Size(49, 49)
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.PictureBox1)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.cbMouse)
        Me.GroupBox2.Controls.Add(Me.cbMain)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox2.Size = New System.Drawing.Size(524, 147)
        Me.GroupBox2.Text = Global.Peldatia.FrResource.GetText("FrmAddDict.Group2")
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(299, 356)
        Me.btnOK.Size = New System.Drawing.Size(125, 29)
        Me.btnOK.Text = Global.Peldatia.FrResource.GetText("FrmAddDict.BtnOK")
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(430, 356)
        Me.btnCancel.Size = New System.Drawing.Size(108, 29)
        Me.btnCancel.Text = Global.Peldatia.FrResource.GetText("BtnCancel")
        '
        'frmAddDict
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(546, 393)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = Global.Peldatia.FrResource.GetIcon("btnAbout.ico")
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = Global.Peldatia.FrResource.GetText("FrmAddDict.Title")
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
