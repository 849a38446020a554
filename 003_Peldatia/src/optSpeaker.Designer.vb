Partial Public Class optSpeaker
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents cbDicAutoSpeak As System.Windows.Forms.CheckBox
    Friend WithEvents trackSpeed As System.Windows.Forms.TrackBar
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cbSpeech As System.Windows.Forms.ComboBox
    Friend WithEvents tbTest As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents cbMouseAutoSpeak As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lbVol As System.Windows.Forms.Label
    Friend WithEvents trackVol As System.Windows.Forms.TrackBar
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox

#Region " InitializeComponent() "
    Private Sub InitializeComponent()
        Me.cbDicAutoSpeak = New System.Windows.Forms.CheckBox
        Me.trackSpeed = New System.Windows.Forms.TrackBar
        Me.Label4 = New System.Windows.Forms.Label
        Me.cbSpeech = New System.Windows.Forms.ComboBox
        Me.tbTest = New System.Windows.Forms.TextBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.lbVol = New System.Windows.Forms.Label
        Me.trackVol = New System.Windows.Forms.TrackBar
        Me.cbMouseAutoSpeak = New System.Windows.Forms.CheckBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        CType(Me.trackSpeed, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'cbDicAutoSpeak
        '
        Me.cbDicAutoSpeak.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbDicAutoSpeak.Location = New System.Drawing.Point(6, 19)
        Me.cbDicAutoSpeak.Size = New System.Drawing.Size(300, 23)
        Me.cbDicAutoSpeak.Text = FrResource.GetText("Config.Speech.cbAutoSpeak")
        '
        'trackSpeed
        '
        Me.trackSpeed.LargeChange = 1
        Me.trackSpeed.Location = New System.Drawing.Point(106, 46)
        Me.trackSpeed.Minimum = -10
        Me.trackSpeed.Size = New System.Drawing.Size(212, 45)
        Me.trackSpeed.TickStyle = System.Windows.Forms.TickStyle.Both
        Me.trackSpeed.Value = -2
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(6, 22)
        Me.Label4.Size = New System.Drawing.Size(96, 15)
        Me.Label4.Text = FrResource.GetText("Config.Speech.Engine")
        '
        'cbSpeech
        '
        Me.cbSpeech.Location = New System.Drawing.Point(106, 20)
        Me.cbSpeech.Size = New System.Drawing.Size(212, 21)
        '
        'tbTest
        '
        Me.tbTest.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbTest.Location = New System.Drawing.Point(9, 134)
        Me.tbTest.Multiline = True
        Me.tbTest.Size = New System.Drawing.Size(312, 72)
        Me.tbTest.Text = FrResource.GetText("Config.Speech.TestLine")
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(9, 212)
        Me.Button1.Size = New System.Drawing.Size(96, 24)
        Me.Button1.Text = FrResource.GetText("Config.Speech.btnTest")
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(6, 64)
        Me.Label1.Size = New System.Drawing.Size(96, 15)
        Me.Label1.Text = FrResource.GetText("Config.Speech.Speed")
        '
        'cbMouseAutoSpeak
        '
        Me.cbMouseAutoSpeak.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbMouseAutoSpeak.Location = New System.Drawing.Point(6, 48)
        Me.cbMouseAutoSpeak.Size = New System.Drawing.Size(300, 23)
        Me.cbMouseAutoSpeak.Text = FrResource.GetText("Config.Speech.cbMouseAutoSpeak")
        '
        'lbVol
        '
        Me.lbVol.Location = New System.Drawing.Point(6, 103)
        Me.lbVol.Size = New System.Drawing.Size(96, 15)
        Me.lbVol.Text = FrResource.GetText("Config.Speech.lbVolume")
        '
        'trackVol
        '
        Me.trackVol.LargeChange = 1
        Me.trackVol.Location = New System.Drawing.Point(106, 88)
        Me.trackVol.Maximum = 0
        Me.trackVol.Minimum = -80
        Me.trackVol.Size = New System.Drawing.Size(212, 45)
        Me.trackVol.SmallChange = 5
        Me.trackVol.TickStyle = System.Windows.Forms.TickStyle.Both
        Me.trackVol.Value = 0
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.tbTest)
        Me.GroupBox1.Controls.Add(Me.Button1)
        Me.GroupBox1.Controls.Add(Me.trackVol)
        Me.GroupBox1.Controls.Add(Me.trackSpeed)
        Me.GroupBox1.Controls.Add(Me.lbVol)
        Me.GroupBox1.Controls.Add(Me.cbSpeech)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox1.Size = New System.Drawing.Size(464, 248)
        Me.GroupBox1.Text = FrResource.GetText("Config.Speech.Name")
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cbDicAutoSpeak)
        Me.GroupBox2.Controls.Add(Me.cbMouseAutoSpeak)
        Me.GroupBox2.Location = New System.Drawing.Point(3, 266)
        Me.GroupBox2.Size = New System.Drawing.Size(464, 84)
        Me.GroupBox2.Text = FrResource.GetText("Config.Speech.lbAuto")
        '
        'optSpeaker
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Dock = System.Windows.Forms.DockStyle.Fill
        CType(Me.trackSpeed, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region

End Class
