' Builds and drives the main form's left panel and several actions started from the HTML viewer.
' The panel toolbar is created lazily on first show, and its delete button removes the selected
' list entry from whichever store the current mode uses. The reference tree is loaded from a file,
' and selecting a node either refreshes an RSS folder on a worker thread, opens a link, or renders
' a dictionary entry. A monthly update check, translation, text reading and MP3 saving run
' asynchronously. Their callbacks are marshalled to the UI thread with Me.Invoke before any
' control is touched.
Imports System.Threading
Imports Aga.Controls.Tree
Imports Peldatia.FrDataBase
Imports Peldatia.Html


Partial Public Class FormMain
    Inherits DevComponents.DotNetBar.RibbonForm
#Region "全局控件"

#Region "左侧，面板"
#End Region

#End Region
#Region "主窗体控件"
#Region "创建及事件"
#Region "左表单"
    ''' <summary>
    ''' 在左侧面板构建一个BAR
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateLeftPanelBar()
        ' The bar is built only once; later calls, such as each ShowLeftPanel, leave the existing
        ' bar untouched.
        If LeftPanelBar Is Nothing Then
            LeftPanelBar = New DevComponents.DotNetBar.Bar
            LeftPanelBar.BackColor = Color.FromArgb(254, 254, 254)
            LeftPanelBar.SingleLineColor = Color.FromArgb(213, 213, 213)
            LeftPanelBar.DockedBorderStyle = DevComponents.DotNetBar.eBorderType.SingleLine
            LeftPanelBar.Left = -5
            LeftPanelBar.Top = -2
            ' Bounds overrides the Left and Top set above: starting at x -5 with width
            ' panelLeftFrame.Width + 8, the bar overhangs the frame by 5 pixels on the left and 3
            ' on the right, and the anchors keep it stretched on resize.
            LeftPanelBar.Bounds = New Rectangle(-5, -2, panelLeftFrame.Width + 8, 30)
            LeftPanelBar.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
            ' Layout is suspended on the frame and then the bar while items are added, and resumed
            ' in reverse order at the end.
            panelLeftFrame.SuspendLayout()
            panelLeftFrame.Controls.Add(LeftPanelBar)
            LeftPanelBar.SuspendLayout()
            LeftPanelBar.ForeColor = Color.Gray


            panelBarTitle = New DevComponents.DotNetBar.LabelItem
            panelBarTitle.Width = 180
            LeftPanelBar.Items.Add(panelBarTitle)

            'del
            lp_btnDel = New DevComponents.DotNetBar.ButtonItem
            lp_btnDel.Image = GetImage("btnDel.png")
            LeftPanelBar.Items.Add(lp_btnDel)
            lp_btnDel.Visible = False

            lp_btnSortBy = New DevComponents.DotNetBar.ButtonItem
            lp_btnSortBy.Image = GetImage("btnRefresh.png")
            lp_btnSortBy.Visible = False
            lp_btnSortBy.AutoExpandOnClick = True

            ' The three sort entries share the group "SortListGroup", and each one starts checked
            ' only when config System_LeftListSortType matches its value: 0 for time, 1 for
            ' alphabetical, 2 for importance.
            lp_btnSortBy.SubItems.Add(CreateToolbarButton("btnSortByTime", GetText("FrmMain.LeftBar.SortByTime"), Nothing, Nothing, "SortListGroup", myStatus.config.System_LeftListSortType = 0))
            lp_btnSortBy.SubItems.Add(CreateToolbarButton("btnSortByAlpha", GetText("FrmMain.LeftBar.SortByAlpha"), Nothing, Nothing, "SortListGroup", myStatus.config.System_LeftListSortType = 1))
            lp_btnSortBy.SubItems.Add(CreateToolbarButton("btnSortByImportant", GetText("FrmMain.LeftBar.SortByImportant"), Nothing, Nothing, "SortListGroup", myStatus.config.System_LeftListSortType = 2))


            LeftPanelBar.Items.Add(lp_btnSortBy)

            lp_btnHidePanel = New DevComponents.DotNetBar.ButtonItem
            lp_btnHidePanel.Image = GetImage("hidepanel.png")
            lp_btnHidePanel.Tooltip = GetText("FrmMain.Lists.HideTip")

            lp_btnHidePanel.ItemAlignment = DevComponents.DotNetBar.eItemAlignment.Far
            LeftPanelBar.Items.Add(lp_btnHidePanel)



            ' The handlers are attached inside the Nothing check, so each button gets exactly one
            ' subscription.
            AddHandler lp_btnHidePanel.Click, AddressOf lp_btnHidePanel_Click
            AddHandler lp_btnDel.Click, AddressOf lp_btnDel_Click


            ' The splitter position saved in config is restored when the bar is first built.
            splitter.SplitPosition = myStatus.config.System_Main_SplitterPos
            LeftPanelBar.ResumeLayout()
            LeftPanelBar.PerformLayout()
            panelLeftFrame.ResumeLayout()
            panelLeftFrame.PerformLayout()
        End If
    End Sub

