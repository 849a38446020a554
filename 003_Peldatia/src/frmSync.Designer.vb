Partial Class frmSync
    Inherits System.Windows.Forms.Form

#Region "Windows 窗体设计器生成的代码 "

    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents tbUser As System.Windows.Forms.TextBox
    Friend WithEvents tbPass As System.Windows.Forms.TextBox
    Friend WithEvents lbUser As System.Windows.Forms.Label
    Friend WithEvents lbPass As System.Windows.Forms.Label
    Friend WithEvents LinkRegNew As System.Windows.Forms.LinkLabel
    Friend WithEvents lbInfo As System.Windows.Forms.Label
    Friend WithEvents cbSavePass As System.Windows.Forms.CheckBox
    Private Sub InitializeComponent()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lbInfo = New System.Windows.Forms.Label()
        Me.tbUser = New System.Windows.Forms.TextBox()
        Me.tbPass = New System.Windows.Forms.TextBox()
        Me.lbUser = New System.Windows.Forms.Label()
        Me.lbPass = New System.Windows.Forms.Label()
        Me.cbSavePass = New System.Windows.Forms.CheckBox()
        Me.LinkRegNew = New System.Windows.Forms.LinkLabel()
        Me.progressBar = New System.Windows.Forms.ProgressBar()
        Me.lbProgress = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(235, 180)
        Me.btnStart.Size = New System.Drawing.Size(110, 26)
        Me.btnStart.TabIndex = 3
        Me.btnStart.Text = FrResource.GetText("frmSync.btnStart")
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(362, 180)
        Me.btnClose.Size = New System.Drawing.Size(114, 26)
        Me.btnClose.TabIndex = 4
        Me.btnClose.Text = FrResource.GetText("BtnCancel")
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(8, 8)
        Me.PictureBox1.Size = New System.Drawing.Size(72, 72)
        Me.PictureBox1.Image = FrResource.GetImage("SyncList.png")
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(-29, 161)
        Me.GroupBox1.Size = New System.Drawing.Size(528, 8)
        '
        'lbInfo
        '
        Me.lbInfo.ForeColor = System.Drawing.Color.DimGray
        Me.lbInfo.ImageAlign = System.Drawing.ContentAlignment.BottomRight
        Me.lbInfo.Location = New System.Drawing.Point(96, 8)
        Me.lbInfo.Size = New System.Drawing.Size(380, 55)
        Me.lbInfo.Text = FrResource.GetText("frmSync.Info")
        '
        'tbUser
        '
        Me.tbUser.Location = New System.Drawing.Point(204, 77)
        Me.tbUser.Size = New System.Drawing.Size(141, 20)
        Me.tbUser.TabIndex = 0
        Me.tbUser.Text = _config.Sync_UserName
        '
        'tbPass
        '
        Me.tbPass.Location = New System.Drawing.Point(204, 101)
        Me.tbPass.Size = New System.Drawing.Size(141, 20)
        Me.tbPass.TabIndex = 1
        Me.tbPass.UseSystemPasswordChar = True
        If _config.Sync_SavePass = True Then
            Me.tbPass.Text = _config.Sync_Pass
        End If

        '
        'lbUser
        '
        Me.lbUser.AutoSize = True
        Me.lbUser.Location = New System.Drawing.Point(95, 77)
        Me.lbUser.Size = New System.Drawing.Size(103, 13)
        Me.lbUser.Text = FrResource.GetText("frmSync.lbUser")
        '
        'lbPass
        '
        Me.lbPass.AutoSize = True
        Me.lbPass.Location = New System.Drawing.Point(95, 104)
        Me.lbPass.Size = New System.Drawing.Size(43, 13)
        Me.lbPass.Text = FrResource.GetText("frmSync.lbPass")
        '
        'LinkRegNew
        '
        Me.LinkRegNew.AutoSize = True
        Me.LinkRegNew.Location = New System.Drawing.Point(12, 187)
        Me.LinkRegNew.Text = FrResource.GetText("frmSync.lbReg")
        Me.LinkRegNew.TabIndex = 5
        '
        'cbSavePass
        '
        Me.cbSavePass.AutoSize = True
        Me.cbSavePass.Location = New System.Drawing.Point(99, 138)
        Me.cbSavePass.Text = FrResource.GetText("frmSync.cbSavePass")
        Me.cbSavePass.Checked = _config.Sync_SavePass
        '
        'progressBar
        '
        Me.progressBar.Style = ProgressBarStyle.Marquee
        Me.progressBar.Location = New System.Drawing.Point(10, 180)
        Me.progressBar.Size = New System.Drawing.Size(200, 16)
        '
        'lbProgress
        '
        Me.lbProgress.Location = New System.Drawing.Point(8, 200)
        Me.lbProgress.Text = FrResource.GetText("frmSync.lbSyncing")
        Me.lbProgress.AutoSize = True
        Me.progressBar.Visible = False
        Me.lbProgress.Visible = False
        '
        'frmSync
        '
        Me.CancelButton = Me.btnClose
        Me.AcceptButton = Me.btnStart
        Me.ClientSize = New System.Drawing.Size(497, 219)
        Me.Controls.Add(Me.progressBar)
        Me.Controls.Add(Me.lbProgress)
        Me.Controls.Add(Me.LinkRegNew)
        Me.Controls.Add(Me.cbSavePass)
        Me.Controls.Add(Me.lbPass)
        Me.Controls.Add(Me.lbUser)
        Me.Controls.Add(Me.tbPass)
        Me.Controls.Add(Me.tbUser)
        Me.Controls.Add(Me.lbInfo)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnStart)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend progressBar As System.Windows.Forms.ProgressBar
    Friend lbProgress As System.Windows.Forms.Label

#End Region

End Class
