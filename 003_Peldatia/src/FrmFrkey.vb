''' <summary>
''' Shows a small borderless, always-on-top bar of accented-letter buttons plus a tray icon, and
''' types the chosen text into whichever window the user was working in. The constructor loads the
''' saved configuration, builds the bar and the tray menu, places the window, and can register
''' Ctrl+1 to Ctrl+4 and a toggle key as system hot keys. Pointer entry or a hot key records the
''' foreground window, and a button click or hot key then reaches DoSend, which brings that window
''' back to the front and pastes through the clipboard. The bar and the tray menu share one click
''' handler and mirror one intelligent-input flag. Closing the form writes the position and
''' configuration back.
''' </summary>
Public Class FrmFrkey
    Inherits Form
    Private WithEvents KeyBar As ToolStrip
    Private myContextMenu As System.Windows.Forms.ContextMenuStrip
    Private WithEvents PanelLeft As Panel
    Private WithEvents PanelRight As Panel
    Private myNotifyIcon As System.Windows.Forms.NotifyIcon
    Private MyHotkey As SystemKeyHookClass
    Private myIntelliInput As frmIntelliInput
    Dim IsWin9x As Boolean
    Private config As Configuration

    Public Sub New()
        MyBase.New()
        With Me
            .Font = SystemFonts.DialogFont
            .SuspendLayout()

            .FormBorderStyle = Windows.Forms.FormBorderStyle.None
            .ShowInTaskbar = False
            .AutoScaleMode = Windows.Forms.AutoScaleMode.None
        End With

        Configuration.LoadConfiguration(config)
        PanelLeft = New Panel()
        PanelRight = New Panel()
        KeyBar = New ToolStrip

        KeyBar.SuspendLayout()
        Try
            KeyBar.Font = New Font("Arial", 9, FontStyle.Bold)
        Catch ex As Exception
            KeyBar.Font = SystemFonts.DialogFont
        End Try
        KeyBar.BackgroundImage = FrResource.GetImage("rev_Toolbar.png")
        KeyBar.GripStyle = ToolStripGripStyle.Hidden
        ToolStripManager.RenderMode = ToolStripManagerRenderMode.Professional
        ToolStripManager.VisualStylesEnabled = False
        Dim btn As ToolStripButton
        Dim ico As Image = FrResource.GetImage("IntelliInputIco.png")
        btn = New ToolStripButton(Nothing, ico, Nothing, "btnIntel")
        btn.Checked = config.ScreenKey_IntelliInput
        If IsWin9x Then
            btn.ToolTipText = FrResource.GetText("Frkey.IntelInput1")
            btn.Enabled = False
        Else
            btn.ToolTipText = FrResource.GetText("Frkey.IntelInput2") & " | 快捷键：" & ctrlTextBoxShortKey.ProcessText(config.ShortCut_IntelliInputOnOFF.ToString())
            btn.Checked = config.ScreenKey_IntelliInput
            If config.ScreenKey_IntelliInput Then
                myIntelliInput = New frmIntelliInput()
                myIntelliInput.InputType = config.Screenkey_InputType
                myIntelliInput.HookKeyboard()
            End If
        End If
        KeyBar.Items.Add(btn)
        KeyBar.Items.Add(New ToolStripButton("à", Nothing, Nothing, "224"))
        KeyBar.Items.Add(New ToolStripButton("â", Nothing, Nothing, "226"))
        KeyBar.Items.Add(New ToolStripButton("è", Nothing, Nothing, "232"))
        KeyBar.Items.Add(New ToolStripButton("é", Nothing, Nothing, "233"))
        KeyBar.Items.Add(New ToolStripButton("ê", Nothing, Nothing, "234"))
        KeyBar.Items.Add(New ToolStripButton("ë", Nothing, Nothing, "235"))
        KeyBar.Items.Add(New ToolStripButton("î", Nothing, Nothing, "238"))

        KeyBar.Items.Add(New ToolStripButton("ï", Nothing, Nothing, "239"))
        KeyBar.Items.Add(New ToolStripButton("ô", Nothing, Nothing, "244"))
        KeyBar.Items.Add(New ToolStripButton("ö", Nothing, Nothing, "246"))
        KeyBar.Items.Add(New ToolStripButton("ù", Nothing, Nothing, "249"))
        KeyBar.Items.Add(New ToolStripButton("û", Nothing, Nothing, "251"))
        KeyBar.Items.Add(New ToolStripButton("ü", Nothing, Nothing, "252"))
        KeyBar.Items.Add(New ToolStripButton("ç", Nothing, Nothing, "231"))
        KeyBar.Items.Add(New ToolStripButton("œ", Nothing, Nothing, "230"))
        KeyBar.Items.Add(New ToolStripButton("æ", Nothing, Nothing, "230"))
        KeyBar.Items.Add(New ToolStripButton("€", Nothing, Nothing, "128"))
        KeyBar.Items.Add(New ToolStripButton("大写", Nothing, Nothing, "btnCap"))
        KeyBar.Items.Add(New ToolStripSeparator())
        btn = New ToolStripButton("X", Nothing, Nothing, "btnClose")
        btn.ToolTipText = FrResource.GetText("Frkey.IntelInput3")
        KeyBar.Items.Add(btn)

        KeyBar.ResumeLayout()
        '确定初始位置
        Dim allscreens() As Screen = Screen.AllScreens
        If config.ScreenKey_Position.X > allscreens(allscreens.Length - 1).Bounds.Right Then
            config.ScreenKey_Position.X = allscreens(allscreens.Length - 1).Bounds.Right - Me.Width
        End If

        ' 16 is SWP_NOACTIVATE. The width adds 8 for the left grip panel,
        ' and the height is fixed at 24.
        SetWindowPos(Me.Handle.ToInt32, HWND_TOPMOST, config.ScreenKey_Position.X, config.ScreenKey_Position.Y, KeyBar.PreferredSize.Width + 8, 24, 16)
        PanelLeft.Size = New System.Drawing.Size(8, 24)
        PanelRight.Size = New System.Drawing.Size(KeyBar.PreferredSize.Width, 24)
        PanelRight.Left = 8
        PanelLeft.BackgroundImageLayout = ImageLayout.None
        PanelLeft.BackgroundImage = FrResource.GetImage("Frkey.Handler.png")
        PanelLeft.Cursor = Cursors.SizeAll

        PanelRight.Controls.Add(KeyBar)
        Me.Controls.Add(PanelLeft)
        Me.Controls.Add(PanelRight)

        Me.ResumeLayout()


        If config.ScreenKey_EnableShortCut Then
            MyHotkey = New SystemKeyHookClass(Me.Handle.ToInt32)
            MyHotkey.AddHotkey(Keys.Control Or Keys.D1, "Screenkey_ShortCutStr1")
            MyHotkey.AddHotkey(Keys.Control Or Keys.D2, "Screenkey_ShortCutStr2")
            MyHotkey.AddHotkey(Keys.Control Or Keys.D3, "Screenkey_ShortCutStr3")
            MyHotkey.AddHotkey(Keys.Control Or Keys.D4, "Screenkey_ShortCutStr4")
            MyHotkey.AddHotkey(config.ShortCut_IntelliInputOnOFF, "IntelliInputOnOFF")
        End If

        myNotifyIcon = New System.Windows.Forms.NotifyIcon()
        Me.Text = FrResource.GetText("Frkey.Title") & "法语助手 "
        myNotifyIcon.Text = Me.Text
        myNotifyIcon.Icon = FrResource.GetIcon("IntelliInput.ico")
        myContextMenu = New ContextMenuStrip()
        AddHandler myContextMenu.ItemClicked, AddressOf KeyBar_ItemClicked
        myContextMenu.SuspendLayout()
        myContextMenu.Items.Add(New System.Windows.Forms.ToolStripMenuItem("运行 法语助手 ", Nothing, Nothing, "btnRunPeldatia"))
        Dim mnu As New ToolStripMenuItem(FrResource.GetText("Frkey.StartIntel"), ico, Nothing, "btnIntel")
        mnu.Checked = config.ScreenKey_IntelliInput
        myContextMenu.Items.Add(mnu)
        myContextMenu.Items.Add(New System.Windows.Forms.ToolStripMenuItem(FrResource.GetText("Frkey.Exit"), Nothing, Nothing, "btnClose"))

        myContextMenu.ResumeLayout()
        myNotifyIcon.ContextMenuStrip = myContextMenu
        myNotifyIcon.Visible = True
    End Sub

    Private Sub PanelLeft_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PanelLeft.MouseDown
        Me.Opacity = 1
        ReleaseCapture()
        SendMessage(Me.Handle.ToInt32, &HA1, &H2, 0)
    End Sub
    Dim ForGroundWnd As Integer
    Private Sub PanelLeft_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles PanelLeft.MouseEnter, KeyBar.MouseEnter
        Me.ForGroundWnd = GetForegroundWindow()
        Me.Opacity = 1
        KeyBar.Focus()
    End Sub



    Private Sub PanelLeft_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles PanelLeft.MouseLeave, KeyBar.MouseLeave
        ' The bar fades to the options page's opacity when the pointer leaves and turns opaque on
        ' enter or drag.
        Me.Opacity = config.ScreenKey_Opacity
    End Sub
    Dim IsCapital As Boolean
    Private Sub KeyBar_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles KeyBar.ItemClicked
        Select Case e.ClickedItem.Name
            Case "btnClose"
                Me.Close()
            Case "btnIntel"
                If IsWin9x Then
                    MsgBox(FrResource.GetText("Frkey.IntelInput1"), MsgBoxStyle.Critical, "法语助手 ")
                Else
                    ChangeIntelliInputStatus()
                End If
            Case "btnCap"
                IsCapital = Not IsCapital
                CType(e.ClickedItem, System.Windows.Forms.ToolStripButton).Checked = IsCapital
            Case "btnRunPeldatia"
                ShellStart("Peldatia.exe")
            Case Else
                DoSend(e.ClickedItem.Text, e.ClickedItem.Name)
        End Select
        KeyBar.Focus()
    End Sub
    Private Sub FrmFrkey_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If CType(RegReadData_User("Software\Francophonie\Peldatia\Miscellaneous", "ConfigChanged", "False"), String) = "True" Then
            Dim tmpbool As Boolean = config.ScreenKey_IntelliInput
            Configuration.LoadConfiguration(config)
            config.ScreenKey_IntelliInput = tmpbool
            RegWriteData_User("Software\Francophonie\Peldatia\Miscellaneous", "ConfigChanged", "False")
        End If


        config.ScreenKey_Position = Me.Location
        Configuration.SaveConfiguration(config)
        myNotifyIcon.Dispose()
    End Sub
    Public Sub ChangeIntelliInputStatus()
        With config
            .ScreenKey_IntelliInput = Not .ScreenKey_IntelliInput
            Dim btn As ToolStripButton = CType(KeyBar.Items(0), ToolStripButton)
            btn.Checked = .ScreenKey_IntelliInput
            Dim mnu As ToolStripMenuItem = CType(myContextMenu.Items(1), ToolStripMenuItem)
            mnu.Checked = .ScreenKey_IntelliInput

            If myIntelliInput Is Nothing Then
                myIntelliInput = New frmIntelliInput
                myIntelliInput.InputType = config.Screenkey_InputType
            End If
            If .ScreenKey_IntelliInput Then
                myIntelliInput.HookKeyboard()
            Else
                myIntelliInput.UnhookKeyboard()
            End If
        End With
    End Sub

    ''' <summary>
    ''' The text goes in by replacing the clipboard contents and sending a paste to the window
    ''' recorded on mouse enter or hot key. Whatever the clipboard held before is lost.
    ''' </summary>
    Private Sub DoSend(ByVal CharToSend As String, ByVal AltCode As String)
        SetForegroundWindow(Me.ForGroundWnd)
        If IsCapital Then CharToSend = CharToSend.ToUpper
        Clipboard.SetDataObject(CharToSend)
        SendPasteKey()
    End Sub


    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        ' http://www.koders.com/csharp/fidC4D36B7D25871AF799EE7DCDDF37531F85A7B68B.aspx?s=form
        ' Winbase.h
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' 0x8000000 WS_EX_NOACTIVATE 
            cp.ExStyle = cp.ExStyle Or &H8000000
            Return cp
        End Get
    End Property
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const WM_HOTKEY As Integer = &H312
        If m.Msg = WM_HOTKEY Then
            ' A hot key is pressed where the user types, so that window takes the text.
            Me.ForGroundWnd = GetForegroundWindow()
            Select Case m.WParam.ToInt32
                Case MyHotkey.HotKeyList(0)
                    DoSend(config.Screenkey_ShortCutStr1, Nothing)
                Case MyHotkey.HotKeyList(1)
                    DoSend(config.Screenkey_ShortCutStr2, Nothing)
                Case MyHotkey.HotKeyList(2)
                    DoSend(config.Screenkey_ShortCutStr3, Nothing)
                Case MyHotkey.HotKeyList(3)
                    DoSend(config.Screenkey_ShortCutStr4, Nothing)
                Case MyHotkey.HotKeyList(4)
                    ChangeIntelliInputStatus()
            End Select
        End If
        MyBase.WndProc(m)
    End Sub
    Public Const HWND_TOPMOST As Integer = -1

End Class
