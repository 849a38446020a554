<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class optSystem
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents GroupNormal As System.Windows.Forms.GroupBox
    Friend WithEvents cbShowToolTip As System.Windows.Forms.CheckBox
    Friend WithEvents cbCloseIsMinimize As System.Windows.Forms.CheckBox
    Friend WithEvents cbRunMin As System.Windows.Forms.CheckBox
    Friend WithEvents GroupStartup As System.Windows.Forms.GroupBox
    Friend WithEvents cbShowNews As System.Windows.Forms.CheckBox
    Friend WithEvents cbShowCusQod As System.Windows.Forms.CheckBox
    Private Sub InitializeComponent()
        Me.GroupNormal = New System.Windows.Forms.GroupBox
        Me.cbShowToolTip = New System.Windows.Forms.CheckBox
        Me.cbCloseIsMinimize = New System.Windows.Forms.CheckBox
        Me.cbRunMin = New System.Windows.Forms.CheckBox
        Me.GroupStartup = New System.Windows.Forms.GroupBox
        Me.cbShowNews = New System.Windows.Forms.CheckBox
        Me.cbShowCusQod = New System.Windows.Forms.CheckBox
        Me.GroupNormal.SuspendLayout()
        Me.GroupStartup.SuspendLayout()
        Me.SuspendLayout()
        '
        'cbShowToolTip
        '
        Me.cbShowToolTip.Location = New System.Drawing.Point(16, 24)
        Me.cbShowToolTip.Size = New System.Drawing.Size(420, 24)
        Me.cbShowToolTip.Text = FrResource.GetText("Config.System.cbShowToolTip")
        '
        'cbCloseIsMinimize
        '
        Me.cbCloseIsMinimize.Location = New System.Drawing.Point(16, 52)
        Me.cbCloseIsMinimize.Size = New System.Drawing.Size(420, 24)
        Me.cbCloseIsMinimize.Text = FrResource.GetText("Config.System.cbCloseIsMinimize")
        '
        'cbRunMin
        '
        Me.cbRunMin.Location = New System.Drawing.Point(16, 80)
        Me.cbRunMin.Size = New System.Drawing.Size(420, 24)
        Me.cbRunMin.Text = FrResource.GetText("Config.System.cbRunMin")
        '
        'GroupNormal
        '
        Me.GroupNormal.Controls.Add(Me.cbShowToolTip)
        Me.GroupNormal.Controls.Add(Me.cbCloseIsMinimize)
        Me.GroupNormal.Controls.Add(Me.cbRunMin)
        Me.GroupNormal.Location = New System.Drawing.Point(3, 3)
        Me.GroupNormal.Size = New System.Drawing.Size(464, 116)
        Me.GroupNormal.Text = FrResource.GetText("Config.System.GroupNormal")
        '
        'cbShowNews
        '
        Me.cbShowNews.Location = New System.Drawing.Point(16, 24)
        Me.cbShowNews.Size = New System.Drawing.Size(420, 24)
        Me.cbShowNews.Text = FrResource.GetText("Config.System.cbShowNews")
        '
        'cbShowCusQod
        '
        Me.cbShowCusQod.Location = New System.Drawing.Point(16, 52)
        Me.cbShowCusQod.Size = New System.Drawing.Size(420, 24)
        Me.cbShowCusQod.Text = FrResource.GetText("Config.System.cbShowCusQod")
        '
        'GroupStartup
        '
        Me.GroupStartup.Controls.Add(Me.cbShowNews)
        Me.GroupStartup.Controls.Add(Me.cbShowCusQod)
        Me.GroupStartup.Location = New System.Drawing.Point(3, 127)
        Me.GroupStartup.Size = New System.Drawing.Size(464, 88)
        Me.GroupStartup.Text = FrResource.GetText("Config.System.GroupStartup")
        '
        'optSystem
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupNormal)
        Me.Controls.Add(Me.GroupStartup)
        Me.Size = New System.Drawing.Size(480, 344)
        Me.GroupNormal.ResumeLayout(False)
        Me.GroupStartup.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
