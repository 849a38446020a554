Imports myHelper
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Metro
Imports DevComponents.DotNetBar.SuperGrid
Imports Aga.Controls.Tree
Imports Windows7.DesktopIntegration
Imports Microsoft.Win32
Imports System.Threading
Imports Peldatia.Html

Partial Public Class FormMain : Inherits RibbonForm
#Region "Public Variables and Properties"
    ''' <summary>
    ''' Main window of the dictionary application. The constructor loads a trial counter from the
    ''' user registry, creates the dictionary, wiki and conjugation lookup objects, and then builds
    ''' the ribbon, left tree panel and HTML viewer. WndProc reacts to the taskbar button and to two
    ''' custom messages that switch the mouse-capture mode. Each assignment to pFoundWordCount
    ''' counts a lookup, and at set counts it runs an update check, a registration check, a trial
    ''' prompt or a memory trim. CheckREG picks the licensed or unlicensed path by comparing
    ''' FakeTimeleft with 820710.
    ''' </summary>
    Friend WithEvents ribbonCtrl As RibbonControl
    Friend WithEvents styleMng As StyleManager
    Private cbSearch As ComboBoxItem
    Friend myStatus As FrmMainStatus
    Friend DicFetch As FrDataBase.DicLibsWindows
    Friend cgFetch As FrDataBase.ConjugaisonFetchPC
    Friend wikiFetch As WikiFetch
    Private cbSearchTmp As String
    Friend myCustomize As CustomizeSQL
    Friend mouseCaption As FrmMouseCaption

    Private TTSSpeech As SpeechClass
    Public FakeTimeleft As Integer
    Friend WithEvents myNotifyIcon As NotifyIcon
    Friend WithEvents htmlViewer As Html.HtmlControl
    ''' <summary>
    ''' Created unsignaled in the constructor.
    ''' </summary>
    Public canPostAsyncData As Threading.ManualResetEvent

    Private WithEvents LeftPanelBar As Bar
    Private lp_btnHidePanel As ButtonItem
    Private lp_btnSortBy As ButtonItem
    Private lp_btnDel As ButtonItem
    Private panelBarTitle As LabelItem
    Private myToolTip As ToolTip
    Private WithEvents ToolBar2 As Bar
    Friend btnMouseAuto As ButtonItem
    Friend btnMouseHighLight As ButtonItem
    Friend btnMouseAuto1 As ToolStripMenuItem
    Friend WithEvents LbLeft As Aga.Controls.Tree.TreeViewAdv
    Private LbNodeLabel As Aga.Controls.Tree.NodeControls.NodeDetailLabel
    Private LbNodeIcon As LbLeftNodeIcon
    Private LbLeftModel_dicList As Aga.Controls.Tree.TreeModel
    ''' <summary>
    ''' Three separate models let the left tree switch content by reassigning LbLeft.Model;
    ''' InitializeComponent starts it on LbLeftModel_dicList.
    ''' </summary>
    Private LbLeftModel_Cg As Aga.Controls.Tree.TreeModel
    Private LbLeftModel_Ref As Aga.Controls.Tree.TreeModel
    Private LbLeftModel_LastNode As LbLeftNode
    Friend panelLeftFrame As System.Windows.Forms.Panel
    Friend splitter As System.Windows.Forms.Splitter
    ''' <summary>
    ''' The selected-row colour for the normal list; Color_LbLeftSelectionCg is the conjugation
    ''' alternative.
    ''' </summary>
    Private Color_LbLeftSelectionNormal As Color = Color.FromArgb(0, 114, 198)
    Private Color_LbLeftSelectionCg As Color = Color.Orange
    Private ribbonTabDict As RibbonTabItem
    Private ribbonTabCg As RibbonTabItem
    Private ribbonTabWiki As RibbonTabItem
    Private ribbonTabStudy As RibbonTabItem
    Private ribbonTabTrans As RibbonTabItem
    Private ribbonBtnHelp As ButtonItem
    Private ribbonBtnSetting As ButtonItem
    Private trans As Translation