#End Region
#End Region
#Region "事件"
    Private Sub lp_btnDel_Click(sender As Object, e As EventArgs)
        If LbLeft.SelectedNode Is Nothing Then Exit Sub
        Dim node As LbLeftNode = LbLeft.SelectedNode.Tag
        ' Nodes whose category ranks above Whole are never deleted, nor group rows, which hold
        ' no entry.
        If node.Category > TreeNodeCategories.Whole OrElse node.dbIdx Is Nothing Then Return

        Dim item As CustomizeListItem = Nothing
        ' The entry is removed from the store of the current mode; the custom list is keyed by the
        ' word, the others by the whole index. In CG mode no store changes, yet the node is still
        ' detached below.
        Select Case myStatus.BtnStatus
            Case FrmMainStatus.btnStatuses.ANNO
                myCustomize.RemoveAnnoListItem(node.dbIdx)
            Case FrmMainStatus.btnStatuses.StudyList

                myCustomize.SqlDeleteStudyListItem(node.dbIdx)
                ' The page shown may be the removed word's: its stars follow the store.
                htmlViewer.SetStudyRating(myCustomize.SqlGetStudyListItemRating(myStatus.CurrentIdx))
            Case FrmMainStatus.btnStatuses.CustomList
                myCustomize.RemoveCuswordItem(node.dbIdx.Word)
            Case FrmMainStatus.btnStatuses.CG
        End Select
        If Not item Is Nothing Then item.IsItemDeleted = True


        ' The next sibling is captured before the node is detached, so selection moves to the
        ' following row; when the deleted node was last, nothing gets selected.
        Dim nextnode As TreeNodeAdv = LbLeft.SelectedNode.NextNode
        node.Parent = Nothing
        If Not nextnode Is Nothing Then nextnode.IsSelected = True
    End Sub
    Private Sub LbLeft_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles LbLeft.MouseMove
        If myStatus.BtnStatus = FrmMainStatus.btnStatuses.CG Then
            ' The row is looked up 3 pixels above the pointer and used as an index into
            ' cgFetch.CGCategoryList; a negative result means no row is under the pointer and the
            ' tooltip stays as it was.
            Dim currIdx As Integer = LbLeft.IndexFromY(e.Y - 3)
            If currIdx >= 0 Then
                myToolTip.SetToolTip(LbLeft, cgFetch.CGCategoryList(currIdx).ToString)
            End If
        End If
    End Sub
