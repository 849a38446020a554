<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class optScreenKey
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents TrackBarOpacity As System.Windows.Forms.TrackBar
    Friend WithEvents lb1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents tbIntellinput As Peldatia.ctrlTextBoxShortKey
    Friend WithEvents gbSpace As System.Windows.Forms.RadioButton
    Friend WithEvents gbEnter As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Private Sub InitializeComponent()
        Me.TrackBarOpacity = New System.Windows.Forms.TrackBar
        Me.lb1 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.tbIntellinput = New Peldatia.ctrlTextBoxShortKey
        Me.gbEnter = New System.Windows.Forms.RadioButton
        Me.gbSpace = New System.Windows.Forms.RadioButton
        Me.TextBox4 = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.TextBox3 = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        CType(Me.TrackBarOpacity, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TrackBarOpacity
        '
        Me.TrackBarOpacity.AutoSize = False
        Me.TrackBarOpacity.Location = New System.Drawing.Point(56, 40)
        Me.TrackBarOpacity.Maximum = 100
        Me.TrackBarOpacity.Minimum = 30
        Me.TrackBarOpacity.Size = New System.Drawing.Size(224, 16)
        Me.TrackBarOpacity.TabIndex = 0
        Me.TrackBarOpacity.TickStyle = System.Windows.Forms.TickStyle.None
        Me.TrackBarOpacity.Value = 100
        '
        'lb1
        '
        Me.lb1.Location = New System.Drawing.Point(34, 64)
        Me.lb1.Size = New System.Drawing.Size(128, 24)
        Me.lb1.Text = FrResource.GetText("Config.FrKey.lb1")
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.tbIntellinput)
        Me.GroupBox1.Controls.Add(Me.gbEnter)
        Me.GroupBox1.Controls.Add(Me.gbSpace)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 179)
        Me.GroupBox1.Size = New System.Drawing.Size(464, 128)
        Me.GroupBox1.Text = FrResource.GetText("Config.FrKey.Group1")
        '
        'tbIntellinput
        '
        Me.tbIntellinput.KeyData = System.Windows.Forms.Keys.None
        Me.tbIntellinput.LabelTXT = FrResource.GetText("Config.FrKey.tbEnable")
        Me.tbIntellinput.Location = New System.Drawing.Point(32, 16)
        Me.tbIntellinput.Size = New System.Drawing.Size(192, 48)
        '
        'gbEnter
        '
        Me.gbEnter.Checked = True
        Me.gbEnter.Location = New System.Drawing.Point(32, 72)
        Me.gbEnter.Size = New System.Drawing.Size(256, 24)
        Me.gbEnter.Text = FrResource.GetText("Config.FrKey.gbEnter")
        '
        'gbSpace
        '
        Me.gbSpace.Location = New System.Drawing.Point(32, 96)
        Me.gbSpace.Size = New System.Drawing.Size(256, 24)
        Me.gbSpace.Text = FrResource.GetText("Config.FrKey.gbSpace")
        '
        'TextBox4
        '
        Me.TextBox4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox4.Location = New System.Drawing.Point(176, 136)
        Me.TextBox4.Size = New System.Drawing.Size(100, 20)
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(96, 136)
        Me.Label4.Size = New System.Drawing.Size(80, 24)
        Me.Label4.Text = "Ctrl + 4"
        '
        'TextBox3
        '
        Me.TextBox3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox3.Location = New System.Drawing.Point(176, 112)
        Me.TextBox3.Size = New System.Drawing.Size(100, 20)
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(96, 112)
        Me.Label3.Size = New System.Drawing.Size(80, 24)
        Me.Label3.Text = "Ctrl + 3"
        '
        'TextBox2
        '
        Me.TextBox2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox2.Location = New System.Drawing.Point(176, 88)
        Me.TextBox2.Size = New System.Drawing.Size(100, 20)
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(96, 88)
        Me.Label2.Size = New System.Drawing.Size(80, 24)
        Me.Label2.Text = "Ctrl + 2"
        '
        'TextBox1
        '
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox1.Location = New System.Drawing.Point(176, 64)
        Me.TextBox1.Size = New System.Drawing.Size(100, 20)
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.TrackBarOpacity)
        Me.GroupBox2.Controls.Add(Me.TextBox1)
        Me.GroupBox2.Controls.Add(Me.TextBox2)
        Me.GroupBox2.Controls.Add(Me.TextBox3)
        Me.GroupBox2.Controls.Add(Me.TextBox4)
        Me.GroupBox2.Controls.Add(Me.lb1)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox2.Size = New System.Drawing.Size(464, 168)
        Me.GroupBox2.Text = FrResource.GetText("Config.FrKey.Group2")
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(32, 16)
        Me.Label1.Size = New System.Drawing.Size(280, 23)
        Me.Label1.Text = FrResource.GetText("Config.FrKey.tbTrans")
        '
        'Label8
        '
        Me.Label8.ForeColor = System.Drawing.Color.Blue
        Me.Label8.Location = New System.Drawing.Point(3, 315)
        Me.Label8.Size = New System.Drawing.Size(352, 20)
        Me.Label8.Text = FrResource.GetText("Config.FrKey.lbTips")
        '
        'optScreenKey
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label8)
        Me.Size = New System.Drawing.Size(480, 344)
        CType(Me.TrackBarOpacity, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
