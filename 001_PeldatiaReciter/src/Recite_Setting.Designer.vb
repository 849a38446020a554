Partial Class Recite_Setting
    Inherits System.Windows.Forms.Form

    Friend WithEvents cbFile As ComboBox
    Friend lbInfo, lbFile, lbRange, lbTo, lbSortType, lbSpeed As Label
    Friend cbBeginWord, cbEndWord, cbSortType As ComboBox
    Friend gbMethod As GroupBox
    Friend Radio1, Radio2 As RadioButton
    Friend cbSpeech As CheckBox
    Friend TrackBarSpeed As TrackBar
    Friend btnOk, btnCancel As Button

    Private Sub InitializeComponent()
        cbFile = New ComboBox : lbInfo = New Label : lbFile = New Label : lbRange = New Label : lbTo = New Label
        lbSortType = New Label : lbSpeed = New Label : cbBeginWord = New ComboBox : cbEndWord = New ComboBox
        cbSortType = New ComboBox : gbMethod = New GroupBox : Radio1 = New RadioButton : Radio2 = New RadioButton
        cbSpeech = New CheckBox : TrackBarSpeed = New TrackBar : btnOk = New Button : btnCancel = New Button
        Me.SuspendLayout()
        lbFile.SetBounds(12, 15, 70, 20) : lbFile.Text = FrResource.GetText("Reciter.Setting.lbFile")
        cbFile.SetBounds(85, 12, 250, 21) : cbFile.DropDownStyle = ComboBoxStyle.DropDownList
        lbInfo.SetBounds(85, 38, 250, 20) : lbInfo.ForeColor = Color.DimGray : lbInfo.AutoEllipsis = True
        lbRange.SetBounds(12, 65, 70, 20) : lbRange.Text = FrResource.GetText("Reciter.Setting.lbRange")
        cbBeginWord.SetBounds(85, 62, 110, 21)
        lbTo.SetBounds(200, 65, 25, 20) : lbTo.Text = FrResource.GetText("Reciter.Setting.lbTo")
        cbEndWord.SetBounds(225, 62, 110, 21)
        lbSortType.SetBounds(12, 95, 70, 20) : lbSortType.Text = FrResource.GetText("Reciter.Setting.lbSortType")
        cbSortType.SetBounds(85, 92, 250, 21) : cbSortType.DropDownStyle = ComboBoxStyle.DropDownList
        cbSortType.Items.AddRange(New Object() {FrResource.GetText("Reciter.Setting.Sort1"), FrResource.GetText("Reciter.Setting.Sort2"), FrResource.GetText("Reciter.Setting.Sort3")})
        gbMethod.SetBounds(12, 122, 323, 50) : gbMethod.Text = FrResource.GetText("Reciter.Setting.Method")
        Radio1.SetBounds(10, 20, 150, 22) : Radio1.Text = FrResource.GetText("Reciter.Setting.Radio1")
        Radio2.SetBounds(165, 20, 150, 22) : Radio2.Text = FrResource.GetText("Reciter.Setting.Radio2")
        gbMethod.Controls.AddRange(New Control() {Radio1, Radio2})
        cbSpeech.SetBounds(12, 180, 323, 22) : cbSpeech.Text = FrResource.GetText("Reciter.Setting.cbSpeech")
        lbSpeed.SetBounds(12, 215, 70, 20) : lbSpeed.Text = FrResource.GetText("Reciter.Setting.lbSpeed")
        ' The strip's timer runs every 200 - Value ms, so Value stays below 200.
        TrackBarSpeed.SetBounds(85, 208, 250, 45) : TrackBarSpeed.Minimum = 10 : TrackBarSpeed.Maximum = 190
        TrackBarSpeed.TickFrequency = 10 : TrackBarSpeed.LargeChange = 10
        btnOk.SetBounds(175, 260, 75, 25) : btnOk.Text = FrResource.GetText("BtnOk") : btnOk.DialogResult = DialogResult.OK
        btnCancel.SetBounds(260, 260, 75, 25) : btnCancel.Text = FrResource.GetText("BtnCancel") : btnCancel.DialogResult = DialogResult.Cancel
        Me.Controls.AddRange(New Control() {lbFile, cbFile, lbInfo, lbRange, cbBeginWord, lbTo, cbEndWord, lbSortType, cbSortType, gbMethod, cbSpeech, lbSpeed, TrackBarSpeed, btnOk, btnCancel})
        Me.AcceptButton = btnOk
        Me.CancelButton = btnCancel
        Me.ClientSize = New Size(350, 297)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.Text = FrResource.GetText("Reciter.Setting.Title")
        Me.ResumeLayout(False)
    End Sub
End Class
