Partial Class Reciter

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        CreateBar()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.FormBorderStyle = FormBorderStyle.None
        Me.MinimumSize = New Drawing.Size(400, 24)
        Me.ShowInTaskbar = False
        Me.Text = FrResource.GetText("Reciter.Title")
        Me.TopMost = True
        Me.ResumeLayout(False)
    End Sub

End Class
