<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class optShortCuts
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents GroupKeys As System.Windows.Forms.GroupBox
    Friend WithEvents tbMouseCaptionOnOFF As Peldatia.ctrlTextBoxShortKey
    Friend WithEvents tbSpeak As Peldatia.ctrlTextBoxShortKey
    Friend WithEvents tbMiniMainFrm As Peldatia.ctrlTextBoxShortKey
    Friend WithEvents tbAddToStudyList As Peldatia.ctrlTextBoxShortKey
    Friend WithEvents cbScreenKey As System.Windows.Forms.CheckBox
    Private Sub InitializeComponent()
        Me.GroupKeys = New System.Windows.Forms.GroupBox
        Me.tbMouseCaptionOnOFF = New Peldatia.ctrlTextBoxShortKey
        Me.tbSpeak = New Peldatia.ctrlTextBoxShortKey
        Me.tbMiniMainFrm = New Peldatia.ctrlTextBoxShortKey
        Me.tbAddToStudyList = New Peldatia.ctrlTextBoxShortKey
        Me.cbScreenKey = New System.Windows.Forms.CheckBox
        Me.GroupKeys.SuspendLayout()
        Me.SuspendLayout()
        '
        'tbMouseCaptionOnOFF
        '
        Me.tbMouseCaptionOnOFF.LabelTXT = FrResource.GetText("Config.ShortCut.tbMouseCaptionOnOFF")
        Me.tbMouseCaptionOnOFF.Location = New System.Drawing.Point(16, 24)
        Me.tbMouseCaptionOnOFF.Size = New System.Drawing.Size(192, 48)
        '
        'tbSpeak
        '
        Me.tbSpeak.LabelTXT = FrResource.GetText("Config.ShortCut.tbSpeak")
        Me.tbSpeak.Location = New System.Drawing.Point(240, 24)
        Me.tbSpeak.Size = New System.Drawing.Size(192, 48)
        '
        'tbMiniMainFrm
        '
        Me.tbMiniMainFrm.LabelTXT = FrResource.GetText("Config.ShortCut.tbMiniMainFrm")
        Me.tbMiniMainFrm.Location = New System.Drawing.Point(16, 80)
        Me.tbMiniMainFrm.Size = New System.Drawing.Size(192, 48)
        '
        'tbAddToStudyList
        '
        Me.tbAddToStudyList.LabelTXT = FrResource.GetText("Config.ShortCut.tbAddToStudyList")
        Me.tbAddToStudyList.Location = New System.Drawing.Point(240, 80)
        Me.tbAddToStudyList.Size = New System.Drawing.Size(192, 48)
        '
        'cbScreenKey
        '
        Me.cbScreenKey.Location = New System.Drawing.Point(16, 136)
        Me.cbScreenKey.Size = New System.Drawing.Size(420, 24)
        Me.cbScreenKey.Text = FrResource.GetText("Config.ShortCut.cbScreenKey")
        '
        'GroupKeys
        '
        Me.GroupKeys.Controls.Add(Me.tbMouseCaptionOnOFF)
        Me.GroupKeys.Controls.Add(Me.tbSpeak)
        Me.GroupKeys.Controls.Add(Me.tbMiniMainFrm)
        Me.GroupKeys.Controls.Add(Me.tbAddToStudyList)
        Me.GroupKeys.Controls.Add(Me.cbScreenKey)
        Me.GroupKeys.Location = New System.Drawing.Point(3, 3)
        Me.GroupKeys.Size = New System.Drawing.Size(464, 172)
        Me.GroupKeys.Text = FrResource.GetText("Config.ShortCut.Name")
        '
        'optShortCuts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupKeys)
        Me.Size = New System.Drawing.Size(480, 344)
        Me.GroupKeys.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