#End Region
#Region "事件"
    ''' <summary>
    ''' Both the frame and its splitter are hidden; ShowLeftPanel shows them again.
    ''' </summary>
    Private Sub lp_btnHidePanel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        panelLeftFrame.Hide()
        splitter.Hide()

    End Sub
#End Region

#End Region
#Region "函数"
    Private Sub cbSearch_GotFocus(sender As System.Object, e As System.EventArgs)
        FixIME(Me.Handle.ToInt32)
    End Sub
#End Region
#Region "函数"
    Private Sub ShowLeftPanel()
        panelLeftFrame.Show()
        splitter.Show()
        ' Called after showing so the bar exists the first time the panel appears; afterwards it
        ' has no effect.
        CreateLeftPanelBar()
    End Sub

    Private Sub HideReference()
        ' A list offset of -18 here versus -4 in ShowReference shifts the list content
        ' horizontally between the two layouts.
        LbLeft.ListOffsetX = -18
    End Sub

    Private Sub ShowReference()
        LbLeft.ListOffsetX = -4
        LbLeft.SelectedRowBackColor = Color_LbLeftSelectionNormal
    End Sub
#Region "百科"

    ''' <summary>
    ''' 初始化树，参考初始功能列表
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitTree()
        LbNodeIcon.InitReferenceTreeImage()
        LbLeftModel_Ref = New TreeModel()
        ' The tree model is filled from TreeIdx.bin in the application's dic folder before the
        ' online node is added.
        TreeSerialization.LoadTreeViewData(LbLeftModel_Ref, FrDBConstants.ApplicationPath & "\dic\TreeIdx.bin")

        Dim node As LbLeftNode
        Dim Online As New LbLeftNode
        Online.Text = "在线百科"
        Online.Category = TreeNodeCategories.Online
        Online.IsExpanded = True
        ' Inserting at index 0 puts the online node above every loaded node, and expanding it
        ' keeps its hint child visible.
        LbLeftModel_Ref.Nodes.Insert(0, Online)


        node = New LbLeftNode
        node.Text = "请输入需要查询的百科内容"
        node.Category = TreeNodeCategories.ChildNotSorted
        Online.Nodes.Add(node)
    End Sub

    Private Sub ReferenceNodeSelected(ByVal _node As LbLeftNode)
        ' Nodes without a tag are ignored; the tag is read as TreeTagInfo.
        If _node.Tag IsNot Nothing Then
            Dim ti As TreeTagInfo = _node.Tag
            Select Case ti.TYPE
                Case TreeTagInfo.Types.FolderUpdate
                    ' A folder refresh runs only when its link has at least 10 characters. Its
                    ' children are replaced by a single "refreshing" placeholder, the selected
                    ' node is expanded, and RssTree.ReadRss then runs on a new thread with this
                    ' node and the form.
                    If ti.LinkString.Length >= 10 Then
                        _node.Nodes.Clear()
                        Dim FD As New TreeSerialization.TreeNodeData
                        FD.ImageIndex = 3
                        FD.Tag = New TreeTagInfo(TreeTagInfo.Types.Blank, Nothing)
                        Dim LBNode As New LbLeftNode
                        LBNode.Text = GetText("FrmMain.Lists.Refrshing")

                        ' The placeholder's tag is a TreeNodeData with image index 3 and a Blank
                        ' tag info.
                        LBNode.Tag = FD
                        _node.Nodes.Add(LBNode)
                        LbLeft.SelectedNode.Expand()
                        Dim tree As New RssTree(_node, Me)
                        Dim fp As New Thread(AddressOf tree.ReadRss)
                        fp.Start()
                    End If
                Case TreeTagInfo.Types.URL
                    _node.FontColor = Color.Black
                    ShellStart(ti.LinkString)
                Case TreeTagInfo.Types.DicLook
                    Dim idx As DBIndex
                    ' When the lookup succeeds, the entry's explanation is placed in the template:
                    ' <!--Title--> becomes the node text and <!--Items--> the explanation. When it
                    ' fails, the viewer keeps its current page.
                    If DicFetch.TreeDataFetch.GetDicIdx(ti.LinkString, False, idx) Then
                        Dim s As String = DicFetch.TreeDataFetch.GetDicData(idx).Exp
                        s = DicFetch.TreeDataFetch.DicHTMLTemple.Replace("<!--Title-->", _node.Text).Replace("<!--Items-->", s)
                        htmlViewer.LoadHtml(s)
                    End If
            End Select
        End If
    End Sub
#End Region
#End Region
#Region "自动升级"
    Private Sub CheckAutoUpdate()
        ' A missing EnableAutoUpdte value defaults to "False" and disables the check. A missing
        ' LastMonth defaults to -1, which never equals a month of 1 to 12. Only the month number
        ' is compared, so a value of 3 skips the check every March, whatever the year.
        If CStr(RegReadData_User("Software\Francophonie\Peldatia\Update", "EnableAutoUpdte", "False")) = "False" Then Exit Sub
        Dim LastTimeUpdate As Integer = RegReadData_User("Software\Francophonie\Peldatia\Update", "LastMonth", "-1")
        If LastTimeUpdate = Now.Month Then Exit Sub
        Dim w As New WebUpdate
        w.CurrentDicVer = DicFetch.DatabaseVersion
        ' The result arrives through OnGetInfoFinished; only a positive result leads to the
        ' balloon, shown through Me.Invoke on the UI thread.
        AddHandler w.OnGetInfoFinished, AddressOf CheckAutoUpdateOK
        w.StartGetInfo()

    End Sub

    Private Sub CheckAutoUpdateOK(ByVal UpdateExist As Boolean)
        If UpdateExist Then Me.Invoke(New EventHandler(AddressOf CheckAutoUpdateInvoke))
    End Sub

    Private Sub CheckAutoUpdateInvoke(sender As System.Object, e As System.EventArgs)
        myNotifyIcon.Tag = 2
        ' The balloon stays up for 5000 ms.
        myNotifyIcon.ShowBalloonTip(5000, "法语助手 ", GetText("FrmMain.Ballon.Update"), ToolTipIcon.Info)
    End Sub

    Private Sub ShowUpdateFrm()
        Dim f As New FrmWebUpdate(DicFetch.DatabaseVersion)
        Dim s As DialogResult = f.ShowDialog()
        ' OK marks the application as exiting, closes the form and then starts the downloaded
        ' installer silently with the application path as /DIR. Retry reopens the update option,
        ' and any other result only disposes the dialog.
        If s = Windows.Forms.DialogResult.OK Then
            f.Dispose()
            myStatus.AppExiting = True
            Me.Close()
            System.Diagnostics.Process.Start(WebUpdate.LocalExeUpdateFile, "/DIR=""" & FrDBConstants.ApplicationPath & """ /SILENT")
        ElseIf s = Windows.Forms.DialogResult.Retry Then
            f.Dispose()
            btnOptionClickEvent("btnUpdate")
        Else
            f.Dispose()
        End If
    End Sub

#End Region
#Region "翻译"
    Private Sub DoTranslation()
        ' The original text and both selected indices are stored in config, while the selected
        ' language values are read separately for the request.
        myStatus.config.Trans_OrgText = htmlViewer.GetElementValue("trans_orgText")
        myStatus.config.Trans_OrgLangSelect = htmlViewer.GetElementValue("trans_orglangSel", "selectedIndex")
        myStatus.config.Trans_DestLangSelect = htmlViewer.GetElementValue("trans_destlangSel", "selectedIndex")
        Dim orgLang As String = htmlViewer.GetElementValue("trans_orglangSel")
        Dim destLang As String = htmlViewer.GetElementValue("trans_destlangSel")

        ' The translator is created once, and its handler is attached only at creation, so results
        ' are not delivered twice.
        If trans Is Nothing Then
            trans = New Translation()
            AddHandler trans.OnGotExplainAsync, AddressOf TransGotExplain
        End If

        trans.StartTranslate(myStatus.config.Trans_OrgText, orgLang, destLang)
    End Sub
    Private Sub TransGotExplain(ByVal exp As OnlineDicData)
        ' The result may come from another thread, so it is forwarded to TransGotExplainSync
        ' through Me.Invoke.
        Me.Invoke(New TransGotExplainDelegate(AddressOf TransGotExplainSync), exp)
    End Sub
    Private Delegate Sub TransGotExplainDelegate(ByVal exp As OnlineDicData)
    Private Sub TransGotExplainSync(ByVal exp As OnlineDicData)
        If exp.HasExplain Then htmlViewer.SetInnerHTML("trans_resultText", "<div id=""read_result""> <a href=""cmd://dotrans_readresult"">朗读翻译结果</a></div>" & exp.Explain)
    End Sub
#End Region
#Region "朗读"
    Private Sub DoTransRead()
        myStatus.config.Trans_OrgText = htmlViewer.GetElementValue("trans_orgText")
        If TTSSpeech Is Nothing Then TTSSpeech = New SpeechClass(myStatus.config.Speak_SpeechEngineModeID5, myStatus.config.Speak_SpeechSpeed, myStatus.config.Speak_Volume)

        ' The same action toggles between reading and stopping. Empty text goes straight to
        ' OnTransReadFinish so the page status is reset; removing a handler that was never
        ' attached has no effect in VB.
        If TTSSpeech.Speaking Then
            TTSSpeech.StopSpeak()
        Else
            If String.IsNullOrEmpty(myStatus.config.Trans_OrgText) Then
                OnTransReadFinish()
                Exit Sub
            End If

            ' The stop handler is attached for each reading and removed in OnTransReadFinish, so
            ' it never accumulates across reads.
            AddHandler TTSSpeech.OnAudioStop, AddressOf OnTransReadFinish
            TTSSpeak(myStatus.config.Trans_OrgText)
        End If
    End Sub

    Private Sub DoTransReadResult()
        Dim exp As String = htmlViewer.GetInnerText("trans_resultText")
        ' No stop handler is attached here, so reading the result does not call setStatusFinish
        ' when it ends.
        TTSSpeak(exp)
    End Sub

    Private Sub OnTransReadFinish()
        RemoveHandler TTSSpeech.OnAudioStop, AddressOf OnTransReadFinish
        htmlViewer.ExecScript("setStatusFinish()")
    End Sub
#End Region
#Region "那些译文保存Mp3的"
    Private Sub DoTransSaveMp3()
        If TTSSpeech Is Nothing Then TTSSpeech = New SpeechClass(myStatus.config.Speak_SpeechEngineModeID5, myStatus.config.Speak_SpeechSpeed, myStatus.config.Speak_Volume)
        myStatus.config.Trans_OrgText = htmlViewer.GetElementValue("trans_orgText")

        ' The conversion handler is attached before the dialog. On cancel it is removed at once
        ' and the page status reset; after a save it is removed in OnSaveMp3FinishSync.
        AddHandler TTSSpeech.OnConvertFinish, AddressOf OnSaveMp3Finish

        Dim fileD As New Windows.Forms.SaveFileDialog
        fileD.RestoreDirectory = True

        fileD.Filter = "Mp3文件 (*.mp3)|*.mp3|所有文件 (*.*)|*.*"
        If fileD.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Any ongoing speech is stopped before conversion starts.
            If TTSSpeech.Speaking Then TTSSpeech.StopSpeak()
            TTSSpeech.StartSaveToMp3(fileD.FileName, myStatus.config.Trans_OrgText)
        Else
            RemoveHandler TTSSpeech.OnConvertFinish, AddressOf OnSaveMp3Finish
            htmlViewer.ExecScript("setStatusFinish()")
        End If
    End Sub

    Private Sub OnSaveMp3Finish(ByVal errmsg As String)
        Me.Invoke(New SaveMp3FinishDelegate(AddressOf OnSaveMp3FinishSync), errmsg)
    End Sub

    Private Delegate Sub SaveMp3FinishDelegate(ByVal errmsg As String)

    Private Sub OnSaveMp3FinishSync(ByVal errmsg As String)
        ' In VB, a String compared with Nothing is also equal when it is "", so an empty message
        ' counts as success.
        If errmsg = Nothing Then
            MsgBox(GetText("Config.Speech.Mp3Ok"), MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "法语助手 ")
        Else
            MsgBox(GetText("Config.Speech.Mp3Err") & vbNewLine & errmsg, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "法语助手 ")
        End If
        RemoveHandler TTSSpeech.OnConvertFinish, AddressOf OnSaveMp3Finish

        htmlViewer.ExecScript("setStatusFinish()")
    End Sub
#End Region

    Private Delegate Sub UpdateInnerHtml(ByVal divname As String, ByVal content As String)
    Private Delegate Sub UpdateStartupContentDelegate(ByVal s As String, ByVal DivID As String)

    Private Sub FormMain_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseClick
        If mouseCaption Is Nothing = False Then
            mouseCaption.ShowAllForms()
        End If
        ' A click in the top 10 pixels and the rightmost 30 pixels closes the form: with a width
        ' of 800, a click at x 780, y 5 closes it.
        If e.Y < 10 AndAlso e.X > Me.Width - 30 Then Me.Close()
    End Sub
End Class
