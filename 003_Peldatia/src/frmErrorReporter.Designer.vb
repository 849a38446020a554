<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmErrorReporter
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.TbEmail = New System.Windows.Forms.TextBox
        Me.ButtonExit = New System.Windows.Forms.Button
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.Button3 = New System.Windows.Forms.Button
        Me.cbHideError = New System.Windows.Forms.CheckBox
        Me.ButtonIgnor = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = FrResource.GetImage("frmErrorReporter.PictureBox1.png")
        Me.PictureBox1.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(50, 48)
        Me.PictureBox1.TabIndex = 74
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(85, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(367, 87)
        Me.Label1.TabIndex = 75
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(12, 283)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(160, 24)
        Me.Label2.TabIndex = 80
        Me.Label2.Text = "请输入您的E-Mail地址："
        '
        'TbEmail
        '
        Me.TbEmail.Location = New System.Drawing.Point(188, 283)
        Me.TbEmail.Name = "TbEmail"
        Me.TbEmail.Size = New System.Drawing.Size(264, 20)
        Me.TbEmail.TabIndex = 0
        '
        'ButtonExit
        '
        Me.ButtonExit.Location = New System.Drawing.Point(296, 309)
        Me.ButtonExit.Name = "ButtonExit"
        Me.ButtonExit.Size = New System.Drawing.Size(73, 31)
        Me.ButtonExit.TabIndex = 2
        Me.ButtonExit.Text = "退出"
        '
        'TextBox1
        '
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox1.Location = New System.Drawing.Point(12, 102)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(440, 168)
        Me.TextBox1.TabIndex = 78
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(188, 309)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(102, 31)
        Me.Button3.TabIndex = 1
        Me.Button3.Text = "发送错误消息"
        '
        'cbHideError
        '
        Me.cbHideError.AutoSize = True
        Me.cbHideError.Location = New System.Drawing.Point(15, 317)
        Me.cbHideError.Name = "cbHideError"
        Me.cbHideError.Size = New System.Drawing.Size(146, 17)
        Me.cbHideError.TabIndex = 81
        Me.cbHideError.Text = "下次不再提示错误信息"
        Me.cbHideError.UseVisualStyleBackColor = True
        '
        'ButtonIgnor
        '
        Me.ButtonIgnor.Location = New System.Drawing.Point(375, 309)
        Me.ButtonIgnor.Name = "ButtonIgnor"
        Me.ButtonIgnor.Size = New System.Drawing.Size(77, 31)
        Me.ButtonIgnor.TabIndex = 82
        Me.ButtonIgnor.Text = "忽略"
        '
        'frmErrorReporter
        '
        Me.AcceptButton = Me.ButtonIgnor
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(464, 359)
        Me.Controls.Add(Me.ButtonIgnor)
        Me.Controls.Add(Me.cbHideError)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TbEmail)
        Me.Controls.Add(Me.ButtonExit)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmErrorReporter"
        Me.Text = "错误报告"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TbEmail As System.Windows.Forms.TextBox
    Friend WithEvents ButtonExit As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents cbHideError As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonIgnor As System.Windows.Forms.Button
End Class
