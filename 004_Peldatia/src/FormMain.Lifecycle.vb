Imports WordCapture
Imports System.Threading
Imports DevComponents.DotNetBar
Imports LibFrhelp

Partial Public Class FormMain
    Inherits DevComponents.DotNetBar.RibbonForm

#Region "     定义控件     "
#End Region

#Region "Fenetre."
    ''' <summary>
    ''' Runs once when the form loads, in this order: restore the window bounds, import any pending
    ''' study list, then set up the tray icon, toolbar, capture form, search history and proxy.
    ''' After that it either answers a pending lookup or builds the welcome page, reports a finished
    ''' update, and applies the start-up window state. Any failure inside the Try shows the error
    ''' reporter and then ends the whole program with End, so a partly built main form is never left
    ''' running.
    ''' </summary>
    Private Sub FrmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim myConfig As Configuration = myStatus.config '配置信息
        Dim myRect As New Rectangle()
        myRect.Size = myConfig.System_Main_Size
        '使用全部屏幕
        Dim showOn As Boolean = True
        Dim allScreens() As Screen = Screen.AllScreens
        ' showOn stays True only when the saved top-left point lies on none of the current
        ' screens, for example after a monitor was unplugged. In that case Windows picks the
        ' position; otherwise the saved location and size are applied together.
        For i As Integer = 0 To allScreens.Length - 1
            If allScreens(i).Bounds.Contains(myConfig.System_Main_Location) Then
                showOn = False
                Exit For
            End If
        Next
        If showOn = True Then
            StartPosition = FormStartPosition.WindowsDefaultLocation
        Else
            myRect.Location = myConfig.System_Main_Location
            Bounds = myRect
        End If

        myStatus.MaxLbNum = Me.Height - 100 '根据主窗体高度计算浮动窗口可现实单词个数

        myConfig = Nothing

        ' The flag is "1" only when a study list is waiting in a temporary file;
        ' LoadRevSavedStudyList resets the flag and deletes the file.
        If CStr(RegReadData_User("Software\Francophonie\Peldatia\Miscellaneous", "WordList_RevAdded", "0")) = "1" Then
            LoadRevSavedStudyList()
        End If

        Try
            myNotifyIcon.Visible = True
            CreateBar() '显示工具栏
            CloseSplash() '关闭Splash

            '生成新的单词捕获窗体
            mouseCaption = New FrmMouseCaption(Me)
            ' Stores the window class name of the new capture form under the MouseCapForm value,
            ' so the form must be created before this line.
            RegWriteData_User("Software\Francophonie\Peldatia\Miscellaneous", "MouseCapForm", GetWindowClass(mouseCaption.Handle.ToInt32))

            '检查查词历史
            Dim cbIndex As Integer = 0
            ' Copies at most ten saved search terms (indices 0 to 9) into the combo box, stopping
            ' at the first empty entry. FormClosing writes the same ten slots back.
            While (myStatus.config.CbSearchHis IsNot Nothing AndAlso myStatus.config.CbSearchHis(cbIndex) <> Nothing)
                Me.cbSearch.Items.Add(myStatus.config.CbSearchHis(cbIndex))
                cbIndex = cbIndex + 1
                If cbIndex > 9 Then Exit While
            End While

            '设置代理信息
            If myStatus.config.NET_Proxy_UserName <> Nothing Then
                ' Credentials go on the process-wide default proxy, so later WebRequest calls that
                ' use it, including LoadStartWebContent, send them.
                System.Net.WebRequest.DefaultWebProxy.Credentials = New System.Net.NetworkCredential(myStatus.config.NET_Proxy_UserName, myStatus.config.NET_Proxy_Password)
            End If

            '查看是否有查询请求
            Dim req As String
            req = RegReadData_User("Software\Francophonie\Peldatia\Miscellaneous", "rev_request", "")

            ' A lookup request left in the registry takes the place of the welcome page. It is
            ' cleared after use so it is answered only once.
            If req.Length <> 0 Then
                NavigateDic(req)
                RegWriteData_User("Software\Francophonie\Peldatia\Miscellaneous", "rev_request", "")
            Else
                '加载软件自带的帮助欢迎页
                Dim tip As String
                GetTip(myStatus.config, tip)
                myStatus.BienVenuPage = GetText("HtmlTemple.Start")

                Dim css As String = System.IO.File.ReadAllText(FrDataBase.FrDBConstants.ApplicationPath + "\dat\res\startup.css")


                myStatus.BienVenuPage = myStatus.BienVenuPage.Replace("@Tip", tip).Replace("@History", myStatus.config.System_Startup_HisList).Replace("@Anno", myStatus.config.System_Startup_StudyList).Replace("<!--cssstyle-->", css)

                ' The background fetch is started whenever any part needs the network: news shown,
                ' or the proverb not taken from the local list. It runs on a pool thread, while
                ' the page below is shown at once with its placeholders.
                If myStatus.config.System_Startup_ShowNews OrElse Not myStatus.config.System_Startup_ShowCusQod Then
                    'News和Download是在网上下载更新的
                    Dim loadthread As New MethodInvoker(AddressOf LoadStartWebContent)
                    loadthread.BeginInvoke(Nothing, Nothing)
                Else
                    Dim qod As String
                    GetLocalProverb(myStatus.config, qod)
                    ' Order matters: the proverb placeholder inside the elQod div is filled first.
                    ' The next Replace then turns every placeholder still left (news and
                    ' downloads) into the "disabled" text; swapping the two would overwrite the
                    ' proverb slot too.
                    myStatus.BienVenuPage = myStatus.BienVenuPage.Replace("<div id=""elQod""><p>正在读取，请稍候...", "<div id=""elQod""><p>" + qod)
                    myStatus.BienVenuPage = myStatus.BienVenuPage.Replace("正在读取，请稍候...", GetText("HtmlTemple.Start.Disable"))
                End If
                LoadHtml(myStatus.BienVenuPage)
            End If

            ' "-1" marks an update that has just been installed. The message is shown once and the
            ' value is set back to "0".
            If CStr(RegReadData_User("Software\Francophonie\Peldatia\Miscellaneous", "UpdateFinished", "0")) = "-1" Then
                MsgBox(String.Format(GetText("FrmMain.UpdateSucess"), Application.ProductVersion, DicFetch.DatabaseVersion), MsgBoxStyle.Information, "法语助手 ")
                RegWriteData_User("Software\Francophonie\Peldatia\Miscellaneous", "UpdateFinished", "0")
            End If

            ' Cleared before the window state is applied. While it is still True, FormClosing
            ' skips saving lists and configuration.
            myStatus.MainfrmLoading = False
            If myStatus.config.System_RunMin Then
                Me.WindowState = FormWindowState.Minimized
                ' On systems older than Windows7Up the minimized window is also hidden, leaving
                ' only the tray icon.
                If Me.myStatus.HostOS < FrmMainStatus.OSType.Windows7Up Then ShowWindow(Me.Handle.ToInt32, SW_HIDE)
            ElseIf myStatus.config.System_RunMax Then
                Me.WindowState = FormWindowState.Maximized
            End If
        Catch ex As Exception
            Dim rptFrm As New frmErrorReporter(ex.ToString)
            rptFrm.ShowDialog()
            End
        End Try
        OptmizeMemory()
        Me.Activate()
        Me.Focus()
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread started from FrmMain_Load. It downloads one response split on
    ''' "¿" into news (part 0), downloads (part 1) and proverb (part 2), each Base64-encoded UTF-8.
    ''' Every page update is marshalled to the UI thread through htmlViewer.Invoke. Any failure,
    ''' such as no network or a reply with fewer parts, is swallowed, so the placeholders already in
    ''' the page stay as they are.
    ''' </summary>
    Private Sub LoadStartWebContent()
        Try
            Dim cmdStr As String

            cmdStr = "http://services.startupfeed.example/StartupXMLService.aspx?cmd=FetchStartupXML&ProductID=" + (1).ToString + "&ProductVersion=" + Application.ProductVersion

            Dim HttpReq As System.Net.WebRequest = System.Net.WebRequest.Create(cmdStr)
            Dim spresp As System.Net.WebResponse = HttpReq.GetResponse
            Dim RcvStream As System.IO.Stream = spresp.GetResponseStream
            Dim reader As New System.IO.StreamReader(RcvStream)

            Dim StartContent As String = reader.ReadToEnd
            reader.Close()
            Dim sp As String() = StartContent.Split("¿")

            Dim NewsContent As String
            Dim DownloadContent As String
            Dim ProverbContent As String

            ' When news is turned off, both the news and the download sections get the same
            ' "disabled" text. The two parts are then not decoded at all.
            If myStatus.config.System_Startup_ShowNews Then
                NewsContent = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(sp(0)))
                DownloadContent = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(sp(1)))
            Else
                NewsContent = GetText("HtmlTemple.Start.Disable")
                DownloadContent = NewsContent
            End If

            Me.htmlViewer.Invoke(New UpdateStartupContentDelegate(AddressOf UpdateStartupContent), New String() {NewsContent, "elNouvelle"})
            Me.htmlViewer.Invoke(New UpdateStartupContentDelegate(AddressOf UpdateStartupContent), New String() {DownloadContent, "elDownload"})

            ' A custom proverb set to show means the local list wins even though the network reply
            ' was fetched; part 2 is read only otherwise.
            If myStatus.config.System_Startup_ShowCusQod Then
                GetLocalProverb(myStatus.config, ProverbContent)
            Else
                ProverbContent = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(sp(2)))
            End If

            Me.htmlViewer.Invoke(New UpdateStartupContentDelegate(AddressOf UpdateStartupContent), New String() {ProverbContent, "elQod"})

        Catch ex As Exception
        End Try
    End Sub

    Private Sub UpdateStartupContent(ByVal s As String, ByVal DivID As String)
        Try
            ' The news, downloads and proverb come from the network: scripts, frames, event
            ' handlers and script links are dropped before the markup goes into the page.
            Dim doc As New HtmlAgilityPack.HtmlDocument
            doc.LoadHtml(s)
            ' Both node and attribute collections are copied with ToList so that removing items
            ' does not break the enumeration in progress. Descendants of a removed node are still
            ' visited, but that only strips attributes from markup already dropped.
            For Each n In doc.DocumentNode.Descendants().ToList()
                If {"script", "iframe", "frame", "object", "embed"}.Contains(n.Name) Then n.Remove()
                For Each a In n.Attributes.ToList()
                    ' The test is case-sensitive on the attribute name but lower-cases the value.
                    ' An href of "JavaScript:..." is therefore dropped.
                    If a.Name.StartsWith("on") OrElse a.Value.ToLower().Contains("script:") Then a.Remove()
                Next
            Next
            Me.htmlViewer.SetInnerHTML(DivID, doc.DocumentNode.OuterHtml)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The flag is reset before the file is read, so a failed read is not retried on the next
    ''' start. Each line is split at its first "@" only. For example "bonjour@hello@x" adds the word
    ''' "bonjour" with rating 1; lines with no "@" or with nothing before it are skipped. The file
    ''' is deleted once all lines are added.
    ''' </summary>
    Private Sub LoadRevSavedStudyList()
        RegWriteData_User("Software\Francophonie\Peldatia\Miscellaneous", "WordList_RevAdded", "0")
        Dim TxtReader As New IO.StreamReader(New IO.FileStream(FrDataBase.FrDBConstants.myUserAppDataPath + "\RevWLTmp.dic", IO.FileMode.Open))
        Dim itm As CustomizeListItemSQL
        While TxtReader.Peek > -1
            Dim Str() As String = TxtReader.ReadLine.Split("@".ToCharArray, 2)
            If Str.Length = 2 AndAlso Str(0).Length Then
                itm = New CustomizeListItemSQL
                itm.Rating = 1
                itm.Word = Str(0)
                myCustomize.AddStudyList(itm)
            End If
        End While
        TxtReader.Close()
        IO.File.Delete(FrDataBase.FrDBConstants.myUserAppDataPath + "\RevWLTmp.dic")
    End Sub

    Private Sub WeeklyBackup()
        Dim LastBk As Integer = RegReadData_User("Software\Francophonie\Peldatia\Miscellaneous", "AutoBk", "0")
        ' A backup runs when more than seven days have passed, or when the year has turned over.
        ' For example, last 2 and today 10 gives 8 > 7, so it backs up; last 2 and today 9 gives
        ' 7, so it waits. Last 360 and today 3 backs up because 3 < 360.
        If Now.DayOfYear - LastBk > 7 OrElse Now.DayOfYear < LastBk Then
            Dim frmCh As New frmBackup(myCustomize, myStatus.config, FakeTimeleft = 820710)
            Dim tmpPath As String
            tmpPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Peldatia_AutoBackup.EuBak")
            ' Each week the one backup file in the Personal folder is replaced, not added to.
            If IO.File.Exists(tmpPath) Then IO.File.Delete(tmpPath)
            myCustomize.PerformBackup(tmpPath)
            RegWriteData_User("Software\Francophonie\Peldatia\Miscellaneous", "AutoBk", Now.DayOfYear)
            If myStatus.config.Sync_SavePass AndAlso myStatus.config.Sync_UserName <> Nothing Then
                ' The sync runs on a separate foreground thread, so closing the form does not wait
                ' for it here.
                Dim Thread1 As New Thread(New ThreadStart(AddressOf WeeklySync))
                Thread1.Start()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs on the thread started by WeeklyBackup. The two handlers turn the login-then-sync chain
    ''' into a single wait. A failed login, or a finished sync whether it worked or not, sets the
    ''' event; a successful login moves on to DoSync.
    ''' </summary>
    Private Sub WeeklySync()
        Try
            ' frmSync, made with FakeTimeleft = 820710 as its registration, syncs only for a
            ' registered user; so does the weekly sync, quietly.
            If FakeTimeleft <> 820710 Then Exit Sub
            Dim done As New ManualResetEvent(False)
            Dim syncMng As New SyncManager(myCustomize, myStatus.config)
            AddHandler syncMng.LoginCompleted, Sub(success As Boolean, err As String)
                                                   If success Then syncMng.DoSync() Else done.Set()
                                               End Sub
            AddHandler syncMng.SyncCompleted, Sub(success As Boolean, err As String) done.Set()
            ' As in frmSync, the saved token is used when there is one.
            If String.IsNullOrEmpty(myStatus.config.Sync_Token) OrElse String.IsNullOrEmpty(myStatus.config.Sync_UserId) Then
                syncMng.DoLogin(myStatus.config.Sync_UserName, myStatus.config.Sync_Pass)
            Else
                syncMng.DoSync()
            End If
            ' The requests run on pool threads; this thread keeps a closing program alive until they end.
            done.WaitOne()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Closing by the user is turned into hiding when CloseIsMinimize is on, unless the program is
    ''' exiting on purpose. Closing through Application.Exit, Windows shutdown or Task Manager
    ''' always goes on to saving. Saving happens in two separate Try blocks, so a failure in list
    ''' saving or backup still lets the configuration be saved.
    ''' </summary>
    Private Sub FormMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If e.CloseReason <> System.Windows.Forms.CloseReason.ApplicationExitCall AndAlso e.CloseReason <> CloseReason.WindowsShutDown AndAlso e.CloseReason <> CloseReason.TaskManagerClosing Then
            If myStatus.AppExiting = False AndAlso myStatus.config.System_CloseIsMinimize Then
                e.Cancel = True
                Me.Hide()
                Me.WindowState = FormWindowState.Minimized
                Exit Sub
            End If
        End If

        ' A close that arrives while FrmMain_Load is still running saves nothing. This keeps
        ' half-loaded state from overwriting the stored lists and configuration.
        If myStatus.MainfrmLoading Then
            Exit Sub
        End If

        Try
            If mouseCaption IsNot Nothing Then mouseCaption.UnloadCapture()
            If myCustomize IsNot Nothing Then
                myCustomize.GenerateStartupList(myStatus.config)
                myCustomize.SaveLists(myStatus.config)
                WeeklyBackup()
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        Try
            With myStatus.config
                If .CbSearchHis IsNot Nothing Then
                    Dim cbIndex As Integer
                    ' Writes back at most the first ten combo items, matching the ten slots read
                    ' on load. With no items the loop does not run.
                    For cbIndex = 0 To Math.Min(Me.cbSearch.Items.Count - 1, 9)
                        .CbSearchHis(cbIndex) = Me.cbSearch.Items(cbIndex).ToString
                    Next
                End If
                ' Reset first so that only a maximized window sets it again. A minimized window
                ' keeps the last saved location and size, and RunMax stays False.
                .System_RunMax = False
                If splitter.Visible Then .System_Main_SplitterPos = splitter.SplitPosition
                '排除多屏幕
                Select Case WindowState
                    Case FormWindowState.Maximized
                        .System_RunMax = True
                    Case FormWindowState.Normal
                        .System_Main_Location = Me.Location
                        .System_Main_Size = Me.Size
                End Select
                Configuration.SaveConfiguration(myStatus.config)
            End With
        Catch
            MsgBox(GetText("FrmMain.Err1"), MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region
#Region "定义方法."
    '定义方法，供其他模块回调
    '显示取词按钮状态栏
    Public Sub ChangeBtnMouseAutoStatus(ByVal checked As Boolean)
        ' Both capture buttons always show the same checked state and text. The text changes only
        ' for the two statuses below; any other status leaves it as it was.
        btnMouseAuto.Checked = checked
        btnMouseAuto1.Checked = checked
        btnMouseHighLight.Checked = myStatus.config.Mouse_HighLightCap

        If myStatus.config.Mouse_CapStatus = Configuration.MouseCapStatuses.CapWhileModifyKey Then
            btnMouseAuto.Text = GetText("FrmMain.btnMouseAuto") + " (仅按下 " + myStatus.config.Mouse_CapModifyTxt + " 键时)"
            btnMouseAuto1.Text = btnMouseAuto.Text
        ElseIf myStatus.config.Mouse_CapStatus = Configuration.MouseCapStatuses.AutoCap Then
            btnMouseAuto.Text = GetText("FrmMain.btnMouseAuto")
            btnMouseAuto1.Text = btnMouseAuto.Text
        End If
    End Sub
    ''' <summary>
    ''' Acts as a toggle: while speech is playing, a call stops it and ignores s; otherwise a
    ''' non-empty s is spoken. The engine is created on first use from the saved engine, speed and
    ''' volume, and errors are swallowed.
    ''' </summary>
    Public Sub TTSSpeak(ByVal s As String)
        Try
            If TTSSpeech Is Nothing Then
                TTSSpeech = New SpeechClass(myStatus.config.Speak_SpeechEngineModeID5, myStatus.config.Speak_SpeechSpeed, myStatus.config.Speak_Volume)
            End If

            If TTSSpeech.Speaking Then
                TTSSpeech.StopSpeak()
            ElseIf Not String.IsNullOrEmpty(s) Then
                TTSSpeech.Speak(s)
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Returns early when the size is unchanged, so the viewer is only refreshed on a real change.
    ''' </summary>
    Private Sub ChangeFont(ByVal _size As Integer)
        If myStatus.config.System_FontSize = _size Then Exit Sub '如果大小相同
        myStatus.config.System_FontSize = _size
        htmlViewer.changeFontSize(myStatus.config.System_FontSize)
    End Sub
    ''' <summary>
    ''' Switches to dictionary mode. It looks up the current search text if there is one; otherwise
    ''' it just focuses the search box.
    ''' </summary>
    Private Sub NavigateDic()
        btnDicClick(Nothing)
        If cbSearchTmp <> Nothing Then '如果查词框有词语，则可跳转
            tbDicEnterPressed()
        Else
            cbSearch.Focus()
        End If
    End Sub
    '字典查询，跳转
    Public Sub NavigateDic(ByVal word As String)
        ' A word whose second character is an apostrophe and that is longer than three characters
        ' loses its first two characters. For example "l'amour" becomes "amour", while "l'a"
        ' (length 3) is kept as it is.
        If word = Nothing Then Exit Sub
        If word.Length > 3 AndAlso word.Substring(1, 1) = "'" Then

            word = word.Substring(2)
        End If
        btnDicClick(word)
        tbDicEnterPressed()
    End Sub
    Public Sub NavigateWikiToday()
        htmlViewer.Navigate(("http://@langid.m.wikipedia.org").Replace("@langid", "fr"))
    End Sub
    ''' <summary>
    ''' Shows one specific database entry directly, without running a text search. Expansion tags on
    ''' the tree are cleared first.
    ''' </summary>
    Public Sub NavigateDic(ByVal dbidx As FrDataBase.DBIndex)
        CleanNodeExpTags()
        btnDicClick(dbidx.Word)
        dic_ShowExplain(dbidx, Nothing)
    End Sub
    Private Sub NavigateCG()
        If myStatus.BtnStatus <> FrmMainStatus.btnStatuses.CG Then myStatus.BtnStatus = FrmMainStatus.btnStatuses.CG
        ' An empty search shows the conjugation start page. A search made only of spaces does
        ' nothing at all.
        If String.IsNullOrEmpty(cbSearchTmp) Then
            LoadHtml(cgFetch.CgStartTemple)
            cbSearch.Focus()
        Else
            If cbSearchTmp.Trim.Length <> 0 Then
                tbCGEnterPressed(True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Passing Nothing for word conjugates whatever is already in cbSearchTmp. AddHistory lets
    ''' history replay avoid recording itself again.
    ''' </summary>
    Friend Sub NavigateCG(ByVal word As String, ByVal AddHistory As Boolean)
        If word <> Nothing Then
            cbSearchTmp = word
            cbSearch.Text = cbSearchTmp
            cbSearch.SelectionStart = 0
            cbSearch.SelectionLength = cbSearch.Text.Length
        End If
        If myStatus.BtnStatus <> FrmMainStatus.btnStatuses.CG Then myStatus.BtnStatus = FrmMainStatus.btnStatuses.CG
        tbCGEnterPressed(AddHistory)
    End Sub
    Private Sub NavigateCG(ByVal dbidx As FrDataBase.DBIndex)
        If dbidx.Word <> Nothing Then
            cbSearchTmp = dbidx.Word
            cbSearch.Text = cbSearchTmp
            cbSearch.SelectionStart = 0
            cbSearch.SelectionLength = cbSearch.Text.Length
        End If
        If myStatus.BtnStatus <> FrmMainStatus.btnStatuses.CG Then myStatus.BtnStatus = FrmMainStatus.btnStatuses.CG
        ' Loads the conjugation for this exact entry and records it as the current index,
        ' bypassing the text search that tbCGEnterPressed would run.
        cgFetch.GetCGDATA(-1, dbidx, True)
        myStatus.CurrentIdx = dbidx
    End Sub
    '历史跳转，back=True时，后退，否则向前
    Private Sub NavigateHistory(ByVal BackWard As Boolean)

        ' A higher index means an older entry: backward moves up and forward moves down. The index
        ' stays within 0 to Count - 1, and at either end the call does nothing. With an empty
        ' list, both directions exit here.
        With myCustomize
            If BackWard Then
                If .currentHisIdx >= .HisList.Count - 1 Then
                    Exit Sub
                Else
                    .currentHisIdx += 1
                End If
            Else
                If .currentHisIdx <= 0 Then
                    Exit Sub
                Else
                    .currentHisIdx -= 1
                End If
            End If
        End With

        ' These two status flags are raised only while the stored entry is replayed below, and
        ' lowered again afterwards.
        myStatus.SeekingHis = True
        myStatus.RefreshingList = True

        Dim itm As CustomizeListItemSQL = myCustomize.HisList(myCustomize.currentHisIdx)
        ' Dictionary entries are looked up again by word. Every other record type is treated as a
        ' conjugation: it is shown without adding history, and the category matching its record
        ' type is selected.
        If itm.dbidx.RecordType = FrDataBase.DBEnums.RecordItem_TYPE.DIC_Item Then
            btnDicClick(itm.Word)
            tbDicEnterPressed()
        Else
            NavigateCG(itm.Word, False)
            LbLeft.SelectedNode = Nothing
            CGCategoryClicked(cgFetch.GetCgListIdx(itm.dbidx.RecordType))
        End If
        itm = Nothing

        myStatus.SeekingHis = False
        myStatus.RefreshingList = False
    End Sub
    ''' <summary>
    ''' Brings the ribbon, left panel and viewer into line with myStatus.BtnStatus. The sort and
    ''' delete buttons are hidden, and the title width reset, before the Select Case, so only the
    ''' study-list case shows them again. Each case makes its own tab, and only that tab, bold.
    ''' Exceptions are swallowed, so a failure part way through leaves the UI half switched.
    ''' </summary>
    Private Sub OnbtnStatusChange()
        Try
            If lp_btnSortBy IsNot Nothing Then
                lp_btnSortBy.Visible = False
                lp_btnDel.Visible = False
                panelBarTitle.Width = 180
            End If
            If panelBarTitle IsNot Nothing Then panelBarTitle.ForeColor = Color.Gray
            Select Case myStatus.BtnStatus
                Case FrmMainStatus.btnStatuses.DIC_Normal, FrmMainStatus.btnStatuses.DIC_FullTxt, FrmMainStatus.btnStatuses.DIC_Blur
                    ribbonTabDict.Select()
                    If panelLeftFrame.Visible = False Then ShowLeftPanel()
                    panelBarTitle.Width = 180
                    panelBarTitle.Text = " Dicos"
                    HideReference()
                    LbLeft.SelectedRowBackColor = Color_LbLeftSelectionNormal
                    LbLeft.Model = LbLeftModel_dicList
                    ribbonTabDict.FontBold = True
                    ribbonTabDict.HotFontBold = True
                    ribbonTabCg.FontBold = False
                    ribbonTabCg.HotFontBold = False
                    ribbonTabWiki.FontBold = False
                    ribbonTabWiki.HotFontBold = False
                    ribbonTabStudy.FontBold = False
                    ribbonTabStudy.HotFontBold = False
                    ribbonTabTrans.FontBold = False
                    ribbonTabTrans.HotFontBold = False
                Case FrmMainStatus.btnStatuses.CG
                    ribbonTabCg.Select()
                    If panelLeftFrame.Visible = False Then ShowLeftPanel()
                    CreateCGPanel()
                    HideReference()
                    panelBarTitle.Text = " Conjugaison"
                    ribbonTabDict.FontBold = False
                    ribbonTabDict.HotFontBold = False
                    ribbonTabCg.FontBold = True
                    ribbonTabCg.HotFontBold = True
                    ribbonTabWiki.FontBold = False
                    ribbonTabWiki.HotFontBold = False
                    ribbonTabStudy.FontBold = False
                    ribbonTabStudy.HotFontBold = False
                    ribbonTabTrans.FontBold = False
                    ribbonTabTrans.HotFontBold = False
                Case FrmMainStatus.btnStatuses.Refrence
                    ribbonTabWiki.Select()
                    ' The reference tree model is built lazily the first time this mode is
                    ' entered.
                    If LbLeftModel_Ref Is Nothing Then InitTree()
                    If panelLeftFrame.Visible = False Then ShowLeftPanel()
                    panelBarTitle.Text = " Référence"
                    ShowReference()
                    LbLeft.Model = LbLeftModel_Ref
                    ribbonTabDict.FontBold = False
                    ribbonTabDict.HotFontBold = False
                    ribbonTabCg.FontBold = False
                    ribbonTabCg.HotFontBold = False
                    ribbonTabWiki.FontBold = True
                    ribbonTabWiki.HotFontBold = True
                    ribbonTabStudy.FontBold = False
                    ribbonTabStudy.HotFontBold = False
                    ribbonTabTrans.FontBold = False
                    ribbonTabTrans.HotFontBold = False
                Case FrmMainStatus.btnStatuses.Translation
                    ribbonTabTrans.Select()
                    HideReference()
                    lp_btnHidePanel_Click(Nothing, Nothing)
                    Dim tmphtml As String = GetText("HtmlTemple.Trans")
                    ' Empty language choices default to "0" and are saved back into the
                    ' configuration before the translation template is filled in.
                    If String.IsNullOrEmpty(myStatus.config.Trans_OrgLangSelect) Then myStatus.config.Trans_OrgLangSelect = "0"
                    If String.IsNullOrEmpty(myStatus.config.Trans_DestLangSelect) Then myStatus.config.Trans_DestLangSelect = "0"
                    tmphtml = tmphtml.Replace("<!--transOrgText-->", myStatus.config.Trans_OrgText).Replace("@orglangSel", myStatus.config.Trans_OrgLangSelect).Replace("@destlangSel", myStatus.config.Trans_DestLangSelect)
                    htmlViewer.LoadHtml(tmphtml)
                    ribbonTabDict.FontBold = False
                    ribbonTabDict.HotFontBold = False
                    ribbonTabCg.FontBold = False
                    ribbonTabCg.HotFontBold = False
                    ribbonTabWiki.FontBold = False
                    ribbonTabWiki.HotFontBold = False
                    ribbonTabStudy.FontBold = False
                    ribbonTabStudy.HotFontBold = False
                    ribbonTabTrans.FontBold = True
                    ribbonTabTrans.HotFontBold = True
                Case FrmMainStatus.btnStatuses.StudyList, FrmMainStatus.btnStatuses.ANNO, FrmMainStatus.btnStatuses.CustomList, FrmMainStatus.btnStatuses.HISTORY
                    ribbonTabStudy.Select()
                    LbLeft.Model = LbLeftModel_dicList
                    HideReference()
                    myToolTip.SetToolTip(LbLeft, Nothing)
                    ' Clearing the search text before refilling the list means the list is not
                    ' filtered by an earlier search.
                    cbSearchTmp = Nothing
                    lbFillList(False)
                    LbLeft.SelectedRowBackColor = Color_LbLeftSelectionNormal
                    lp_btnSortBy.Visible = True
                    lp_btnDel.Visible = True
                    panelBarTitle.Width = 128
                    ribbonTabDict.FontBold = False
                    ribbonTabDict.HotFontBold = False
                    ribbonTabCg.FontBold = False
                    ribbonTabCg.HotFontBold = False
                    ribbonTabWiki.FontBold = False
                    ribbonTabWiki.HotFontBold = False
                    ribbonTabStudy.FontBold = True
                    ribbonTabStudy.HotFontBold = True
                    ribbonTabTrans.FontBold = False
                    ribbonTabTrans.HotFontBold = False
                    LbLeftSelectFirstItem()
            End Select
        Catch ex As Exception
        End Try
    End Sub
#End Region
End Class
