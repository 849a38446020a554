Imports Peldatia

Partial Class FormSpeechMain
    Inherits System.Windows.Forms.Form

    'Windows 窗体设计器所必需的
    Friend WithEvents StatusBar1 As System.Windows.Forms.StatusBar
    Friend WithEvents tbContent As System.Windows.Forms.TextBox
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents tbTrans As System.Windows.Forms.TextBox

    '需要注明：
    '下面的过程是 Windows 窗体设计器所必需的。
    '可用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    Private Sub InitializeComponent()
        Me.StatusBar1 = New System.Windows.Forms.StatusBar()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.tbContent = New System.Windows.Forms.TextBox()
        Me.tbTrans = New System.Windows.Forms.TextBox()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.SplitContainer1.Panel1.Controls.Add(Me.tbContent)
        Me.SplitContainer1.SplitterDistance = 200
        Me.SplitContainer1.TabIndex = 3
        '
        'tbContent
        '
        Me.tbContent.ImeMode = System.Windows.Forms.ImeMode.Hangul
        Me.tbContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbContent.Multiline = True
        Me.tbContent.HideSelection = False
        Me.tbContent.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        '
        'tbTrans
        '
        Me.tbTrans.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbTrans.Multiline = True
        Me.tbTrans.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbTrans.ReadOnly = True
        '
        'FormSpeechMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.StatusBar1)
        Call CreateBar()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.KeyPreview = True
        Me.Icon = FrResource.GetIcon("Peldatia.Parler.ico")
        Me.Text = FrResource.GetText("Parler.Title")
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ResumeLayout(False)

    End Sub

End Class
