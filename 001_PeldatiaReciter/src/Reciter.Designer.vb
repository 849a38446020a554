Partial Class Reciter

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        ' Manual: CreateBar places the form at its saved location.
        Me.StartPosition = FormStartPosition.Manual
        CreateBar()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.FormBorderStyle = FormBorderStyle.None
        Me.MinimumSize = New Drawing.Size(400, 24)
        Me.ShowInTaskbar = False
        Me.Text = FrResource.GetText("Reciter.Title")
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
