Imports Peldatia.Speech.Speech
Imports Peldatia

Partial Public Class FrmConverting
	Inherits System.Windows.Forms.Form

#Region " Windows 窗体设计器生成的代码 "

	Friend WithEvents Button1 As System.Windows.Forms.Button
	Friend WithEvents Label1 As System.Windows.Forms.Label

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.Button1 = New System.Windows.Forms.Button
		Me.Label1 = New System.Windows.Forms.Label
		Me.SuspendLayout()
		'
		'Button1
		'
		Me.Button1.Location = New System.Drawing.Point(128, 40)
		Me.Button1.Size = New System.Drawing.Size(96, 24)
		Me.Button1.TabIndex = 0
		Me.Button1.Text = FrResource.GetText("BtnCancel")
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(88, 8)
		Me.Label1.Size = New System.Drawing.Size(232, 24)
		Me.Label1.Text = FrResource.GetText("Parler.lbMp3")
		'
		'frmConverting
		'
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
		Me.ClientSize = New System.Drawing.Size(370, 71)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.Button1)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = FrResource.GetText("Parler.btnSaveMp3")
		Me.ResumeLayout(False)

	End Sub

#End Region

End Class
