' Builds the main window of a text reader that speaks the text in one of two text boxes,
' highlights each word as it is spoken, and translates the content box into a second box. The
' constructor loads resources, the speech engine and the saved configuration, then runs a usage
' counter check before the window appears. CreateBar builds the menu, toolbar and context menu,
' and routes every item's click to Bar_ItemClick, which dispatches on the item's Name. Speech
' events (AudioStart, AudioStop, WordPosChanged) and translation results (GotExplainAsync) drive
' button states and the status bar. currentTextbox holds the box being spoken, and Main_Closing
' writes the window and speech settings back to config.
Imports Peldatia.Speech
Imports Peldatia
Imports Peldatia.FrDataBase

Public Class FormSpeechMain

    ''' <summary>
    ''' True only while the constructor runs, so that selection changes on comboSpeech raised during
    ''' setup do not stop speech or switch the voice.
    ''' </summary>
    Dim Loading As Boolean = False

    Public Sub New()
        MyBase.New()

        ' FrResource must be initialized before any GetText call, and myTTS and config must exist
        ' before InitializeComponent. Fonts are applied after it because the text boxes exist only
        ' then.
        Loading = True

        Call FrResource.Initialize()
        'Init any TTS modes
        myTTS = New SpeechClass
        AddHandler myTTS.OnAudioStart, New SpeechClass.OnAudioStartEventHandler(AddressOf AudioStart)
        AddHandler myTTS.OnAudioStop, New SpeechClass.OnAudioStopEventHandler(AddressOf AudioStop)
        AddHandler myTTS.OnWordPosChanged, New SpeechClass.OnWordPosChangedEventHandler(AddressOf WordPosChanged)
        Call Configuration_Reciter.LoadConfiguration(config)

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.tbContent.Font = config.Parler_Font
        Me.tbTrans.Font = config.Parler_Font

        'Time limits
        Dim LeftTimes As Integer = Math.Max(0, CInt(SystemCtrl.RegReadData_User("Software\Francophonie\Peldatia\Customer Info", "TimesLeft3", "51")) - 1)
        If LeftTimes < 30 Then
            SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "TimesLeft3", LeftTimes)
            Dim FrmR As New frmREG
            FrmR.ShowDialog()
        End If
        If LeftTimes < 1 Then
            End
        End If
        Loading = False
    End Sub

    ''' <summary>
    ''' 实现小键盘快捷键响应
    ''' 1.ctrl＋enter翻译
    ''' 2.ctrl＋P朗读
    ''' </summary>
    Private Sub FormSpeechMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' KeyData combines the modifier flag with the key code, so each case matches only that
        ' exact chord.
        Select Case e.KeyData
            Case Keys.Control + Keys.Enter
                Call StartTranslation(tbContent.Text)
            Case Keys.Control + Keys.P
                Call btnSpeak.PerformClick()
            Case (Keys.Control + Keys.V)
                ' When focus is elsewhere, Ctrl+V replaces the whole content box with the
                ' clipboard text and puts the caret at the end, instead of inserting at the
                ' selection.
                If Not (tbContent.Focused) Then
                    tbContent.Focus()
                    tbContent.Text = Clipboard.GetText()
                    tbContent.SelectionStart = tbContent.TextLength
                End If
        End Select
    End Sub

    Private Sub FormSpeechMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        currentTextbox = tbContent
        ' A bound with X and Y both at or below zero is treated as never saved, so the window is
        ' centred at a default size. Otherwise the saved bounds are restored.
        If config.Parler_Bound.X <= 0 AndAlso config.Parler_Bound.Y <= 0 Then
            StartPosition = FormStartPosition.CenterScreen
            Me.ClientSize = New Size(740, 530)
            Me.SplitContainer1.Size = New Size(640, 375)
        Else
            Dim screens() As Screen = Screen.AllScreens
            ' This only checks the right edge against the last screen in AllScreens. For example,
            ' with Right=1920, Width=800 and X=1200, the right edge 2000 exceeds 1910, so X
            ' becomes 1120.
            If (config.Parler_Bound.X + config.Parler_Bound.Width > screens(screens.Length - 1).Bounds.Right - 10) Then
                config.Parler_Bound.X = screens(screens.Length - 1).Bounds.Right - config.Parler_Bound.Width
            End If
            Me.Bounds = config.Parler_Bound
            SplitContainer1.SplitterDistance = config.Parler_SplitterDistance
        End If
    End Sub

    Friend WithEvents comboSpeech As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents comboLanguage As System.Windows.Forms.ToolStripComboBox
    ''' <summary>
    ''' These buttons have no WithEvents because their clicks are wired through CreateNewBtn to
    ''' Bar_ItemClick. btnPause and btnStop are created disabled and are enabled by AudioStart.
    ''' </summary>
    Friend btnPause As System.Windows.Forms.ToolStripButton
    Friend btnSpeak As System.Windows.Forms.ToolStripButton
    Friend btnStop As System.Windows.Forms.ToolStripButton
    Friend WithEvents trackSpeed As System.Windows.Forms.TrackBar
    Friend WithEvents trackVol As System.Windows.Forms.TrackBar

    'Reader handler
    Private myTTS As SpeechClass
    'Reciter handler
    Dim TTSList As ArrayList

    Dim config As Configuration_Reciter
    ''' <summary>
    ''' The box whose text is spoken and highlighted. It is set to tbContent on Load and changes
    ''' only through the focus handlers and DetectCurrentTextBox.
    ''' </summary>
    Dim currentTextbox As TextBox
    Private Sub CreateBar()
        Dim bar As New MenuStrip
        Me.MainMenuStrip = bar

        'ToolBar部分
        Dim tStrip As New ToolStrip
        'CM
        Dim cStrip As New ContextMenuStrip
        ' These are process-wide ToolStripManager settings, so they affect every strip in the
        ' application, not just this form.
        ToolStripManager.RenderMode = ToolStripManagerRenderMode.Professional
        ToolStripManager.VisualStylesEnabled = False
        'StatusBar
        StatusBar1.Text = FrResource.GetText("Parler.Status")

        '朗读
        btnSpeak = DirectCast(CreateNewBtn("btnSpeak", FrResource.GetText("Parler.btnSpeak"), "快捷键 Ctrl + P", "player_play.png", False, True), ToolStripButton)
        tStrip.Items.Add(btnSpeak)
        '暂停
        btnPause = DirectCast(CreateNewBtn("btnPause", FrResource.GetText("Parler.btnPause"), Nothing, "player_pause.png", False, False), ToolStripButton)
        tStrip.Items.Add(btnPause)
        '停止
        btnStop = DirectCast(CreateNewBtn("btnStop", FrResource.GetText("Parler.btnStop"), Nothing, "player_stop.png", False, False), ToolStripButton)
        tStrip.Items.Add(btnStop)
        '演讲速度
        tStrip.Items.Add(New ToolStripSeparator)
        tStrip.Items.Add(New ToolStripLabel(FrResource.GetText("Config.Speech.Speed")))
        ' Because trackSpeed is WithEvents, assigning it hooks trackSpeed_ValueChanged, and
        ' setting Value from config fires it when the value differs from 0. That pushes the saved
        ' rate into the engine. A saved 0 fires nothing and leaves the engine's rate unchanged.
        trackSpeed = New TrackBar
        trackSpeed.AutoSize = False
        trackSpeed.Height = 16
        trackSpeed.Maximum = 10
        trackSpeed.Minimum = -10
        trackSpeed.Size = New Size(80, 16)
        trackSpeed.Value = config.Parler_Speed
        tStrip.Items.Add(New ToolStripControlHost(Me.trackSpeed))
        '音量
        tStrip.Items.Add(New ToolStripLabel(FrResource.GetText("Config.Speech.lbVolume")))
        trackVol = New TrackBar
        trackVol.AutoSize = False
        trackVol.Height = 16
        trackVol.Maximum = 0
        ' The range is -80..0. trackVol_ValueChanged adds 100, giving engine volumes 20..100.
        trackVol.Minimum = -80
        trackVol.Size = New Size(80, 16)
        trackVol.Value = config.Parler_Vol
        tStrip.Items.Add(New ToolStripControlHost(Me.trackVol))

        ' comboBoxSpeech
        ' 
        Me.comboSpeech = New System.Windows.Forms.ToolStripComboBox("cbSpeechEng")
        Me.comboSpeech.Size = New System.Drawing.Size(150, 25)
        Me.comboSpeech.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        tStrip.Items.Add(Me.comboSpeech)
        '保存MP3
        tStrip.Items.Add(New ToolStripSeparator)
        tStrip.Items.Add(CreateNewBtn("btnSaveMp3", FrResource.GetText("Parler.btnSaveMp3"), Nothing, "savemp3.png", True, True))

        'Init SpeechList
        TTSList = New ArrayList
        ' Ite is the voice's position in the enumeration. Since comboSpeech is filled in the same
        ' order, a combo index equals both the TTSList position and the stored Ite.
        Dim Ite As Integer = 0
        Dim tokens As ISpeechObjectTokens
        Try
            tokens = Me.myTTS.TTS.GetVoices("", "")
            ' In VB an empty string also equals Nothing, so an empty saved ID falls back to the
            ' default token path as well.
            If config.Parler_TTSModeID = Nothing Then config.Parler_TTSModeID = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\Voices\Tokens\FRTTS"
            For Each i As SpObjectToken In tokens
                ' EndsWith lets the saved ID be either the full token path or a trailing part of
                ' it. If several tokens match, the last one enumerated becomes the active voice.
                If i.Id.EndsWith(config.Parler_TTSModeID) Then
                    myTTS.TTS.Voice = i
                End If
                If i.Id = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\Voices\Tokens\FRTTS" Then
                    TTSList.Add(New TTSListItem(FrResource.GetText("Config.Speech.DefaultEngine"), i.Id, Ite))
                Else
                    TTSList.Add(New TTSListItem(i.GetDescription, i.Id, Ite))
                End If
                Ite += 1
            Next

        Catch ex As Exception
        End Try
        If TTSList.Count = 0 Then
            MsgBox(FrResource.GetText("Config.Speech.InitError"), MsgBoxStyle.Exclamation, Me.Text)
        Else
            For k As Integer = 0 To TTSList.Count - 1
                comboSpeech.Items.Add(DirectCast(TTSList(k), TTSListItem).ModeName)

                ' Setting SelectedIndex here raises SelectedIndexChanged, which the Loading flag
                ' is meant to absorb.
                If DirectCast(TTSList(k), TTSListItem).ModeId.EndsWith(config.Parler_TTSModeID) Then
                    comboSpeech.SelectedIndex = k
                End If
            Next
        End If

        'Menus
        Dim mItem As ToolStripMenuItem
        '文件菜单
        mItem = New ToolStripMenuItem(FrResource.GetText("Parler.mnuFile"))
        '打开
        mItem.DropDownItems.Add(CreateNewBtn("btnOpen", FrResource.GetText("Parler.btnOpen"), Nothing, Nothing, True, True))

        '保存mp3
        mItem.DropDownItems.Add(CreateNewBtn("btnSaveMp3", FrResource.GetText("Parler.btnSaveMp3"), Nothing, Nothing, True, True))

        '字体
        mItem.DropDownItems.Add(New ToolStripSeparator)
        mItem.DropDownItems.Add(CreateNewBtn("btnFont", FrResource.GetText("Parler.btnFont"), Nothing, Nothing, True, True))
        '退出
        mItem.DropDownItems.Add(CreateNewBtn("bExit", FrResource.GetText("Parler.btnExit"), Nothing, Nothing, True, True))
        bar.Items.Add(mItem)
        '帮助菜单
        mItem = New ToolStripMenuItem(FrResource.GetText("Parler.mnuHelp"))
        mItem.DropDownItems.Add(CreateNewBtn("btnHelp", FrResource.GetText("FrmMain.btnShowHelp"), Nothing, Nothing, True, True))
        mItem.DropDownItems.Add(CreateNewBtn("btnAbout", FrResource.GetText("FrmMain.btnAbout"), Nothing, Nothing, True, True))
        bar.Items.Add(mItem)

        'CM
        '剪切
        cStrip.Items.Add(CreateNewBtn("btnCut", FrResource.GetText("Parler.btnCut"), Nothing, Nothing, True, True))
        cStrip.Items.Add(CreateNewBtn("btnCopy", FrResource.GetText("FrmMain.btnCopy"), Nothing, "btnCopy.png", True, True))
        cStrip.Items.Add(CreateNewBtn("btnPaste", FrResource.GetText("Parler.btnPaste"), Nothing, Nothing, True, True))
        cStrip.Items.Add(New ToolStripSeparator)
        ' This reuses the toolbar's "btnSpeak" name, so it runs the same Bar_ItemClick branch. The
        ' duplicate btnSaveMp3 and btnFont items share behaviour in the same way.
        cStrip.Items.Add(CreateNewBtn("btnSpeak", FrResource.GetText("FrmMain.btnSpeakSelect"), Nothing, "btnToolSpeak.png", True, True))
        cStrip.Items.Add(CreateNewBtn("btnTransSel", FrResource.GetText("Parler.BtnTransSel"), Nothing, Nothing, True, True))
        cStrip.Items.Add(CreateNewBtn("btnFont", FrResource.GetText("FrmMain.btnFont"), Nothing, Nothing, True, True))

        '翻译Translation
        Dim tbTransStrip As New ToolStrip
        tbTransStrip.Items.Add(New ToolStripLabel(FrResource.GetText("Parler.Trans")))
        ' The order of these five items must match Translation.TranslateLanguages, because
        ' StartTranslation casts the selected index straight to that enum.
        comboLanguage = New System.Windows.Forms.ToolStripComboBox("cbLanguage")
        comboLanguage.Size = New System.Drawing.Size(160, 25)
        comboLanguage.Items.Add(FrResource.GetText("Parler.Trans1"))
        comboLanguage.Items.Add(FrResource.GetText("Parler.Trans2"))
        comboLanguage.Items.Add(FrResource.GetText("Parler.Trans3"))
        comboLanguage.Items.Add(FrResource.GetText("Parler.Trans4"))
        comboLanguage.Items.Add(FrResource.GetText("Parler.Trans5"))
        comboLanguage.SelectedIndex = config.Parler_TransSelectedIdx
        comboLanguage.DropDownStyle = ComboBoxStyle.DropDownList
        tbTransStrip.Items.Add(comboLanguage)
        tbTransStrip.Items.Add(New ToolStripSeparator)
        tbTransStrip.Items.Add(CreateNewBtn("btnTrans", FrResource.GetText("Parler.BtnTrans"), "快捷键 Ctrl + Enter", "translate.png", True, True))


        '返回
        Me.tbContent.ContextMenuStrip = cStrip
        ' Mono's TextBox shows its own edit menu instead of the strip until its ContextMenu is cleared.
        Me.tbContent.ContextMenu = Nothing

        Me.Controls.Add(tStrip)
        Me.SplitContainer1.Panel2.Controls.Add(Me.tbTrans)
        Me.SplitContainer1.Panel2.Controls.Add(tbTransStrip)
        Me.Controls.Add(bar)
    End Sub

    ''' <summary>
    ''' Both menu items and buttons get Bar_ItemClick as their click handler, so the name passed in
    ''' is what selects the action. An empty tooltip counts as Nothing and is skipped. A missing
    ''' icon name leaves the item text-only, and ImageScaling None keeps icons at their native size.
    ''' </summary>
    Private Function CreateNewBtn(ByVal name As String, ByVal text As String, ByVal tooltip As String, ByVal IconResName As String, Optional ByVal IsMenuItem As Boolean = False, Optional ByVal enabled As Boolean = True) As ToolStripItem
        Dim btn As ToolStripItem
        If IsMenuItem Then
            btn = New ToolStripMenuItem(text, Nothing, AddressOf Bar_ItemClick)
        Else
            btn = New ToolStripButton(text, Nothing, AddressOf Bar_ItemClick)
        End If
        btn.Name = name
        If tooltip <> Nothing Then
            btn.ToolTipText = tooltip
        End If
        If IconResName IsNot Nothing Then
            btn.Image = FrResource.GetImage(IconResName)
            btn.ImageScaling = ToolStripItemImageScaling.None
        End If
        If enabled = False Then
            btn.Enabled = False
        End If
        Return btn
    End Function

    ''' <summary>
    ''' Falls back to tbContent when tbTrans is empty or starts with a character CheckCharType rates
    ''' WESTEN_CHAR. Otherwise the current box is kept.
    ''' </summary>
    Private Sub DetectCurrentTextBox()
        Dim Selstr As String = tbTrans.Text.Trim
        ' OrElse ensures Chars(0) is read only when the trimmed text is non-empty.
        If Selstr = "" OrElse Peldatia.SystemCtrl.CheckCharType(Selstr.Chars(0)) = DBEnums.CHAR_TYPE.WESTEN_CHAR Then
            currentTextbox = tbContent
        End If
        '其它目前没实现，忽略
    End Sub

    Private Sub Bar_ItemClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim b As ToolStripItem = DirectCast(sender, ToolStripItem)
        Select Case b.Name
            Case "btnSpeak"
                Call DetectCurrentTextBox()
                ' WordPosChanged later selects ranges inside currentTextbox, so the text spoken
                ' and the box highlighted must be the same box.
                Call myTTS.Speak(currentTextbox.Text)

            Case "btnPause"
                ' The button acts as a toggle. AudioStop clears Checked again when speech ends.
                btnPause.Checked = Not btnPause.Checked
                If btnPause.Checked Then
                    Call myTTS.PauseSpeak()
                Else
                    Call myTTS.ResumeSpeak()
                End If
            Case "btnStop"
                Call myTTS.StopSpeak()
                '保存MP3,暂时只支持干英文
            Case "btnSaveMp3"
                Call DetectCurrentTextBox()
                If currentTextbox.Text.Trim = "" Then
                    MsgBox(FrResource.GetText("Parler.ConvertErr"), MsgBoxStyle.Exclamation, Me.Text)
                    Exit Sub
                End If
                Dim sfd As New SaveFileDialog
                sfd.RestoreDirectory = True
                sfd.Filter = "Mp3文件 (*.mp3)|*.mp3|所有文件 (*.*)|*.*"
                If sfd.ShowDialog = Windows.Forms.DialogResult.OK Then
                    'Stop Audio
                    Call myTTS.StopSpeak()
                    Dim Converter As New FrmConverting(myTTS, sfd.FileName, currentTextbox.Text)
                    Converter.ShowDialog()
                    Converter.Dispose()
                End If

            Case "btnOpen"
                Dim fd As New OpenFileDialog()
                fd.Filter = "文本文件 (*.txt)|*.txt|所有文件 (*.*)|*.*"
                fd.RestoreDirectory = True
                If fd.ShowDialog = Windows.Forms.DialogResult.OK Then
                    Try
                        ' FileShare.ReadWrite allows reading a file that another program still has
                        ' open for writing. Closing the reader also closes the FileStream it
                        ' wraps.
                        Dim SR As New System.IO.StreamReader(New System.IO.FileStream(fd.FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))

                        tbContent.Text = SR.ReadToEnd()
                        SR.Close()
                    Catch ex As Exception
                        MsgBox(FrResource.GetText("Parler.OpenFail"), MsgBoxStyle.Critical)
                    End Try
                End If
            Case "btnAbout"
                Dim aboutForm As New frmAbout("")
                aboutForm.ShowDialog()
                aboutForm.Dispose()
            Case "btnHelp"
                SystemCtrl.ShowHelp()
            Case "bExit"
                Me.Close()

            Case "btnCopy"
                ' Copy, cut and paste always act on tbContent, whichever box is current.
                If tbContent.SelectedText <> "" Then
                    Clipboard.SetDataObject(tbContent.SelectedText)
                End If

            Case "btnCut"
                If tbContent.SelectedText <> "" Then
                    Clipboard.SetDataObject(tbContent.SelectedText)
                    tbContent.SelectedText = ""
                End If

            Case "btnPaste"
                Dim ts As IDataObject = Clipboard.GetDataObject
                If (ts.GetDataPresent(DataFormats.UnicodeText)) Then
                    tbContent.SelectedText = CStr(ts.GetData(DataFormats.UnicodeText))
                Else
                    MsgBox(FrResource.GetText("Parler.PasteFail"), MsgBoxStyle.Exclamation, Me.Text)
                End If
            Case "btnTrans"
                Call StartTranslation(tbContent.Text)
            Case "btnTransSel"
                '如果有选中部分，就翻译选中的部分，如果没有选中，就翻译所有
                Dim t As String = tbContent.SelectedText
                ' An empty selection equals Nothing, so with no selection the whole content is
                ' translated.
                If t = Nothing Then t = tbContent.Text
                Call StartTranslation(t)
            Case "btnFont"
                Dim fd As New FontDialog
                If fd.ShowDialog = Windows.Forms.DialogResult.OK Then
                    Me.tbContent.Font = fd.Font
                    Me.tbTrans.Font = fd.Font
                    config.Parler_Font = fd.Font
                    fd.Dispose()
                End If
        End Select

        SystemCtrl.RegWriteData_User("SOFTWARE\Microsoft\Speech\Voices\Tokens\FRTTS", "Frequency", "11")
        SystemCtrl.RegReadData_Machine("SOFTWARE\Microsoft\Speech\Voices\Tokens\FRTTS", "Frequency", "ab")
    End Sub

    Private myTrans As Translation
    Private Sub StartTranslation(ByVal t As String)
        ' Empty input also matches here and shows a message instead of starting a request.
        If t = Nothing Then
            tbTrans.Text = FrResource.GetText("Parler.TransNull")
            Exit Sub
        End If
        ' The translator is created on first use and its handler is attached only once, so later
        ' calls do not add duplicate handlers.
        If myTrans Is Nothing Then
            myTrans = New Translation
            AddHandler myTrans.OnGotExplainAsync, New Translation.OnGotExplainAsyncEventHandler(AddressOf GotExplainAsync)
        End If
        Call myTrans.StartTranslate(t, CType(comboLanguage.SelectedIndex, Translation.TranslateLanguages))
        ' The busy cursor and status stay until GotExplainUpdate restores them.
        Me.Cursor = Cursors.AppStarting
        StatusBar1.Text = FrResource.GetText("Parler.Status2")
    End Sub

    Private Sub GotExplainAsync(ByVal exp As OnlineDicData)
        ' BeginInvoke runs the update on tbTrans's thread whichever thread raises the event. The
        ' result travels in the sender slot of an EventHandler.
        Call tbTrans.BeginInvoke(New EventHandler(AddressOf GotExplainUpdate), exp, EventArgs.Empty)
    End Sub

    Private Sub GotExplainUpdate(ByVal o As Object, ByVal e As EventArgs)
        Dim exp As OnlineDicData = CType(o, OnlineDicData)
        tbTrans.Text = exp.Explain
        tbTrans.Focus()
        ' Setting Text resets SelectionStart to 0, so this selects the whole translation.
        tbTrans.SelectionLength = tbTrans.TextLength
        Me.Cursor = Cursors.Default
        ' A fixed note is appended after the normal status text.
        StatusBar1.Text = FrResource.GetText("Parler.Status") + "（该解释未经过人工核对，仅供参考）"
    End Sub

    Private Sub AudioStart()
        btnSpeak.Enabled = False
        btnStop.Enabled = True
        btnPause.Enabled = True
        StatusBar1.Text = FrResource.GetText("Parler.Status1")
    End Sub

    Private Sub AudioStop()
        ' Clears the suspended flag and unchecks btnPause so that the next Speak starts from an
        ' unpaused state. Removing the selection drops the last word highlight.
        myTTS.AudioSuspended = False
        btnSpeak.Enabled = True
        btnStop.Enabled = False
        btnPause.Enabled = False
        btnPause.Checked = False
        currentTextbox.SelectionLength = 0

        StatusBar1.Text = FrResource.GetText("Parler.Status")
    End Sub

    Private Sub WordPosChanged(ByVal CharacterPosition As Integer, ByVal Length As Integer)
        ' The position and length are offsets into the text passed to Speak, which is
        ' currentTextbox.Text, so they index that box directly.
        currentTextbox.SelectionStart = CharacterPosition
        currentTextbox.SelectionLength = Length
    End Sub

    Private Sub trackSpeed_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles trackSpeed.ValueChanged
        ' The track range -10..10 is passed through unchanged as the engine rate.
        myTTS.TTS.Rate = trackSpeed.Value
    End Sub

    Private Sub comboSpeech_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles comboSpeech.SelectedIndexChanged
        If Loading Then Exit Sub
        ' Speech is stopped before switching voices. The combo index is passed as the voice index,
        ' which relies on the shared enumeration order.
        myTTS.StopSpeak()
        myTTS.SelectVoiceByIdx(comboSpeech.SelectedIndex)
    End Sub

    Private Sub tbContent_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbContent.GotFocus
        SystemCtrl.FixIME(Me.Handle.ToInt32)
        ' The current box follows focus only when the engine is idle, so clicking the other box
        ' mid-speech does not move the highlighting away from the box being read.
        If myTTS.TTS.Status.RunningState = SpeechRunState.SRSEDone Then
            currentTextbox = tbContent
        End If
    End Sub

    Private Sub Main_Closing() Handles MyBase.Closing
        config.Parler_TransSelectedIdx = Me.comboLanguage.SelectedIndex
        config.Parler_Speed = Me.trackSpeed.Value
        config.Parler_Vol = Me.trackVol.Value
        config.Parler_Bound = Me.Bounds
        config.Parler_SplitterDistance = Me.SplitContainer1.SplitterDistance
        ' Uses And, so both tests run. TTSList is indexed by the combo index, which is valid
        ' because both lists were built in the same order.
        If Not (Me.comboSpeech.Items.Count = 0) And Not (Me.comboSpeech.SelectedIndex = -1) Then
            config.Parler_TTSModeID = DirectCast(TTSList(Me.comboSpeech.SelectedIndex), TTSListItem).ModeId
        End If
        Call Configuration_Reciter.SaveConfiguration(config)
    End Sub

    Private Sub trackVol_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles trackVol.ValueChanged
        ' For example, a track value of -30 gives an engine volume of 70.
        Me.myTTS.TTS.Volume = Me.trackVol.Value + 100
    End Sub

    'Popup
    Private Sub tbContent_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tbContent.MouseDown
        ' A right-click on the unfocused box selects everything, so that context-menu actions
        ' apply to the whole text.
        If Not (Me.tbContent.Focused) AndAlso e.Button = System.Windows.Forms.MouseButtons.Right Then
            Me.tbContent.SelectAll()
        End If
    End Sub

    Private Sub tbTrans_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbTrans.GotFocus
        If myTTS.TTS.Status.RunningState = SpeechRunState.SRSEDone Then
            currentTextbox = tbTrans
        End If
    End Sub

    ''' <summary>
    ''' One handler serves both boxes, and the cast to the sender gives Ctrl+A to whichever box
    ''' raised the event.
    ''' </summary>
    Private Sub tbTrans_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tbContent.KeyUp, tbTrans.KeyUp
        If e.Modifiers = Keys.Control AndAlso e.KeyCode = Keys.A Then
            CType(sender, TextBox).SelectAll()
        End If
    End Sub

End Class
