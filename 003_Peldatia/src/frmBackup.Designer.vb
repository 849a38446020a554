Partial Class frmBackup
    Friend WithEvents btnBackup As System.Windows.Forms.Button
    Friend WithEvents btnRestore As System.Windows.Forms.Button
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnBackup = New System.Windows.Forms.Button()
        Me.btnRestore = New System.Windows.Forms.Button()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnBackup
        '
        Me.btnBackup.Location = New System.Drawing.Point(192, 140)
        Me.btnBackup.Size = New System.Drawing.Size(110, 26)
        Me.btnBackup.TabIndex = 2
        Me.btnBackup.Text = FrResource.GetText("frmBackup.btnBackup")
        '
        'btnRestore
        '
        Me.btnRestore.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnRestore.Location = New System.Drawing.Point(308, 140)
        Me.btnRestore.Size = New System.Drawing.Size(114, 26)
        Me.btnRestore.TabIndex = 2
        Me.btnRestore.Text = FrResource.GetText("frmBackup.btnRestore")
        '
        'FolderBrowserDialog1
        '
        Me.FolderBrowserDialog1.Description = FrResource.GetText("frmBackup.OpenFileDest")
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.DefaultExt = "*.EuBak; *.FrBak"
        Me.OpenFileDialog1.Filter = "备份文件|*.EuBak; *.FrBak|所有文件 (*.*)|*.*"
        Me.OpenFileDialog1.RestoreDirectory = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = FrResource.GetImage("frmBackup.Image.png")
        Me.PictureBox1.Location = New System.Drawing.Point(8, 8)
        Me.PictureBox1.Size = New System.Drawing.Size(72, 72)
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(-16, 130)
        Me.GroupBox1.Size = New System.Drawing.Size(528, 8)
        '
        'Label1
        '
        Me.Label1.ForeColor = System.Drawing.Color.DimGray
        Me.Label1.ImageAlign = System.Drawing.ContentAlignment.BottomRight
        Me.Label1.Location = New System.Drawing.Point(96, 8)
        Me.Label1.Size = New System.Drawing.Size(336, 116)
        Me.Label1.Text = FrResource.GetText("frmBackup.Label1")
        '
        'frmBackup
        '
        Me.CancelButton = Me.btnRestore
        Me.ClientSize = New System.Drawing.Size(434, 173)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.btnRestore)
        Me.Controls.Add(Me.btnBackup)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = FrResource.GetText("frmBackup.Name")
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
