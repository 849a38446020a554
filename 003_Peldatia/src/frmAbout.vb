''' <summary>
''' Shows an about dialog with version details and the local registration code, plus buttons to
''' close it, open the home page or open support. The constructor sets the form font before
''' InitializeComponent runs, then fills the captions and labels with localized text from
''' FrResource.
''' </summary>
Public Class frmAbout
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        SystemCtrl.GoHomePage()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        SystemCtrl.showSupport(Me.Handle.ToInt32())
    End Sub


    Sub New(ByVal dicVer As String)
        Me.Font = System.Drawing.SystemFonts.MessageBoxFont 
        
        InitializeComponent()

        TextBox3.Text = FrResource.GetText("FrmAbout.tbReg")
        Button1.Text = FrResource.GetText("BtnOk")
        Button2.Text = FrResource.GetText("FrmAbout.btnHome")
        Button3.Text = FrResource.GetText("FrmAbout.btnSupport")
        Me.Text = FrResource.GetText("FrmAbout.Title")
        Me.Icon = FrResource.GetIcon("btnAbout.ico")


        ' Placeholder 0 receives the application version, 1 the dictionary version passed in, and
        ' 2 the runtime version.
        About_0.Text = String.Format(FrResource.GetText("FrmAbout.Label0"),
                                     Application.ProductVersion,
                                     dicVer,
                                     Environment.Version.ToString)


        About_1.Text = FrResource.GetText("FrmAbout.Label1")

        Dim reg_code As String = SystemCtrl.GetLocalRegCode()
        ' The code is appended after the localized label text set earlier, so the box shows that
        ' label followed by the code.
        TextBox3.Text += reg_code

        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub


End Class
