Partial Class optMouse
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents cbNoChinese As System.Windows.Forms.CheckBox
    Friend WithEvents cbCtrl As System.Windows.Forms.CheckBox
    Friend WithEvents cbShowNoFound As System.Windows.Forms.CheckBox
    Friend WithEvents cbMouseAuto As System.Windows.Forms.CheckBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents picPDF As System.Windows.Forms.PictureBox
    Friend WithEvents lbPdf As System.Windows.Forms.LinkLabel
    Friend WithEvents lbBrowser As System.Windows.Forms.LinkLabel
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cbHighLightCap As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents lbDelay2 As System.Windows.Forms.Label
    Friend WithEvents numDelay As System.Windows.Forms.NumericUpDown
    Friend WithEvents lbDelay1 As System.Windows.Forms.Label
    Friend WithEvents cbMouseTans As System.Windows.Forms.CheckBox
    Friend WithEvents cbCaptureImg As System.Windows.Forms.CheckBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents tbHighLightShortCut As ctrlTextBoxShortKey
    Friend WithEvents lbModifyKey As System.Windows.Forms.Label
    Friend WithEvents cbShift As System.Windows.Forms.CheckBox
    Friend WithEvents cbAlt As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Private cbMouseExp As System.Windows.Forms.CheckBox

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cbNoChinese = New System.Windows.Forms.CheckBox
        Me.cbCtrl = New System.Windows.Forms.CheckBox
        Me.cbAlt = New System.Windows.Forms.CheckBox
        Me.cbShift = New System.Windows.Forms.CheckBox
        Me.lbModifyKey = New System.Windows.Forms.Label
        Me.ToolTip1 = New System.Windows.Forms.ToolTip()
        Me.cbShowNoFound = New System.Windows.Forms.CheckBox
        Me.cbMouseAuto = New System.Windows.Forms.CheckBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.cbMouseExp = New System.Windows.Forms.CheckBox
        Me.cbHighLightCap = New System.Windows.Forms.CheckBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.picPDF = New System.Windows.Forms.PictureBox
        Me.lbPdf = New System.Windows.Forms.LinkLabel
        Me.lbBrowser = New System.Windows.Forms.LinkLabel
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.lbDelay2 = New System.Windows.Forms.Label
        Me.numDelay = New System.Windows.Forms.NumericUpDown
        Me.lbDelay1 = New System.Windows.Forms.Label
        Me.cbMouseTans = New System.Windows.Forms.CheckBox
        Me.cbCaptureImg = New System.Windows.Forms.CheckBox
        Me.tbHighLightShortCut = New Peldatia.ctrlTextBoxShortKey
        Me.GroupBox1.SuspendLayout()
        CType(Me.picPDF, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolTip1
        '
        Me.ToolTip1.AutomaticDelay = 1000
        Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        '
        'cbNoChinese
        '
        Me.cbNoChinese.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbNoChinese.Location = New System.Drawing.Point(24, 39)
        Me.cbNoChinese.Size = New System.Drawing.Size(160, 22)
        Me.cbNoChinese.Text = FrResource.GetText("Config.Mouse.NoChinese")
        '
        'cbCtrl
        '
        Me.cbCtrl.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbCtrl.Location = New System.Drawing.Point(158, 124)
        Me.cbCtrl.Text = "Ctrl "
        Me.cbCtrl.Size = New System.Drawing.Size(60, 17)
        '
        'cbAlt
        '
        Me.cbAlt.Size = New System.Drawing.Size(60, 17)
        Me.cbAlt.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbAlt.Location = New System.Drawing.Point(280, 124)
        Me.cbAlt.Text = "Alt "
        '
        'cbShift
        '
        Me.cbShift.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbShift.Location = New System.Drawing.Point(220, 124)
        Me.cbShift.Size = New System.Drawing.Size(60, 17)
        Me.cbShift.Text = "Shift "
        '
        'lbModifyKey
        '
        Me.lbModifyKey.AutoSize = True
        Me.lbModifyKey.Location = New System.Drawing.Point(3, 126)
        Me.lbModifyKey.Size = New System.Drawing.Size(500, 13)
        Me.lbModifyKey.Text = FrResource.GetText("Config.Mouse.lbModify")
        Dim txt As String = FrResource.GetText("Config.Mouse.TipModify")
        Me.ToolTip1.SetToolTip(Me.lbModifyKey, txt)
        Me.ToolTip1.SetToolTip(Me.cbCtrl, txt)
        Me.ToolTip1.SetToolTip(Me.cbAlt, txt)
        Me.ToolTip1.SetToolTip(Me.cbShift, txt)

        '
        'cbMouseAuto
        '
        Me.cbMouseAuto.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbMouseAuto.Location = New System.Drawing.Point(6, 19)
        Me.cbMouseAuto.Size = New System.Drawing.Size(300, 22)
        Me.cbMouseAuto.Text = FrResource.GetText("Config.Mouse.cbMouseAuto")

        '
        'Label8
        '
        Me.Label8.ForeColor = System.Drawing.Color.Gray
        Me.Label8.Location = New System.Drawing.Point(44, 44)
        Me.Label8.AutoSize = True
        Me.Label8.Text = FrResource.GetText("Config.Mouse.LbHighLight")
        '
        'cbHighLightCap
        '
        Me.cbHighLightCap.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbHighLightCap.Location = New System.Drawing.Point(47, 19)
        Me.cbHighLightCap.Size = New System.Drawing.Size(235, 22)
        Me.cbHighLightCap.Text = FrResource.GetText("Config.Mouse.CbHighLight")

        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.picPDF)
        Me.GroupBox1.Controls.Add(Me.lbPdf)
        Me.GroupBox1.Controls.Add(Me.lbBrowser)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 259)
        Me.GroupBox1.Size = New System.Drawing.Size(464, 80)
        Me.GroupBox1.Text = FrResource.GetText("Config.Mouse.GroupPDF")
        '
        'Label2
        '
        Me.Label2.ForeColor = System.Drawing.Color.Gray
        Me.Label2.Location = New System.Drawing.Point(44, 50)
        Me.Label2.Size = New System.Drawing.Size(354, 20)
        Me.Label2.Text = FrResource.GetText("Config.Mouse.PDFTip")
        '
        'picPDF
        '
        Me.picPDF.Location = New System.Drawing.Point(6, 25)
        Me.picPDF.Size = New System.Drawing.Size(32, 32)
        '
        'lbPdf
        '
        Me.lbPdf.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lbPdf.Location = New System.Drawing.Point(44, 25)
        Me.lbPdf.Size = New System.Drawing.Size(354, 19)
        Me.lbPdf.AutoSize = True

        '
        'lbBrowser
        '
        Me.lbBrowser.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lbBrowser.Location = New System.Drawing.Point(44, 50)
        Me.lbBrowser.Size = New System.Drawing.Size(354, 19)
        Me.lbBrowser.Text = FrResource.GetText("Config.Mouse.Browser")
        Me.lbBrowser.AutoSize = True
        '
        'GroupBox2
        '
        Me.tbHighLightShortCut.KeyData = Config.ShortCut_MouseManualCap
        Me.tbHighLightShortCut.LabelTXT = ""
        Me.tbHighLightShortCut.Location = New System.Drawing.Point(300, 12)
        Me.tbHighLightShortCut.Size = New System.Drawing.Size(60,28)
        Me.ToolTip1.SetToolTip(cbHighLightCap,FrResource.GetText("Config.Mouse.TipManualCap"))
        Me.GroupBox2.Controls.Add(Me.PictureBox1)
        Me.GroupBox2.Controls.Add(Me.cbHighLightCap)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.tbHighLightShortCut)
        Me.GroupBox2.Location = New System.Drawing.Point(3, 185)
        Me.GroupBox2.Size = New System.Drawing.Size(464, 68)
        Me.GroupBox2.Text = FrResource.GetText("FrmMouse.HighLightCap")
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = FrResource.GetImage("opt_mouse_highlight.png")
        Me.PictureBox1.Location = New System.Drawing.Point(6, 25)
        Me.PictureBox1.Size = New System.Drawing.Size(32, 32)
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cbCaptureImg)
        Me.GroupBox3.Controls.Add(Me.cbMouseAuto)
        Me.GroupBox3.Controls.Add(Me.cbNoChinese)
        Me.GroupBox3.Controls.Add(Me.cbShowNoFound)
        Me.GroupBox3.Controls.Add(Me.cbMouseExp)
        Me.GroupBox3.Controls.Add(Me.cbMouseTans)
        Me.GroupBox3.Controls.Add(Me.cbCtrl)
        Me.GroupBox3.Controls.Add(Me.cbShift)
        Me.GroupBox3.Controls.Add(Me.cbAlt)
        Me.GroupBox3.Controls.Add(Me.lbModifyKey)
        Me.GroupBox3.Controls.Add(Me.numDelay)
        Me.GroupBox3.Controls.Add(Me.lbDelay1)
        Me.GroupBox3.Controls.Add(Me.lbDelay2)
        Me.GroupBox3.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox3.Size = New System.Drawing.Size(464, 175)
        Me.GroupBox3.Text = FrResource.GetText("Config.Mouse.GroupNormal")
        '
        'lbDelay2
        '
        Me.lbDelay2.Location = New System.Drawing.Point(223, 149)
        Me.lbDelay2.Text = "ms"
        '
        'numDelay
        '
        Me.numDelay.Increment = New Decimal(New Integer() {100, 0, 0, 0})
        Me.numDelay.Maximum = New Decimal(New Integer() {5000, 0, 0, 0})
        Me.numDelay.Minimum = New Decimal(New Integer() {100, 0, 0, 0})
        Me.numDelay.Location = New System.Drawing.Point(158, 147)
        Me.numDelay.Size = New System.Drawing.Size(59, 20)
        Me.numDelay.Value = New Decimal(New Integer() {300, 0, 0, 0})
        '
        'lbDelay1
        '
        Me.lbDelay1.Location = New System.Drawing.Point(3, 150)
        Me.lbDelay1.Size = New System.Drawing.Size(100, 23)
        Me.lbDelay1.Text = FrResource.GetText("Config.Mouse.LbDelay")

        '
        'cbMouseTans
        '
        Me.cbMouseTans.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbMouseTans.Location = New System.Drawing.Point(201, 39)
        Me.cbMouseTans.Size = New System.Drawing.Size(160, 22)
        Me.cbMouseTans.Text = FrResource.GetText("Config.Mouse.cbTrans")

        '
        'cbCaptureImg
        '
        Me.cbCaptureImg.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbCaptureImg.Location = New System.Drawing.Point(6, 100)
        Me.cbCaptureImg.Size = New System.Drawing.Size(400, 22)
        Me.cbCaptureImg.Text = FrResource.GetText("Config.Mouse.cbCaptureImg")

        '
        'cbShowNoFound
        '
        Me.cbShowNoFound.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbShowNoFound.Location = New System.Drawing.Point(6, 59)
        Me.cbShowNoFound.Size = New System.Drawing.Size(304, 22)
        Me.cbShowNoFound.Text = FrResource.GetText("Config.Mouse.cbShowNoFound")
        Me.ToolTip1.SetToolTip(Me.cbShowNoFound, FrResource.GetText("Config.Mouse.TipNoFound"))
        '
        'cbMouseExp
        '
        Me.cbMouseExp.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbMouseExp.Location = New System.Drawing.Point(6, 80)
        Me.cbMouseExp.Size = New System.Drawing.Size(300, 22)
        Me.cbMouseExp.Text = FrResource.GetText("Config.DicLib.cbMouseShowFirst")
        '
        'optMouse
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox3)
        Me.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.picPDF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
