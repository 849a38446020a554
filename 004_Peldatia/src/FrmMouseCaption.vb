Imports Peldatia.FrDataBase
Imports Peldatia.Html
Imports WordCapture

' The mouse-over word capture and its pop-up. When the pointer rests on a word in one of this
' program's text boxes or pages (the capture engine WordCapture reads it), the pop-up (captureForm)
' shows the word's explanation from the mouse dictionaries, and its arrows step through them.
' Mouse_CapStatus says when a resting pointer captures: always, only while the Mouse_CapWhile* keys
' are held, or never (Manual: only the manual-capture hot key does). With Mouse_HighLightCap, text
' selected with the mouse is explained (a sentence is translated) when the button is let go.
' The hot keys reach this hidden window as WM_HOTKEY; its Opacity is the pop-up's.
Public Class FrmMouseCaption
    Inherits Form

    ''' <summary>The pop-up that shows a captured word's explanation.</summary>
    Public Class CaptureWindow
        Inherits Form
        Friend View As New HtmlControl With {.Dock = DockStyle.Fill}
        Friend btnPrev As New ToolStripButton("◀"), btnNext As New ToolStripButton("▶"), lbDic As New ToolStripLabel
        ''' <summary>Set when FormHidden hid the shown pop-up, so that ShowAllForms shows it again.</summary>
        Friend HiddenByMain As Boolean

        Public Sub New()
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            TopMost = True
            StartPosition = FormStartPosition.Manual
            Size = New Size(360, 240)
            BackColor = Color.Gray
            Padding = New Padding(1)
            Dim bar As New ToolStrip With {.Dock = DockStyle.Bottom, .GripStyle = ToolStripGripStyle.Hidden}
            bar.Items.AddRange(New ToolStripItem() {btnPrev, btnNext, lbDic})
            Controls.Add(View)
            Controls.Add(bar)
        End Sub

        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        ' Mono gives the focus to every form it shows, ShowWithoutActivation or not, but not to a
        ' disabled one: the focus stays where the user left it, as on Windows.
        Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
            Enabled = False
            MyBase.SetVisibleCore(value)
            Enabled = True
        End Sub

        ''' <summary>Hides the pop-up (the main window moved or resized).</summary>
        Public Sub FormHidden()
            HiddenByMain = Visible
            Hide()
        End Sub
    End Class

    Private mother As FormMain
    Public captureForm As New CaptureWindow
    Public myHotKey As SystemKeyHookClass
    Private WithEvents captureTimer As New Timer With {.Interval = 50}
    Private capDelay As Integer
    Private lastPos, shownAt As Point
    Private restSince As Date
    Private captured, selecting As Boolean
    Private selBefore As String
    ''' <summary>The word shown and the position in the mouse order of the dictionary shown first.</summary>
    Private capIdx As DBIndex, libPos As Integer

    Public Sub New(ByVal _mother As FormMain)
        mother = _mother
        ShowInTaskbar = False
        FormBorderStyle = FormBorderStyle.None
        Opacity = If(mother.myStatus.config.Mouse_Tansparent, 0.8, 0.99)
        CreateHandle()
        AddHandler captureForm.btnPrev.Click, Sub() StepDic(False)
        AddHandler captureForm.btnNext.Click, Sub() StepDic(True)
        AddHandler captureForm.View.BeforeNavigate, AddressOf View_BeforeNavigate
        AddHandler mother.DicFetch.OnLibGotExplainAsync, AddressOf GotExplainAsync
        SetCaptureDelay()
        ChangeMouseCapStatus()
        captureTimer.Start()
    End Sub

    ''' <summary>Shows the pop-up again if the main window hid it.</summary>
    Public Sub ShowAllForms()
        If captureForm.HiddenByMain Then captureForm.Show()
        captureForm.HiddenByMain = False
    End Sub

    ''' <summary>Stops the capture and the hot keys (before exit or lock-out).</summary>
    Public Sub UnloadCapture()
        captureTimer.Stop()
        myHotKey.UnregisterAll()
        RemoveHandler mother.DicFetch.OnLibGotExplainAsync, AddressOf GotExplainAsync
        captureForm.Hide()
    End Sub

    ''' <summary>Applies Mouse_CapStatus, Mouse_HighLightCap and the hot keys: the tray icon and the
    ''' main window's capture buttons follow them.</summary>
    Public Sub ChangeMouseCapStatus()
        With mother.myStatus.config
            If myHotKey IsNot Nothing Then myHotKey.UnregisterAll()
            myHotKey = New SystemKeyHookClass(Handle.ToInt32)
            myHotKey.AddHotkey(.ShortCut_MouseCaptionOnOFF, "MouseCaptionOnOFF")
            myHotKey.AddHotkey(.ShortCut_Speak, "Speak")
            myHotKey.AddHotkey(.ShortCut_MouseManualCap, "MouseManualCap")
            If .Mouse_CapStatus = Configuration.MouseCapStatuses.Manual Then captureForm.Hide()
            mother.ChangeNotifyIconStatus()
            mother.ChangeBtnMouseAutoStatus(.Mouse_CapStatus <> Configuration.MouseCapStatuses.Manual)
            If mother.myStatus.HostOS >= FrmMainStatus.OSType.Windows7Up Then mother.ChangeTastBarOverlayIconStatus()
        End With
    End Sub

    Public Sub SetCaptureDelay()
        capDelay = mother.myStatus.config.Mouse_CapDelay
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = &H312 Then
            With mother.myStatus.config
                Select Case myHotKey.HotKeyList.IndexOf(m.WParam.ToInt32)
                    Case 0
                        If .Mouse_CapStatus <> Configuration.MouseCapStatuses.Manual Then
                            .Mouse_CapStatus = Configuration.MouseCapStatuses.Manual
                        ElseIf .Mouse_CapModifyTxt <> "" Then
                            .Mouse_CapStatus = Configuration.MouseCapStatuses.CapWhileModifyKey
                        Else
                            .Mouse_CapStatus = Configuration.MouseCapStatuses.AutoCap
                        End If
                        ChangeMouseCapStatus()
                    Case 1
                        mother.SpeakBtnClicked(False)
                    Case 2
                        Capture(Cursor.Position, True)
                End Select
            End With
        End If
        MyBase.WndProc(m)
    End Sub

    ' Watches the pointer: a rest of Mouse_CapDelay ms on a word captures it once, a selection made
    ' with the mouse is explained when the button is let go, and moving away hides the pop-up.
    Private Sub captureTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles captureTimer.Tick
        Dim p = Cursor.Position
        Dim cfg = mother.myStatus.config
        If captureForm.Visible AndAlso captureForm.Bounds.Contains(p) Then
            lastPos = p : captured = True : selecting = False
            Exit Sub
        End If
        If Control.MouseButtons = MouseButtons.Left Then
            If Not selecting Then selBefore = SelectionAt(p)
            selecting = True
        ElseIf selecting Then
            selecting = False
            Dim sel = SelectionAt(p)
            If cfg.Mouse_HighLightCap AndAlso sel <> "" AndAlso sel <> selBefore Then
                ShowText(sel, p)
                lastPos = p : captured = True
                Exit Sub
            End If
        End If
        If p <> lastPos Then
            lastPos = p : restSince = Now : captured = False
            Dim keep = Rectangle.Union(captureForm.Bounds, New Rectangle(shownAt, New Size(1, 1)))
            keep.Inflate(20, 20)
            If captureForm.Visible AndAlso Not keep.Contains(p) Then captureForm.Hide()
            Exit Sub
        End If
        If captured OrElse selecting OrElse (Now - restSince).TotalMilliseconds < capDelay Then Exit Sub
        Select Case cfg.Mouse_CapStatus
            Case Configuration.MouseCapStatuses.Manual
                Exit Sub
            Case Configuration.MouseCapStatuses.CapWhileModifyKey
                Dim need = If(cfg.Mouse_CapWhileCtrl, Keys.Control, Keys.None) Or If(cfg.Mouse_CapWhileAlt, Keys.Alt, Keys.None) Or If(cfg.Mouse_CapWhileShift, Keys.Shift, Keys.None)
                If (Control.ModifierKeys And need) <> need Then Exit Sub
        End Select
        captured = True
        Capture(p, False)
    End Sub

    Private Function SelectionAt(ByVal p As Point) As String
        Dim t = ScreenCapture.CaptureAt(p, captureForm)
        Return If(t Is Nothing, "", t.SelectedText.Trim)
    End Function

    ''' <summary>Explains the word under a screen point; the manual capture (hot key) takes the
    ''' selected text first.</summary>
    Private Sub Capture(ByVal p As Point, ByVal manual As Boolean)
        Dim t = ScreenCapture.CaptureAt(p, captureForm)
        If t Is Nothing Then Exit Sub
        If manual AndAlso t.SelectedText.Trim <> "" Then
            ShowText(t.SelectedText.Trim, p)
            Exit Sub
        End If
        Dim word = t.Word
        Dim idx As DBIndex = Nothing
        If word = "" AndAlso t.Index >= 0 AndAlso SystemCtrl.CheckCharType(t.Text(t.Index)) = DBEnums.CHAR_TYPE.CHINESE_CHAR Then
            If mother.myStatus.config.Mouse_DontCapChinese AndAlso Not manual Then Exit Sub
            word = t.Text(t.Index)
            If Not mother.DicFetch.MainDataBase.FindChsCaputreWord(t.Text, t.Index, idx) Then idx = Nothing
        End If
        If word <> "" Then ShowWord(word, idx, p)
    End Sub

    ''' <summary>Selected text: a word or a phrase of the dictionaries is explained, other text translated.</summary>
    Private Sub ShowText(ByVal text As String, ByVal p As Point)
        Dim idx As DBIndex = Nothing
        If Not text.Contains(" ") Then
            ShowWord(text, Nothing, p)
        ElseIf mother.DicFetch.PhraseFetch.GetDicIdx(text, False, idx) Then
            capIdx = Nothing
            ShowPage(mother.DicFetch.GetPhraseExplain(idx), p)
        Else
            capIdx = Nothing
            ShowPage(mother.DicFetch.StartGetTranslate(text, True), p)
        End If
    End Sub

    ''' <summary>Shows a word's explanation from the mouse dictionaries (a word no dictionary has
    ''' only with Mouse_ShowNoFound); an elided article ("l'", "qu'") is dropped when needed.</summary>
    Private Sub ShowWord(ByVal word As String, ByVal idx As DBIndex, ByVal p As Point)
        Dim cfg = mother.myStatus.config
        For Each w In {word, word.Substring(word.IndexOfAny("'’".ToCharArray()) + 1)}
            If idx Is Nothing AndAlso Not mother.DicFetch.GetDicIdx(w, False, idx, True) Then idx = Nothing
        Next
        If idx Is Nothing Then
            If Not cfg.Mouse_ShowNoFound Then Exit Sub
            idx = New DBIndex(DBEnums.RecordItem_TYPE.DIC_Item, word)
        End If
        capIdx = idx
        Dim page = mother.DicFetch.GetHTMLExplain(idx, DicHTMLLayout.ExpFrameStyle.MouseCap, cfg.Mouse_ShowFirstExplain, mother.canPostAsyncData)
        Dim ids = mother.DicFetch.HTMLLayout.DicSectionIDs
        libPos = If(ids.Count = 0, 0, Math.Max(0, mother.DicFetch.MouseExpOrderList.FindIndex(Function(l) If(l <= 0, CType(l, DicLibsBase.MainDB).ToString(), "ID" & l) = ids(0))))
        ShowPage(page, p)
        If cfg.Speak_MouseAutoSpeak Then mother.TTSSpeak(idx.Word)
    End Sub

    Private Sub ShowPage(ByVal html As String, ByVal p As Point)
        With captureForm
            .View.LoadHtml(DicHTMLLayout.HtmlTemple_MouseCapBase.Replace("</body>", html & "</body>"))
            mother.canPostAsyncData.Set()
            ShowDicName()
            .btnPrev.Visible = capIdx IsNot Nothing
            .btnNext.Visible = capIdx IsNot Nothing
            .Opacity = Opacity
            Dim wa = Screen.FromPoint(p).WorkingArea
            .Location = New Point(Math.Max(wa.Left, Math.Min(p.X + 10, wa.Right - .Width)), If(p.Y + 20 + .Height > wa.Bottom, p.Y - 10 - .Height, p.Y + 20))
            .HiddenByMain = False
            .Show()
        End With
        shownAt = p
    End Sub

    Private Sub ShowDicName()
        Dim names = mother.DicFetch.HTMLLayout.DicSectionNames
        captureForm.lbDic.Text = If(capIdx IsNot Nothing AndAlso names.Count > 0, names(0), "")
    End Sub

    ''' <summary>Shows the next (or previous) mouse dictionary that explains the word.</summary>
    Private Sub StepDic(ByVal forward As Boolean)
        If capIdx Is Nothing Then Exit Sub
        Dim i = libPos + If(forward, 1, -1)
        Dim html = mother.DicFetch.GetHtmlExplainByLibIndex(i, capIdx, forward)
        If i < 0 OrElse i >= mother.DicFetch.MouseExpOrderList.Count OrElse i = libPos Then Exit Sub
        libPos = i
        captureForm.View.SetInnerHTML("mcbody", html)
        ShowDicName()
    End Sub

    ' An online dictionary's or the translator's answer arrives on a worker thread, after the page.
    Private Sub GotExplainAsync(ByVal data As OnlineDicData)
        If IsHandleCreated Then BeginInvoke(New MethodInvoker(Sub() captureForm.View.SetInnerHTML(data.Uuid, data.Explain)))
    End Sub

    Private Sub View_BeforeNavigate(ByVal sender As Object, ByVal e As BeforeNavigateEventArgs)
        e.Cancel = True
        Dim url = e.Target.ToLower()
        If url.EndsWith("speakword") AndAlso capIdx IsNot Nothing Then
            mother.TTSSpeak(capIdx.Word)
        ElseIf url.StartsWith("dic://") Then
            mother.ActiveMe(False)
            mother.NavigateDic(System.Web.HttpUtility.UrlDecode(url.Substring(6)).Trim)
        ElseIf url.EndsWith("changeprob") Then
            mother.btnOptionClickEvent(Nothing)
        End If
    End Sub
End Class
