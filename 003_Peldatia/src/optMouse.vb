''' <summary>
''' Options page for mouse-capture settings, built around a Configuration object passed to the
''' constructor. Load copies its values into the controls, and UnloadMe writes them back, deriving
''' the capture status from the auto box and the modifier boxes. Nothing here calls UnloadMe, so the
''' owner has to call it for edits to reach Config. CheckPDFPlugin sets the PDF plug-in link from
''' the installed files, and clicking that link runs the installer and checks again.
''' </summary>
Public Class optMouse
    Dim Config As Configuration
    Public Sub New(ByVal _config As Configuration)
        Config = _config
        InitializeComponent()
    End Sub

    Private Sub optMouse_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        With Config
            cbMouseTans.Checked = .Mouse_Tansparent
            cbShowNoFound.Checked = .Mouse_ShowNoFound
            cbCaptureImg.Checked = .Mouse_CapImage
            Me.CheckPDFPlugin()
            cbNoChinese.Checked = .Mouse_DontCapChinese
            cbHighLightCap.Checked = .Mouse_HighLightCap

            ' AutoCap and CapWhileModifyKey both just check cbMouseAuto. Which of the two applies
            ' is carried by cbCtrl, cbAlt and cbShift, and UnloadMe works it out again from them.
            Select Case .Mouse_CapStatus
                Case Configuration.MouseCapStatuses.AutoCap
                    cbMouseAuto.Checked = True
                Case Configuration.MouseCapStatuses.CapWhileModifyKey
                    cbMouseAuto.Checked = True
                Case Configuration.MouseCapStatuses.Manual
                    ' CheckedChanged fires only on a change, and cbMouseAuto starts unchecked, so
                    ' Manual has to disable cbNoChinese and cbMouseTans here.
                    cbNoChinese.Enabled = False
                    cbMouseTans.Enabled = False
            End Select
            cbCtrl.Checked = .Mouse_CapWhileCtrl
            cbAlt.Checked = .Mouse_CapWhileAlt
            cbShift.Checked = .Mouse_CapWhileShift
            ' A stored delay under 100 is replaced with 500 in Config itself as well as on screen.
            ' For example, 50 becomes 500, while 100 is kept.
            If .Mouse_CapDelay < 100 Then .Mouse_CapDelay = 500
            numDelay.Value = .Mouse_CapDelay
            Me.cbMouseExp.Checked = Config.Mouse_ShowFirstExplain
        End With

    End Sub

    ''' <summary>
    ''' cbNoChinese and cbMouseTans only matter for automatic capture, so they follow this box.
    ''' </summary>
    Private Sub cbMouseAuto_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbMouseAuto.CheckedChanged
        If cbMouseAuto.Checked = False Then
            cbNoChinese.Enabled = False
            cbMouseTans.Enabled = False
        Else
            cbNoChinese.Enabled = True
            cbMouseTans.Enabled = True
        End If
    End Sub

    Public Sub UnloadMe()
        With Config
            .Mouse_Tansparent = cbMouseTans.Checked
            .Mouse_DontCapChinese = cbNoChinese.Checked
            .Mouse_HighLightCap = cbHighLightCap.Checked
            .Mouse_ShowNoFound = cbShowNoFound.Checked
            .ShortCut_MouseManualCap = tbHighLightShortCut.KeyData
            .Mouse_ShowFirstExplain = cbMouseExp.Checked
            ' Reads back the value Load showed, so a delay reset to 500 there is saved as 500 even
            ' if the user makes no change.
            .Mouse_CapDelay = numDelay.Value
            .Mouse_CapWhileCtrl = cbCtrl.Checked
            .Mouse_CapWhileAlt = cbAlt.Checked
            .Mouse_CapWhileShift = cbShift.Checked
            .Mouse_CapImage = cbCaptureImg.Checked

            ' For example, auto checked with Alt checked gives CapWhileModifyKey, and auto checked
            ' with no modifier gives AutoCap. With auto unchecked the result is Manual whatever
            ' the modifier boxes say.
            If cbMouseAuto.Checked Then
                If cbCtrl.Checked OrElse cbAlt.Checked OrElse cbShift.Checked Then
                    .Mouse_CapStatus = Configuration.MouseCapStatuses.CapWhileModifyKey
                Else
                    .Mouse_CapStatus = Configuration.MouseCapStatuses.AutoCap
                End If
            Else
                .Mouse_CapStatus = Configuration.MouseCapStatuses.Manual
            End If
        End With
    End Sub
    ''' <summary>
    ''' Set by CheckPDFPlugin and read only there.
    ''' </summary>
    Private ReaderPath As String
    Private AcrobatPath As String
    Private Sub CheckPDFPlugin()
        picPDF.Image = FrResource.GetImage("pdf.png")
        ' The App Paths "Path" value defaults to an empty string when absent. Combine then yields
        ' the bare relative "plug_ins\Peldatia.api" that the third branch tests for.
        ReaderPath = IO.Path.Combine(CStr(SystemCtrl.RegReadData_Machine("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\AcroRd32.exe", "Path", "")), "plug_ins\Peldatia.api")
        AcrobatPath = IO.Path.Combine(CStr(SystemCtrl.RegReadData_Machine("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\Acrobat.exe", "Path", "")), "plug_ins\Peldatia.api")

        ' The plug-in counts as installed only if its size matches the Peldatia.api shipped in the
        ' application folder. A size mismatch falls through to the last branch.
        If IO.File.Exists(AcrobatPath) AndAlso My.Computer.FileSystem.GetFileInfo(AcrobatPath).Length = My.Computer.FileSystem.GetFileInfo(FrDataBase.FrDBConstants.ApplicationPath & "\Peldatia.api").Length Then
            lbPdf.Text = FrResource.GetText("Config.Mouse.PDF2")
            lbPdf.Enabled = True
        ElseIf IO.File.Exists(ReaderPath) AndAlso My.Computer.FileSystem.GetFileInfo(ReaderPath).Length = My.Computer.FileSystem.GetFileInfo(FrDataBase.FrDBConstants.ApplicationPath & "\Peldatia.api").Length Then
            lbPdf.Text = FrResource.GetText("Config.Mouse.PDF2")
            lbPdf.Enabled = True
        ElseIf AcrobatPath = "plug_ins\Peldatia.api" AndAlso ReaderPath = "plug_ins\Peldatia.api" Then
            lbPdf.Text = FrResource.GetText("Config.Mouse.PDF1")
            lbPdf.Enabled = False
        Else
            lbPdf.Text = FrResource.GetText("Config.Mouse.PDF3")
            lbPdf.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' WaitForExit blocks the form until the installer ends, so the recheck sees its result. Any
    ''' exception is shown in full in a message box.
    ''' </summary>
    Private Sub lbPdf_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lbPdf.LinkClicked
        Try
            Dim si As New ProcessStartInfo(FrDataBase.FrDBConstants.ApplicationPath & "\InstallPDFPlugin.exe")
            Dim prs As Process = Process.Start(si)
            prs.WaitForExit()
            CheckPDFPlugin()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the web page for the capture extension through SystemCtrl.ShellStart.
    ''' </summary>
    Private Sub lbBrowser_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lbBrowser.LinkClicked
        SystemCtrl.ShellStart("http://www.dictionary-vendor.example/product/capture_ext.aspx")
    End Sub

End Class
