''' <summary>
''' Borderless, topmost toolbar form. The left strip shows a move cursor and the right-aligned
''' separator shows a width-resize cursor.
''' </summary>
Public Class Reciter
    Inherits System.Windows.Forms.Form
    Const CS_DROPSHADOW = &H20000
    Private WithEvents ScrollWord As ctrlScrollWord
    Dim ScrollContainer As ToolStripControlHost
    Dim Bar As ToolStrip
    Dim popMenu As ContextMenuStrip
    Dim config As New Configuration_Reciter
    Dim PanelRight, PanelLeft As Panel
    Sub New()
        ' Resources are initialized first because InitializeComponent calls CreateBar, which loads
        ' every image and text through FrResource.
        FrResource.Initialize()
        InitializeComponent()
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            If (System.Environment.OSVersion.Version > New Version(5, 1)) Then cp.ClassStyle = cp.ClassStyle Or CS_DROPSHADOW
            Return cp
        End Get
    End Property
   
    Private Sub SizeMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Me.Cursor = System.Windows.Forms.Cursors.SizeWE
    End Sub
    Private Sub SizeMouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        Me.Cursor = System.Windows.Forms.Cursors.Arrow
    End Sub
    Private Sub SizeMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Capture is released first so the pressed item no longer holds the mouse when the message
        ' is sent.
        ReleaseCapture()
        SendMessage(Me.Handle.ToInt32, 161, 11, 0)
    End Sub
    Private Sub CreateBar()
        ' Reading Me.Handle creates the window here, while InitializeComponent is still running,
        ' so the class name is stored before the rest of the bar is built.
        RegWriteData_User("Software\Francophonie\Peldatia\Miscellaneous", "ReviewForm", GetWindowClass(Me.Handle.ToInt32))
        ' Configuration is loaded before the scroll control is built and the form is placed, since
        ' both read it.
        Configuration_Reciter.LoadConfiguration(config)

        Bar = New ToolStrip 'Create the ToolBar
        Bar.SuspendLayout()
        popMenu = New ContextMenuStrip
        Bar.ContextMenuStrip = popMenu
        Bar.AutoSize = False
        Bar.BackgroundImage = FrResource.GetImage("rev_Toolbar.png")

        ' Menu and bar share one handler, so an item's Name must match a Case in
        ' ToolBar_ItemClick. Menu items reuse the bar's names to run the same action.
        AddHandler popMenu.ItemClicked, AddressOf ToolBar_ItemClick
        AddHandler Bar.ItemClicked, AddressOf ToolBar_ItemClick
        AddHandler Bar.SizeChanged, AddressOf BarSizeChanged
        AddHandler Bar.MouseEnter, AddressOf BarMouseEnter
        Bar.GripStyle = ToolStripGripStyle.Hidden

        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("Reciter.btnPre"), Nothing, Nothing, "btnBackward"))
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("Reciter.btnNext"), Nothing, Nothing, "btnForward"))
        popMenu.Items.Add(New ToolStripSeparator)
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("Reciter.btnAddStudy"), Nothing, Nothing, "btnAddWordList"))
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("Reciter.btnView"), Nothing, Nothing, "btnRunPeldatia"))
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("FrmMain.btnKeyToolBar"), Nothing, Nothing, "btnRunScreenKey"))
        popMenu.Items.Add(New ToolStripSeparator)
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("btnSet"), Nothing, Nothing, "btnSetting"))
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("FrmMain.btnAbout"), Nothing, Nothing, "btnAbout"))
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("Reciter.btnExit"), Nothing, Nothing, "btnClose"))

        Dim Button As New ToolStripButton(Nothing, Nothing, Nothing, "btnSetting")
        With Button
            .Image = FrResource.GetImage("rev_Setting.png")
            .ToolTipText = FrResource.GetText("btnSet")
        End With
        Bar.Items.Add(Button)

        Button = New ToolStripButton(Nothing, Nothing, Nothing, "btnAddWordList")
        With Button
            .Image = FrResource.GetImage("rev_AddWordList.png")
            .ToolTipText = FrResource.GetText("Reciter.btnAddStudy")
        End With
        Bar.Items.Add(Button)

        Button = New ToolStripButton(Nothing, Nothing, Nothing, "btnBackward")
        With Button
            .Image = FrResource.GetImage("rev_backward.png")
            .ToolTipText = FrResource.GetText("Reciter.btnPre")
        End With
        Bar.Items.Add(Button)

        Button = New ToolStripButton(Nothing, Nothing, Nothing, "btnForward")
        With Button
            .Image = FrResource.GetImage("rev_forward.png")
            .ToolTipText = FrResource.GetText("Reciter.btnNext")
        End With
        Bar.Items.Add(Button)

        Button = New ToolStripButton(Nothing, Nothing, Nothing, "btnPause")
        With Button
            .Image = FrResource.GetImage("player_pause16.png")
            .ToolTipText = FrResource.GetText("Parler.btnPause")
        End With
        Bar.Items.Add(Button)

        Bar.Items.Add(New ToolStripSeparator)

        ScrollWord = New ctrlScrollWord(config)
        ScrollContainer = New ToolStripControlHost(ScrollWord)
        ScrollContainer.AutoSize = False
        Bar.Items.Add(ScrollContainer)

        'Add resize Line here
        Dim SizeSeparator As New ToolStripSeparator
        SizeSeparator.ToolTipText = FrResource.GetText("Reciter.btnResize")
        SizeSeparator.Alignment = ToolStripItemAlignment.Right
        AddHandler SizeSeparator.MouseEnter, AddressOf SizeMouseEnter
        AddHandler SizeSeparator.MouseLeave, AddressOf SizeMouseLeave
        AddHandler SizeSeparator.MouseDown, AddressOf SizeMouseDown
        Bar.Items.Add(SizeSeparator)
        Bar.Items.Add(New ToolStripSeparator)
        
        Button = New ToolStripButton("X", Nothing, Nothing, "btnClose")
        With Button
            .Alignment = ToolStripItemAlignment.Right
            .ToolTipText = FrResource.GetText("Reciter.btnExit")
        End With
        Bar.Items.Add(Button)

        PanelLeft = New System.Windows.Forms.Panel
        PanelRight = New System.Windows.Forms.Panel
        AddHandler PanelRight.MouseEnter, AddressOf Panel_MouseEnter
        AddHandler PanelLeft.MouseDown, AddressOf Panel_MouseDown
        PanelLeft.Cursor = System.Windows.Forms.Cursors.SizeAll
        PanelLeft.Size = New Drawing.Size(8, 24)
        PanelLeft.BackgroundImageLayout = Windows.Forms.ImageLayout.None
        PanelLeft.BackgroundImage = FrResource.GetImage("Frkey.Handler.png")
        PanelRight.Location = New System.Drawing.Point(9, 0)
        PanelRight.Controls.Add(Bar)
        PanelLeft.Dock = DockStyle.Left
        PanelRight.Dock = DockStyle.Fill
        ' The Fill panel is added before the left panel so docking lays out PanelLeft first and
        ' PanelRight takes the remaining width.
        Me.Controls.Add(PanelRight)
        Me.Controls.Add(PanelLeft)
        ' MinimumSize, set after CreateBar returns, raises this width to at least 400.
        Me.Size = New Drawing.Size(Bar.PreferredSize.Width + 38, 24)

        Me.Location = config.Rev_Location

        Bar.ResumeLayout()
    End Sub
    Private Sub Panel_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Me.Opacity = 1

        Bar.Focus()
    End Sub
    Private Sub Panel_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ReleaseCapture()
        SendMessage(Me.Handle.ToInt32, 161, 2, 0)
    End Sub
    Private Sub PanelSize_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ReleaseCapture()
        SendMessage(Me.Handle.ToInt32, 161, 11, 0)
    End Sub
    Private Sub Reciter_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyClass.Closing
        config.Rev_LastViewedline = ScrollWord.currentLine
        ' Location is saved here and read back in CreateBar on the next start.
        config.Rev_Location = Me.Location
        config.Rev_Width = Me.Width
        Configuration_Reciter.SaveConfiguration(config)
    End Sub
    Private Sub Display_Config_Window()
        Dim cfgwin As New Recite_Setting
        With cfgwin
            .lbInfo.Text = config.Rev_CurrentDicInfo
            .cbSortType.SelectedIndex = config.Rev_SortType
            .cbBeginWord.Text = config.Rev_BeginLine
            .cbEndWord.Text = config.Rev_EndLine
            .cbFile.Text = config.Rev_CurrentDicName
            If config.Rev_ScrollMethod = 0 Then .Radio1.Checked = True Else .Radio2.Checked = True
            .cbSpeech.Checked = config.Rev_ReadWord
            .TrackBarSpeed.Value = config.Rev_ScrollSpeed

            ' Cancelling leaves config untouched and skips the refresh.
            If Not .ShowDialog = DialogResult.OK Then Return
            ' The dictionary is switched only when an entry was picked from the list. Otherwise
            ' the current one is kept.
            If Not (.cbFile.SelectedIndex = -1 OrElse .cbFile.Text = "") Then
                config.Rev_CurrentDicType = .cbFile.SelectedIndex
                config.Rev_CurrentDicInfo = .lbInfo.Text
                config.Rev_CurrentDicName = .cbFile.Text
            End If
            ' A changed range resets the last viewed line to its start, so scrolling restarts at
            ' the new begin word.
            If (Not (config.Rev_BeginLine = CStr(.cbBeginWord.SelectedItem))) OrElse Not (config.Rev_EndLine = CStr(.cbEndWord.SelectedItem)) Then
                config.Rev_BeginLine = .cbBeginWord.Text
                config.Rev_EndLine = .cbEndWord.Text
                config.Rev_LastViewedline = config.Rev_BeginLine
            End If
            config.Rev_SortType = .cbSortType.SelectedIndex
            If .Radio1.Checked Then config.Rev_ScrollMethod = 0 Else config.Rev_ScrollMethod = 1
            config.Rev_ScrollSpeed = .TrackBarSpeed.Value
            config.Rev_ReadWord = .cbSpeech.Checked
            ' A higher speed gives a shorter interval: speed 150 gives 50.
            ScrollWord.ScrollTimer.Interval = 200 - config.Rev_ScrollSpeed
            ScrollWord.RefreshDic()
        End With
    End Sub
    Private Sub ToolBar_ItemClick(ByVal sender As Object, ByVal e As ToolStripItemClickedEventArgs)
        Dim btn As ToolStripItem = e.ClickedItem
        Select Case btn.Name
            Case "btnBackward"
                ScrollWord.goBackWard()
            Case "btnForward"
                ScrollWord.goForward()
            Case "btnPause"
                ' The cast holds only because btnPause exists on the bar alone. The popup menu has
                ' no item of that name.
                Dim tsb As ToolStripButton = CType(btn, ToolStripButton)
                ' Checked means paused. The state is flipped before it is read.
                tsb.Checked = Not tsb.Checked
                If tsb.Checked Then
                    ScrollWord.SuspendScroll(False)
                Else
                    ScrollWord.ResumeScroll(False)
                End If
            Case "btnClose"
                Me.Close()
            Case "btnSetting"
                Display_Config_Window()
            Case "btnAbout"
                ' A form shown with ShowDialog is only hidden on close, not disposed, so it is
                ' disposed here.
                Dim About As New frmAbout("") : About.ShowDialog() : About.Dispose()
            Case "btnRunPeldatia"
                SearchInPeldatia(ScrollWord.currentWord)
            Case "btnRunScreenKey"
                ShellStart("Peldatia.FrKey.exe")
            Case "btnAddWordList"
                RegWriteData_User("Software\Francophonie\Peldatia\Miscellaneous", "WordList_RevAdded", "1")
                Try
                    ' The file is opened for appending, so each click adds one "word@explanation"
                    ' line to its end.
                    Dim revWriter As New System.IO.StreamWriter(FrDataBase.FrDBConstants.myUserAppDataPath & "\RevWLTmp.dic", True)
                    revWriter.WriteLine(ScrollWord.currentWord & "@" & ScrollWord.currentExp)
                    revWriter.Close()
                Finally
                End Try

        End Select
    End Sub
    Private Sub BarSizeChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The scroll host is not auto-sized, so it gets the form width minus 170 for the other
        ' items. A 400 wide form gives 230.
        ScrollContainer.Width = Me.Width - 170
        Bar.PerformLayout()
    End Sub
    Private Sub BarMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Bar.Focus()
    End Sub
End Class