#End Region

    Public Sub New()
        ' Resources are initialized first because later steps read localized text, images and
        ' icons.
        FrResource.Initialize()
        ' myStatus must exist before the HostOS check below and before InitializeComponent, which
        ' reads HostOS.
        myStatus = New FrmMainStatus
        If myStatus.HostOS = FrmMainStatus.OSType.Windows7Up Then
            Windows7Taskbar.SetCurrentProcessAppId("Peldatia.Main.exe")
        End If
        ' The registry value defaults to "51", so a first run gives FakeTimeleft = 50.
        FakeTimeleft = CInt(RegReadData_User("Software\Francophonie\Peldatia\Customer Info", "TimesLeft3", "51")) - 1
        Dim MusicPlayer As Boolean
        ' MusicPlayer is True only for the value 820710 and is passed to the dictionary loader.
        If FakeTimeleft = 820710 Then
            MusicPlayer = True
        End If

        DicFetch = New FrDataBase.DicLibsWindows(Me.GetType.Assembly.Location, MusicPlayer)
        ' Explanations that arrive asynchronously are delivered to UpdateAsyncExplain.
        AddHandler DicFetch.OnLibGotExplainAsync, AddressOf UpdateAsyncExplain

        wikiFetch = New WikiFetch
        AddHandler wikiFetch.OnLibGotDicListAsync, AddressOf UpdateAsyncWikiList

        cgFetch = New FrDataBase.ConjugaisonFetchPC(FrDataBase.FrDBConstants.ApplicationPath + "\dic\cg.bin", Me.GetType.Assembly.Location)
        myCustomize = New CustomizeSQL
        myNotifyIcon = New NotifyIcon
        canPostAsyncData = New Threading.ManualResetEvent(False)

        InitializeComponent()
    End Sub


#Region "Windows 7 Taskbar"
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Windows 7 or later only; on older systems every message goes straight to the base
        ' handler.
        If myStatus.HostOS >= FrmMainStatus.OSType.Windows7Up Then
            Select Case m.Msg
                Case Windows7Taskbar.TaskbarButtonCreatedMessage
                    ' When the taskbar button is (re)created, the overlay icon and jump list are
                    ' rebuilt.
                    ChangeTastBarOverlayIconStatus()
                    CreateJumpList()

                ' Custom message 1028 selects automatic capture, and 1029 selects manual capture;
                ' mouseCaption is then told to apply the new status.
                Case 1028

                    myStatus.config.Mouse_CapStatus = Configuration.MouseCapStatuses.AutoCap
                    mouseCaption.ChangeMouseCapStatus()
                Case 1029
                    myStatus.config.Mouse_CapStatus = Configuration.MouseCapStatuses.Manual
                    mouseCaption.ChangeMouseCapStatus()
            End Select
        End If
        ' The base handler always runs afterwards, so normal message processing continues.
        MyBase.WndProc(m)
    End Sub
#End Region

#Region "Messges from drop captureform"
    ' FormMain_SizeChanged (FormMain.Selection.vb) hides the capture form; FormMain_MouseClick (FormMain.LeftPanel.vb) shows it again.
#End Region

#Region "test reg"
    Private m_FoundWordCount As Integer
    Public Property pFoundWordCount As Integer
        Get
            Return m_FoundWordCount
        End Get
        Set(value As Integer)
            m_FoundWordCount = value
            ' The persistent word count in config rises by one on every set, whatever value is
            ' assigned.
            myStatus.config.System_WordCount += 1
            ' The ElseIf order matters: at 400 the trial branch wins over the Mod 100 branch
            ' unless FakeTimeleft is 820710. A count above 20000 closes the form only if it is not
            ' a multiple of 100, so 20001 closes and 20100 trims memory.
            If m_FoundWordCount = 15 Then
                ' The first-run balloon is shown once, because the flag is cleared right after.
                If myStatus.config.Speak_ShowFirstRunTootip = True Then
                    myNotifyIcon.ShowBalloonTip(10000, FrResource.GetText("FrmMain.Ballon.FirstTimeTipTitle"), FrResource.GetText("FrmMain.Ballon.FirstTimeTip"), ToolTipIcon.Info)
                    myStatus.config.Speak_ShowFirstRunTootip = False
                End If
                If CheckREG() = False Then
                    Try
                        RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "TimesLeft3", 0)
                    Finally
                        myStatus.AppExiting = True
                        Me.Close()
                    End Try
                End If
            ElseIf m_FoundWordCount = 10 Then

                CheckAutoUpdate()
            ElseIf m_FoundWordCount = 400 AndAlso FakeTimeleft <> 820710 Then
                Enabled = False
                mouseCaption.UnloadCapture()
                If MsgBox(FrResource.GetText("reg7"), CType(MsgBoxStyle.YesNo + MsgBoxStyle.Information, MsgBoxStyle), Nothing) = MsgBoxResult.Yes Then
                    showRegHelp(Handle.ToInt32)
                End If
                myStatus.AppExiting = True
                Me.Close()
            ElseIf m_FoundWordCount Mod 100 = 0 Then
                OptmizeMemory()
            ElseIf m_FoundWordCount > 20000 Then
                Enabled = False
                mouseCaption.UnloadCapture()
                myStatus.AppExiting = True
                Me.Close()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any exception from either path counts as a failed check.
    ''' </summary>
    Private Function CheckREG() As Boolean
        Try
            If FakeTimeleft = 820710 Then
                Return CheckREG_Licence()
            Else
                Dim t = CheckREG_NoLicence()
                ' The icon Tag is set to 1 before any balloon from this path is shown.
                Me.myNotifyIcon.Tag = 1
                If t Then
                    myNotifyIcon.ShowBalloonTip(5000, FrResource.GetText("FrmMain.Ballon.RegTitle") + FakeTimeleft.ToString, FrResource.GetText("FrmMain.Ballon.Reg"), ToolTipIcon.Info)
                End If

                Return t
            End If

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks, in order: the component file's SHA-1, the stored serial against the local and then
    ''' an alternate machine code, the numbered serials, and finally an online lookup from a stored
    ''' license code. Success sets myCustomize.TimeLeft to 820710; failure resets TimesLeft3 to 0.
    ''' </summary>
    Private Function CheckREG_Licence() As Boolean
        Dim t As Boolean = True
        Dim result As Boolean
        Dim localMachineCode As String = getMachineCode()
        Dim cipher As String = CStr(RegReadData_User("Software\Francophonie\Peldatia\Customer Info", "SerialCode", ""))
        ' The registry serial and the config copy are kept in sync, and the registry wins when
        ' both exist.
        If cipher = "" Then
            cipher = myStatus.config.System_SerialCode
        Else
            myStatus.config.System_SerialCode = cipher
        End If

        Dim filename As String = FrDataBase.FrDBConstants.ApplicationPath + "\Caretn.dll"
        If System.IO.File.Exists(filename) = False Then
            t = False
        End If

        If t Then
            Dim hash As New Security.Cryptography.SHA1CryptoServiceProvider
            Dim fst As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 8192)
            Dim myMD5value As String = System.Convert.ToBase64String(hash.ComputeHash(fst))
            If myMD5value <> "1zR1qaleDY3Z3Puj/wWSCSDaR6Q=" Then
                t = False
            End If
            fst.Close()

        End If

        ' Exit Function returns result, which is still False here.
        If t = False Then
            MsgBox("部分组件损坏，您需要重新运行安装文件来修复。")
            result = False
            Exit Function
        End If

        Dim myKeyGen As New KeyGen()
        Dim verifyResult As Boolean = myKeyGen.VerifyRegCode(localMachineCode, cipher)
        If verifyResult = False AndAlso t Then
            Dim k = getDiffMachineCode(localMachineCode)
            verifyResult = myKeyGen.VerifyRegCode(k, cipher)
            If verifyResult = False Then

                Dim i = 1
                ' Tries SerialCode1, SerialCode2 and so on, and stops at the first missing index
                ' or the first match.
                Do
                    cipher = CStr(RegReadData_User("Software\Francophonie\Peldatia\Customer Info", "SerialCode" + i.ToString, ""))
                    If cipher <> "" Then
                        verifyResult = myKeyGen.VerifyRegCode(k, cipher)
                        If verifyResult = False Then
                            verifyResult = myKeyGen.VerifyRegCode(localMachineCode, cipher)
                        End If

                    End If

                    i += 1
                Loop Until cipher = "" OrElse verifyResult = True

            End If

            If verifyResult = False Then
                cipher = CStr(RegReadData_User("Software\Francophonie\Peldatia\Customer Info", "LicenseCode", ""))
                If ValidLicenseCode(cipher) Then
                    cipher = GetREGKeyOnline(cipher, True)
                    ' In VB, an empty string also equals Nothing. Failed online lookups are
                    ' counted in NET_Proxy_V, and only the first two (values 1 and 2) are accepted
                    ' with a warning balloon.
                    If cipher = Nothing Then
                        myStatus.config.NET_Proxy_V += 1
                        If myStatus.config.NET_Proxy_V < 3 Then
                            verifyResult = True
                            Me.myNotifyIcon.Tag = 1
                            myNotifyIcon.ShowBalloonTip(5000, "法语助手 ", FrResource.GetText("reg10"), ToolTipIcon.Warning)
                        End If
                    Else
                        verifyResult = myKeyGen.VerifyRegCode(localMachineCode, cipher)
                        If verifyResult Then
                            Dim s As String = CStr(RegReadData_User("Software\Francophonie\Peldatia\Customer Info", "SerialCode", ""))
                            ' A verified online code goes into SerialCode if that slot is empty,
                            ' otherwise into the first empty numbered slot; that write ends the
                            ' loop.
                            If s = "" Then
                                RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "SerialCode", cipher)
                            Else
                                Dim i As Integer = 1
                                Do
                                    s = CStr(RegReadData_User("Software\Francophonie\Peldatia\Customer Info", "SerialCode" + i.ToString, ""))
                                    If s = "" Then
                                        RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "SerialCode" + i.ToString, cipher)
                                    End If
                                    i += 1
                                Loop Until s = ""


                            End If
                        End If
                    End If

                End If
            End If

        End If
        If verifyResult AndAlso t Then
            myCustomize.TimeLeft = 820710

            result = True
        Else
            RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "TimesLeft3", 0)
        End If

        Return result
    End Function

    Private Function CheckREG_NoLicence() As Boolean
        Dim t As Integer
        ' Takes the smallest of three stored counters and takes one more off when it is below
        ' FakeTimeleft. Example: 50, 40, 45 gives 40, which becomes 39 and is written back to both
        ' stores. If all three are 50, the result stays 50.
        t = Math.Min(FakeTimeleft, myCustomize.TimeLeft)
        t = Math.Min(t, myStatus.config.System_StartTimes)
        If t < FakeTimeleft Then t -= 1
        myCustomize.TimeLeft = t
        myStatus.config.System_StartTimes = t
        ' An exhausted count also zeroes the registry counter, so the next start reads 0 - 1 = -1.
        If t <= 0 Then
            RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "TimesLeft3", 0)
            Return False
        End If
        Return Not myStatus.IsExpired
    End Function
#End Region

#Region "Win form generated"

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Disposing the NotifyIcon removes the tray icon when the form is disposed.
            myNotifyIcon.Dispose()

        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.Font = SystemFonts.MessageBoxFont
        m_DisplayRectangleReductionHorizontal = 1
        Me.panelLeftFrame = New System.Windows.Forms.Panel()
        Me.panelLeftFrame.SuspendLayout()
        Me.SuspendLayout()
        '
        ' ribbonCtrl
        '
        Me.ribbonCtrl = New DevComponents.DotNetBar.RibbonControl()
        Me.styleMng = New DevComponents.DotNetBar.StyleManager()
        Me.ribbonCtrl.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ribbonCtrl.CaptionVisible = True
        Me.ribbonCtrl.Dock = System.Windows.Forms.DockStyle.Top
        Me.ribbonCtrl.TitleText = " "

        Me.ribbonCtrl.CanCustomize = False

        Me.ribbonCtrl.AutoExpand = False
        Me.ribbonCtrl.AutoKeyboardExpand = False

        Dim title As New LabelItem(Nothing, "法语助手 ")
        title.PaddingTop = 5
        title.PaddingLeft = 3
        Me.ribbonCtrl.QuickToolbarItems.Add(title)

        If FakeTimeleft <> 820710 Then
            Dim RegBtn As New ButtonItem("btnRibbonReg", "试用版，点击注册")
            RegBtn.HotForeColor = Color.Black
            RegBtn.ItemAlignment = eItemAlignment.Far
            Me.ribbonCtrl.QuickToolbarItems.Add(RegBtn)
        End If

        '
        ' Ribbon Control

        Me.ribbonCtrl.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.ribbonCtrl.Size = New System.Drawing.Size(290, 58)
        Me.styleMng.ManagerStyle = DevComponents.DotNetBar.eStyle.Metro
        Me.styleMng.MetroColorParameters = New DevComponents.DotNetBar.Metro.ColorTables.MetroColorGeneratorParameters(System.Drawing.Color.White, System.Drawing.Color.FromArgb(CType(CType(43, Byte), Integer), CType(CType(87, Byte), Integer), CType(CType(154, Byte), Integer)))

        Me.LbLeft = New Aga.Controls.Tree.TreeViewAdv()
        Try
            Me.LbLeft.Font = New System.Drawing.Font("Arial", 9.5!)
        Catch ex As Exception
            Me.LbLeft.Font = New System.Drawing.Font(SystemFonts.MessageBoxFont.FontFamily, 9.5!)
        End Try

        Me.LbLeft.SelectedRowBackColor = Color_LbLeftSelectionNormal
        Me.LbNodeLabel = New Aga.Controls.Tree.NodeControls.NodeDetailLabel()

        Me.LbLeft.setPlusMinus(FrResource.GetImage("tree_plus.bmp"), FrResource.GetImage("tree_minus.bmp"))
        Me.LbNodeLabel.ToolTipProvider = New LbLeftTooTip()
        Me.LbNodeIcon = New LbLeftNodeIcon()
        Me.LbLeft.NodeControls.Add(Me.LbNodeIcon)
        Me.LbLeft.NodeControls.Add(Me.LbNodeLabel)
        Me.LbLeftModel_dicList = New Aga.Controls.Tree.TreeModel()
        Me.LbLeft.Model = LbLeftModel_dicList
        Me.LbLeft.FullRowSelect = True
        Me.LbLeft.AutoRowHeight = True


        '
        ' panelLeftFrame
        '
        Me.panelLeftFrame.Dock = System.Windows.Forms.DockStyle.Left
        Me.panelLeftFrame.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.panelLeftFrame.Visible = False
        Me.panelLeftFrame.Controls.Add(LbLeft)

        Me.LbLeft.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.LbLeft.Location = New System.Drawing.Point(0, 26)
        Me.LbLeft.Size = New System.Drawing.Size(Me.panelLeftFrame.Width, Me.panelLeftFrame.Height - 26)
        '
        ' splitter
        '
        Me.splitter = New System.Windows.Forms.Splitter()
        Me.splitter.Width = 1
        Me.splitter.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.splitter.BackColor = System.Drawing.Color.FromArgb(CType(CType(212, Byte), Integer), CType(CType(212, Byte), Integer), CType(CType(212, Byte), Integer))
        Me.splitter.MinSize = 230

        '
        ' htmlViewer
        '
        Me.htmlViewer = New Peldatia.Html.HtmlControl()
        Me.htmlViewer.Dock = System.Windows.Forms.DockStyle.Fill
        '
        ' ToolBar2
        '
        Me.ToolBar2 = New DevComponents.DotNetBar.Bar()
        Me.ToolBar2.Dock = System.Windows.Forms.DockStyle.Top
        '
        ' Change the ribbon bottom border color:
        Dim ribbonBorder As New System.Windows.Forms.Panel()
        ribbonBorder.BackColor = Color.FromArgb(211, 211, 211)
        Me.ribbonCtrl.Height = 56
        ribbonBorder.Bounds = New Rectangle(1, 55, 8, 1)
        If myStatus.HostOS = FrmMainStatus.OSType.WindowsXp Then ribbonBorder.Top = 53
        Me.Controls.Add(ribbonBorder)
        '
        ' FormMain
        '
        Me.Controls.Add(Me.htmlViewer)
        Me.Controls.Add(Me.splitter)
        Me.Controls.Add(panelLeftFrame)
        Me.Controls.Add(Me.ToolBar2)
        Me.Controls.Add(Me.ribbonCtrl)
        Me.Icon = FrResource.GetIcon("frmMain.ico")
        Me.myToolTip = New System.Windows.Forms.ToolTip()
        Me.Text = "法语助手 "
        Me.KeyPreview = True
        Me.MinimumSize = New System.Drawing.Size(700, 490)
        Me.panelLeftFrame.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.SetClientSizeCore(100, 100)

    End Sub

#End Region

End Class
