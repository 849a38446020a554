' Builds the form's context menus and taskbar jump list, and fills the left word list as the user
' types. cbSearch_TextChanged stores the trimmed text in cbSearchTmp, which every list builder
' below reads, and picks a refresh by myStatus.BtnStatus. RefreshDicList builds the dictionary
' list under one expanded group node: phrases, the first match, base-form and conjugation hints, a
' full-search item, then the records that follow. A query with "?" or "*" goes to
' RefreshDicList_Blur instead. BeginSearch handles confirmation and selects a row from whatever
' list was built.
Imports Aga.Controls.Tree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports Peldatia.FrDataBase
Imports System.Runtime.InteropServices

Partial Public Class FormMain
    Inherits DevComponents.DotNetBar.RibbonForm

#Region "控件绑定 - 启动菜单 "
#Region "控件绑定 - HTML 建立右键菜单 "
    ''' <summary>
    ''' Sets up the HTML viewer's right-click menu. The ToolStripManager settings are process-wide,
    ''' so they change the rendering of every tool strip in the application, not only this menu.
    ''' </summary>
    Private Sub CreateHTMLMenu()
        ToolStripManager.RenderMode = ToolStripManagerRenderMode.Professional
        ToolStripManager.VisualStylesEnabled = False

        Dim csMenu As New ContextMenuStrip

        csMenu.SuspendLayout()
        csMenu.Items.Add(CreateStriptMenuItem("btnCopy", FrResource.GetText("FrmMain.btnCopy"), Nothing, "btnCopy.png", False, True, Nothing))
        ' The paste and select-all captions are fixed Chinese strings, while the other items take
        ' their captions from FrResource.
        csMenu.Items.Add(CreateStriptMenuItem("mnuPaste", "粘贴", Nothing, Nothing, False, True, Nothing))
        csMenu.Items.Add(CreateStriptMenuItem("mnuSelAll", "全选", Nothing, Nothing, False, True, Nothing))
        csMenu.Items.Add(New ToolStripSeparator())
        csMenu.Items.Add(CreateStriptMenuItem("mnuFindWord", FrResource.GetText("FrmMain.btnSearchInDic"), Nothing, "mnuFindWord.png", False, True, Nothing))
        csMenu.Items.Add(CreateStriptMenuItem("mnuFindCG", FrResource.GetText("FrmMain.btnSearchInCG"), Nothing, "mnuFindCG.png", False, True, Nothing))
        csMenu.Items.Add(CreateStriptMenuItem("btnToolSpeak", FrResource.GetText("FrmMain.btnSpeakSelect"), Nothing, "btnToolSpeak.png", False, True, Nothing))
        csMenu.Items.Add(New ToolStripSeparator())
        csMenu.Items.Add(CreateStriptMenuItem("mnuHighLight", FrResource.GetText("FrmMain.btnHighLight"), Nothing, "btnHighLight.png", False, True, Nothing))
        csMenu.Items.Add(CreateStriptMenuItem("mnuRemoveHighLight", FrResource.GetText("FrmMain.btnRemoveHighLight"), Nothing, Nothing, False, True, Nothing))
        csMenu.Items.Add(CreateStriptMenuItem("mnuAddNote", FrResource.GetText("FrmMain.btnAddNote"), Nothing, Nothing, False, True, Nothing))
        csMenu.ResumeLayout()

        Me.htmlViewer.ContextMenuStrip = csMenu
    End Sub
#End Region

#Region "控件绑定 - Notify Icon 建立右键菜单 "

    ''' <summary>
    ''' Sets up the tray icon menu: activate, mouse capture toggle, a Tools submenu of four items,
    ''' about, the optional register item, help and exit.
    ''' </summary>
    Private Sub CreateNotifyIconMenu()
        Dim csSubMenu As ToolStripMenuItem
        Dim csMenu As New ContextMenuStrip
        csMenu.SuspendLayout()
        csMenu.Items.Add(
            CreateStriptMenuItem("btnActiveMe", FrResource.GetText("FrmMain.btnActiveMe"), Nothing, "mnuFindWord.png", False, True, Nothing))
        ' Unlike the other items, this one is also stored in the field btnMouseAuto1, so code
        ' elsewhere can reach it after the menu is built.
        btnMouseAuto1 = CreateStriptMenuItem(
        "btnMouseAuto", FrResource.GetText("FrmMain.btnMouseAuto"), Nothing, "btnMouseAuto.png", False, True, Nothing)
        csMenu.Items.Add(btnMouseAuto1)
        csSubMenu = CreateStriptMenuItem("btnTool",
                                         FrResource.GetText("FrmMain.btnTool"), "", Nothing, False, True, Nothing)
        csSubMenu.DropDownItems.Add(CreateStriptMenuItem("btnKeyToolBar",
                                                         FrResource.GetText("FrmMain.btnKeyToolBar"), Nothing,
                                                         "btnKeyToolBar.png", False, True, Nothing))
        csSubMenu.DropDownItems.Add(CreateStriptMenuItem("btnCusdic",
                                                         FrResource.GetText("FrmMain.btnListMng"), Nothing,
                                                         "btnCusdic.png", False, True, Nothing))
        csSubMenu.DropDownItems.Add(CreateStriptMenuItem("btnReview",
                                                         FrResource.GetText("FrmMain.btnReview"), Nothing,
                                                         "btnReview.png", False, True, Nothing))
        csSubMenu.DropDownItems.Add(CreateStriptMenuItem("btnOption",
                                                         FrResource.GetText("FrmMain.btnOption"), Nothing,
                                                         "btnOption.png", False, True, Nothing))
        csMenu.Items.Add(csSubMenu)
        csMenu.Items.Add(New ToolStripSeparator())
        csMenu.Items.Add(
            CreateStriptMenuItem("btnAbout", FrResource.GetText("FrmMain.btnAbout"), Nothing, Nothing, False, True, Nothing))
        ' The register item is added unless both conditions in this test hold.
        If FakeTimeleft = 820710 AndAlso myStatus.config.NET_Proxy_V = 0 Then
        Else
            csMenu.Items.Add(
                CreateStriptMenuItem("btnReg", FrResource.GetText("FrmMain.btnRegister"), Nothing, "btnReg.png", False, True, Nothing))
        End If
        csMenu.Items.Add(
            CreateStriptMenuItem("btnShowHelp", FrResource.GetText("FrmMain.btnShowHelp"), Nothing, "btnShowHelp.png",
                                 False, True, Nothing))
        csMenu.Items.Add(
            CreateStriptMenuItem("btnExit", FrResource.GetText("FrmMain.btnExit"), Nothing, Nothing, False, True, Nothing))
        csMenu.ResumeLayout()
        myNotifyIcon.ContextMenuStrip = csMenu
    End Sub
#End Region

#Region "添加菜单到 任务条  JumpList菜单"

    ''' <summary>
    ''' Adds taskbar jump list tasks: a website link, three sibling executables from the application
    ''' folder, a separator, and two tasks that relaunch the main executable with a capture
    ''' argument. Any exception is swallowed, so a failure leaves the program without a jump list
    ''' rather than stopping form setup.
    ''' </summary>
    Private Sub CreateJumpList()
        Try
            Dim objJumpMngr As New Windows7.DesktopIntegration.JumpListManager("Peldatia.Main.exe")
            Dim strAppPath = System.IO.Path.Combine(FrDBConstants.ApplicationPath, "Peldatia.Main.exe")
            AddHandler objJumpMngr.UserRemovedItems, AddressOf UserRemovedItem
            Dim objJlstLnk As New Windows7.DesktopIntegration.ShellLink
            objJlstLnk.Path = "http://www.dictionary-site.example"
            objJlstLnk.Title = "法语助手 官方网站"
            objJumpMngr.AddUserTask(objJlstLnk)


            objJlstLnk = New Windows7.DesktopIntegration.ShellLink
            objJlstLnk.Path = System.IO.Path.Combine(FrDBConstants.ApplicationPath, "ListMng.exe")
            objJlstLnk.Title = FrResource.GetText("FrmMain.btnListMng")
            objJlstLnk.WorkingDirectory = FrDBConstants.ApplicationPath
            ' Each tool's own executable supplies its icon.
            objJlstLnk.IconLocation = objJlstLnk.Path
            objJumpMngr.AddUserTask(objJlstLnk)

            objJlstLnk = New Windows7.DesktopIntegration.ShellLink
            objJlstLnk.Path = System.IO.Path.Combine(FrDBConstants.ApplicationPath, "Peldatia.FrKey.exe")
            objJlstLnk.Title = FrResource.GetText("FrmMain.btnKeyToolBar")
            objJlstLnk.WorkingDirectory = FrDBConstants.ApplicationPath
            objJlstLnk.IconLocation = objJlstLnk.Path
            objJumpMngr.AddUserTask(objJlstLnk)

            objJlstLnk = New Windows7.DesktopIntegration.ShellLink
            objJlstLnk.Path = System.IO.Path.Combine(FrDBConstants.ApplicationPath, "Parler.exe")
            objJlstLnk.Title = FrResource.GetText("Parler.Title")
            objJlstLnk.WorkingDirectory = FrDBConstants.ApplicationPath
            objJlstLnk.IconLocation = objJlstLnk.Path
            objJumpMngr.AddUserTask(objJlstLnk)


            objJumpMngr.AddUserTask(New Windows7.DesktopIntegration.Separator)


            objJlstLnk = New Windows7.DesktopIntegration.ShellLink
            objJlstLnk.Path = strAppPath
            objJlstLnk.WorkingDirectory = FrDBConstants.ApplicationPath
            ' The argument is passed on the command line to a new launch of the main executable,
            ' so these two tasks are handled by its startup argument parsing.
            objJlstLnk.Arguments = "EnableMouseCap"
            objJlstLnk.Title = "开启鼠标取词"
            objJumpMngr.AddUserTask(objJlstLnk)

            objJlstLnk = New Windows7.DesktopIntegration.ShellLink
            objJlstLnk.Path = strAppPath
            objJlstLnk.WorkingDirectory = FrDBConstants.ApplicationPath
            objJlstLnk.Arguments = "DisableMouseCap"
            objJlstLnk.Title = "暂停鼠标取词"
            objJumpMngr.AddUserTask(objJlstLnk)

            ' Nothing built above reaches the taskbar until Refresh commits the task list.
            objJumpMngr.Refresh()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Subscribed so the jump list manager has a handler for user removals; it takes no action.
    ''' </summary>
    Private Sub UserRemovedItem(sender As Object, e As Windows7.DesktopIntegration.UserRemovedItemsEventArgs)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Runs on every edit of the search box. The trimmed text is saved before the reentrancy guard,
    ''' so cbSearchTmp is current even when a refresh already in progress suppresses this one.
    ''' </summary>
    Private Sub cbSearch_TextChanged(sender As Object, e As EventArgs)
        Me.cbSearchTmp = cbSearch.Text.Trim()
        If myStatus.RefreshingList Then Exit Sub
        ' In CG mode the guard is not raised, and no case below matches CG, so only the text is
        ' stored.
        If (myStatus.BtnStatus <> FrmMainStatus.btnStatuses.CG) Then myStatus.RefreshingList = True
        If FrResource.EnableBig5 Then SystemCtrl.GetGB(cbSearchTmp)
        Select Case myStatus.BtnStatus
            Case FrmMainStatus.btnStatuses.HISTORY, FrmMainStatus.btnStatuses.ANNO, _
            FrmMainStatus.btnStatuses.StudyList, FrmMainStatus.btnStatuses.CustomList
                lbFillList(False)
                If myStatus.config.System_ShowToolTip Then
                    myToolTip.Show(FrResource.GetText("FrmMain.ToolTip_cbSearch1"), Me, 100, 80, 5000)
                End If
            ' Any dictionary mode falls back to DIC_Normal; RefreshDicList may switch it back to
            ' DIC_Blur when the text holds a wildcard.
            Case FrmMainStatus.btnStatuses.DIC_Blur, FrmMainStatus.btnStatuses.DIC_FullTxt, FrmMainStatus.btnStatuses.DIC_Normal
                myStatus.BtnStatus = FrmMainStatus.btnStatuses.DIC_Normal
                RefreshDicList()
            Case FrmMainStatus.btnStatuses.Translation
                ' Translation mode moves the ribbon to the dictionary tab before the list is
                ' rebuilt there.
                Me.ribbonTabDict.Checked = True
                myStatus.BtnStatus = FrmMainStatus.btnStatuses.DIC_Normal
                RefreshDicList()
            Case FrmMainStatus.btnStatuses.Refrence
                ' Reference mode starts an asynchronous lookup instead of filling the list here.
                wikiFetch.LibGetDicListAsync(cbSearchTmp)
        End Select
        myStatus.RefreshingList = False
    End Sub

#Region "搜索辅助函数 - DicList  "

    ''' <summary>
    ''' Wildcard listing. The positions are the 1-based InStr results for "?" and "*", where 0 means
    ''' absent. The While True block runs at most once and serves only as a block that can be exited
    ''' early.
    ''' </summary>
    Private Sub RefreshDicList_Blur(ByVal posCut1 As Integer, ByVal posCut2 As Integer)
        myStatus.BtnStatus = FrmMainStatus.btnStatuses.DIC_Blur
        Dim dbIDX As DBIndex
        Dim OneWord As String
        Dim firstRecordId As Integer
        Dim lbNode As LbLeftNode
        While True
            ' A lone wildcard would match the whole dictionary, so it gets a message node instead.
            If cbSearchTmp = "*" OrElse cbSearchTmp = "?" Then
                LBLeftAddNew(FrResource.GetText("FrmMain.Lists.Err0"), TreeNodeCategories.Message, Me.LbLeftModel_dicList.Root)
                Exit While
            ElseIf InStr(cbSearchTmp, "?*") > 0 OrElse InStr(cbSearchTmp, "*?") > 0 Then
                LBLeftAddNew(FrResource.GetText("FrmMain.Lists.Err1"), TreeNodeCategories.Message, Me.LbLeftModel_dicList.Root)
                Exit While
            End If
            ' Uses the earlier of the two wildcards as the cut. For example, with "ab*c?", q1=5
            ' and q2=3, so posCut1 becomes 3. If only "*" is present, posCut1 starts at 0 and
            ' takes posCut2.
            If (posCut2 > 0 AndAlso posCut2 < posCut1) OrElse posCut1 = 0 Then posCut1 = posCut2
            ' Because the position is 1-based, this keeps only the literal prefix before the
            ' wildcard: "cha*" gives "cha".
            OneWord = cbSearchTmp.Substring(0, posCut1 - 1)
            Me.DicFetch.MainDataBase.GetDicIdx(OneWord, False, dbIDX)
            firstRecordId = dbIDX.RecordId
            If OneWord = Nothing OrElse OneWord.ToLower = "z" Then
                ' No upper bound can be formed by bumping the letter after "z", so the index
                ' position of "zzz" ends the range instead.
                Me.DicFetch.MainDataBase.GetDicIdx("zzz", False, dbIDX)
            Else
                ' The upper bound is the prefix with its last character incremented: "cha" becomes
                ' "chb". Every word starting with "cha" therefore lies between the two record ids.
                Me.DicFetch.MainDataBase.GetDicIdx((OneWord.Substring(0, OneWord.Length - 1) & ChrW(Asc(OneWord.Substring(OneWord.Length - 1, 1)) + 1)), False, dbIDX)
            End If
            lbNode = New LbLeftNode("模糊搜索")
            lbNode.IsExpanded = True
            Me.LbLeftModel_dicList.Nodes.Add(lbNode)
            ' Scans the record range and keeps words that match the pattern under VB's Like
            ' operator. The group is capped at 36 matches, and the scan stops as soon as the group
            ' passes 35.
            For jj = firstRecordId To dbIDX.RecordId
                dbIDX = Me.DicFetch.MainDataBase.GetDicIdx(jj)
                If dbIDX.Word Like cbSearchTmp Then
                    LBLeftAddNew(dbIDX, -1, lbNode)
                End If
                If lbNode.Nodes.Count > 35 Then Exit While
            Next
            Exit While
        End While
    End Sub

    ''' <summary>
    ''' Scroll-up support for the normal dictionary list. Once the group holds more than 80 items,
    ''' nothing more is prepended.
    ''' </summary>
    Private Sub DicList_GetPrevoius()
        If myStatus.BtnStatus = FrmMainStatus.btnStatuses.DIC_Normal Then
            If LbLeftModel_dicList.Nodes(0).Nodes.Count > 80 Then Exit Sub
            If Not LbLeftModel_dicList.Nodes Is Nothing And LbLeftModel_dicList.Nodes.Count <> 0 Then
                Dim selIndex As Integer = 0
                If Not LbLeft.SelectedNode Is Nothing Then selIndex = LbLeft.SelectedNode.Index
                ' Only when the selection is on the top row, or there is no selection, is the
                ' record just before the current first word fetched and put on top. RecordId 1 has
                ' no predecessor, so nothing is added in that case.
                If selIndex = 0 Then
                    Dim _LbLeftNode As LbLeftNode = LbLeftModel_dicList.Nodes(0).Nodes(0)
                    If _LbLeftNode.dbIdx.RecordId > 1 Then
                        Dim DBIdx As DBIndex = Me.DicFetch.GetDicIdx(_LbLeftNode.dbIdx.RecordId - 1, _LbLeftNode.dbIdx.LibID)
                        Dim lbNode As New LbLeftNode(DBIdx, TreeNodeCategories.ListWord)
                        LbLeftModel_dicList.Nodes(0).Nodes.Insert(0, lbNode)
                    End If
                End If
                ' Moves the selection up one row; after an insert, that lands on the new top row.
                LbLeft.NavigateBackword(1)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Collects the records that follow DBIdx to fill the list up to MaxLbNum. The loop runs
    ''' MaxLbNum - count + 1 times: with MaxLbNum 40 and 5 existing nodes, it fetches at most 36
    ''' records.
    ''' </summary>
    Private Function GetDicList(ByVal DBIdx As DBIndex) As List(Of DBIndex)
        Dim lb As New List(Of DBIndex)
        For i = 0 To Me.myStatus.MaxLbNum - LbLeftModel_dicList.Nodes(0).Nodes.Count
            DBIdx = Me.DicFetch.GetDicIdx(DBIdx.RecordId + 1, DBIdx.LibID)
            ' The end of the dictionary shows up as Nothing or an empty word and stops the fetch
            ' early.
            If DBIdx Is Nothing OrElse DBIdx.Word = String.Empty Then Exit For
            lb.Add(DBIdx)
        Next
        ' Custom dictionary words are requested using the search text and the last record reached,
        ' or Nothing if the fetch ran out. They are then merged in, and the whole list is
        ' re-sorted by word.
        Dim myIDX As List(Of String) = myCustomize.GetCusWordList(cbSearchTmp, If(DBIdx Is Nothing, Nothing, DBIdx.Word))
        If Not myIDX Is Nothing Then
            For Each x In myIDX
                lb.Add(New DBIndex(DBEnums.RecordItem_TYPE.CUSTOMDIC_Item, x))
            Next
            lb.Sort(New DBIndex.DbIdxWordIComparable())
        End If
        Return lb
    End Function

    ''' <summary>
    ''' Adds conjugation hints when the typed text may be a conjugated verb form. Nothing is added
    ''' when the top row equals the text ignoring accents and the text is also an exact main
    ''' dictionary word.
    ''' </summary>
    Private Sub DicList_InsertCGItem()
        Dim dbIdx As DBIndex = Nothing
        If IndexOprt.MyCompare(IndexOprt.RemoveAccentForIdx(Me.LbLeftModel_dicList.Nodes(0).Nodes(0).Text), IndexOprt.RemoveAccentForIdx(cbSearchTmp)) = 0 AndAlso _
            Me.DicFetch.MainDataBase.GetDicIdx(cbSearchTmp, True, dbIdx) Then Exit Sub
        Dim cgTMPIDX As DBIndex = Me.cgFetch.FindCG(cbSearchTmp)
        If cgTMPIDX IsNot Nothing Then
            Dim tenseTypes As New List(Of String)
            Dim verbs As List(Of String) = Me.cgFetch.GetCGOrgVerb(cgTMPIDX, tenseTypes, False)
            Dim tmpLbNode As LbLeftNode
            Dim tmpDBIDX As DBIndex
            ' Each dictionary-known infinitive is inserted at position 0, so hints end up above
            ' earlier rows, in reverse order of the verbs list.
            For i = 0 To verbs.Count - 1
                tmpDBIDX = Nothing
                If Me.DicFetch.GetDicIdx(verbs(i), False, tmpDBIDX, False) Then
                    tmpLbNode = New LbLeftNode
                    tmpLbNode.Text = tmpDBIDX.Word + " - 变位提示"
                    ' tenseTypes runs parallel to verbs; the tense line is added only when
                    ' tenses were returned.
                    If tenseTypes.Count > 0 Then
                        tmpLbNode.Text += (vbCrLf & "时态：" & tenseTypes(i))
                    End If
                    tmpLbNode.dbIdx = tmpDBIDX
                    tmpLbNode.Category = TreeNodeCategories.ListWord
                    tmpLbNode.FontColor = Color.FromArgb(67, 143, 101)
                    tmpLbNode.TooTipText = "按F3查看详细变位说明"
                    LbLeftModel_dicList.Nodes(0).Nodes.Insert(0, tmpLbNode)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Phrase hints, only for text containing a space. The nearest phrase record is added, then up
    ''' to three following phrase records whose index contains the text. The scan stops at the first
    ''' record that does not match.
    ''' </summary>
    Private Sub InsertPhrase()
        If cbSearchTmp.Contains(" ") = False Then Exit Sub
        Dim DBIdxTmp As DBIndex, DBidx2 As DBIndex
        Dim DBIdx3 As DBIndex
        Me.DicFetch.PhraseFetch.GetDicIdx(cbSearchTmp, False, DBIdxTmp)
        ' Phrases that are also main dictionary words are left out to avoid duplicates; RecordType
        ' Phrase_Item marks a phrase node.
        If Not Me.DicFetch.GetDicIdx(DBIdxTmp.Word, False, DBidx2, False) Then
            DBIdxTmp.RecordType = DBEnums.RecordItem_TYPE.Phrase_Item
            LBLeftAddNew(DBIdxTmp, 0, Me.LbLeftModel_dicList.Nodes(0))
        End If
        Dim count As Integer = 1
        While True
            DBIdx3 = Me.DicFetch.PhraseFetch.GetDicIdx(DBIdxTmp.RecordId + count)
            If DBIdx3.Idx IsNot Nothing AndAlso DBIdx3.Idx.Contains(cbSearchTmp) Then
                If Not Me.DicFetch.GetDicIdx(DBIdx3.Word, False, DBidx2, False) Then
                    DBIdx3.RecordType = DBEnums.RecordItem_TYPE.Phrase_Item
                    LBLeftAddNew(DBIdx3, 0, Me.LbLeftModel_dicList.Nodes(0))
                End If
            Else
                Exit Sub
            End If
            count += 1
            If count > 3 Then Exit Sub
        End While
    End Sub

    ''' <summary>
    ''' Suggests base forms produced by stripping word endings from the typed text, labelled with
    ''' the info each one carries. Candidates equal to the lowercased text are skipped. Only
    ''' candidates found exactly in the main dictionary are shown.
    ''' </summary>
    Private Sub DicList_InsertNormalizedItem(ByVal firstCandidateWord As String)
        Dim DicListExactWord As List(Of NormalizeItem) = IndexOprt.RemoveWordEnds(cbSearchTmp)
        Dim lbitem As LbLeftNode
        For Each word As NormalizeItem In DicListExactWord  ''每一个ExactWord的倒推...
            If cbSearchTmp.ToLower <> word.Word Then
                Dim dbIdx As DBIndex = Nothing
                If Me.DicFetch.MainDataBase.GetDicIdx(word.Word, True, dbIdx) Then
                    Dim dbIDXChk As DBIndex = dbIdx
                    ' Adds up to five consecutive records that share the candidate's accent-free
                    ' index, such as words differing only in accents. It stops at the first record
                    ' whose index differs.
                    For i As Integer = 1 To 5  ''根据此单词出现5个计算
                        lbitem = New LbLeftNode  ''创建一个新的LbLeft
                        lbitem.Text = dbIDXChk.Word & " - " & word.Ifo
                        lbitem.dbIdx = dbIDXChk
                        lbitem.Category = TreeNodeCategories.ListWord
                        ' Because each node goes in at a fixed position, several suggestions
                        ' appear in reverse order.
                        If IndexOprt.RemoveAccentForIdx(firstCandidateWord) = IndexOprt.RemoveAccentForIdx(cbSearchTmp) Then
                            lbitem.FontColor = Color.Gray
                            LbLeftModel_dicList.Nodes(0).Nodes.Insert(1, lbitem)  ''Node(1) 被占用 防止 出现 [完全]搜索
                        Else
                            lbitem.FontColor = Color.FromArgb(58, 93, 143)
                            LbLeftModel_dicList.Nodes(0).Nodes.Insert(0, lbitem)  ''加入主节点
                        End If
                        dbIDXChk = Me.DicFetch.MainDataBase.GetDicIdx(dbIdx.RecordId + i)
                        If Not dbIDXChk.Idx = IndexOprt.RemoveAccentForIdx(word.Word) Then Exit For
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends a "search" request node only when the first match differs from the typed text,
    ''' ignoring accents. It is added after the head items but before the following words that
    ''' GetDicList supplies.
    ''' </summary>
    Private Sub DicList_InsertDoFullSearchItem(ByVal firstCandidateWord As String)
        Dim DBIDX As DBIndex
        Dim LbItem As LbLeftNode
        If IndexOprt.RemoveAccentForIdx(firstCandidateWord) = IndexOprt.RemoveAccentForIdx(cbSearchTmp) Then Exit Sub
        ' A DIC_Item index of the typed text; the node's Search category marks it as a search
        ' request rather than a word.
        DBIDX = New DBIndex(DBEnums.RecordItem_TYPE.DIC_Item, cbSearchTmp)
        LbItem = New LbLeftNode
        LbItem.Text = "搜索 " & DBIDX.Word
        LbItem.dbIdx = DBIDX
        LbItem.Category = TreeNodeCategories.Search
        LbItem.FontColor = Color.Gray
        LbItem.TooTipText = FrResource.GetText("FrmMain.AdvSearch2")
        LbLeftModel_dicList.Nodes(0).Nodes.Add(LbItem)
    End Sub

    ''' <summary>
    ''' Rebuilds the dictionary list. BeginUpdate is paired with EndUpdate on every exit path, so
    ''' the tree is never left suspended.
    ''' </summary>
    Private Sub RefreshDicList()
        If cbSearchTmp = Nothing Then Exit Sub
        Dim q1, q2 As Integer
        ' Lowercasing here means the wildcard matching and the exact-word comparisons in the
        ' helpers all see lowercase text.
        cbSearchTmp = cbSearchTmp.ToLower
        LbLeft.BeginUpdate()
        Me.LbLeftModel_dicList.Nodes.Clear()
        q1 = InStr(cbSearchTmp, "?")  ''查找模糊搜索
        q2 = InStr(cbSearchTmp, "*")
        If q1 > 0 OrElse q2 > 0 Then
            RefreshDicList_Blur(q1, q2)
            LbLeft.EndUpdate()
            Exit Sub
        End If
        Dim dbFirstOne As DBIndex = Nothing  '' 第一个单词
        Me.DicFetch.GetDicIdx(cbSearchTmp, True, dbFirstOne, False)
        ' With no match at all, the cleared list stays empty.
        If dbFirstOne Is Nothing Then LbLeft.EndUpdate() : Exit Sub

        Dim lbNode = New LbLeftNode(FrResource.GetText("FrmMain.Lists.lbDic"))
        lbNode.IsExpanded = True
        LbLeftModel_dicList.Root.Nodes.Add(lbNode)
        ' Order matters. Phrases are added to the group before the first match.
        ' DicList_InsertCGItem reads the group's first row, so it has to run after at least one
        ' row exists. GetDicList sizes its fetch from the current row count, so it runs last.
        InsertPhrase()

        LBLeftAddNew(dbFirstOne, -1, lbNode)
        DicList_InsertNormalizedItem(dbFirstOne.Word)
        DicList_InsertCGItem()
        DicList_InsertDoFullSearchItem(dbFirstOne.Word)
        ''GetDicList填充 LbLeft_Dic 的Node
        Dim DicListNext As List(Of DBIndex) = GetDicList(dbFirstOne)
        For p = 0 To DicListNext.Count - 1
            LBLeftAddNew(DicListNext(p), -1, lbNode)
        Next

        LbLeft.EndUpdate()
    End Sub

    ''' <summary>
    ''' Adds a text-only row, such as a message, with an empty DBIndex rather than Nothing.
    ''' </summary>
    Private Sub LBLeftAddNew(ByVal Word As String, ByVal _category As Peldatia.FrDataBase.TreeNodeCategories, ByVal _parentNode As Node)
        Dim lbi = New LbLeftNode
        lbi.Category = _category
        lbi.dbIdx = New DBIndex
        lbi.Text = Word
        _parentNode.Nodes.Add(lbi)
    End Sub

    ''' <summary>
    ''' Adds a dictionary row. Conjugation records become Tense rows whose caption and tooltip come
    ''' from their conjugation category, and they return before the Big5 step. Custom dictionary
    ''' words get a tag suffix and green text.
    ''' </summary>
    Private Sub LBLeftAddNew(ByVal _dbIDX As DBIndex, ByVal RatingColor As Integer, ByVal _parentNode As Node)
        Dim lbi = New LbLeftNode
        lbi.dbIdx = _dbIDX
        lbi.Text = _dbIDX.Word
        If _dbIDX.IsCg Then
            lbi.Category = TreeNodeCategories.Tense
            Dim tmpIdx As Integer = Me.cgFetch.GetCgListIdx(_dbIDX.RecordType)
            lbi.TooTipText = cgFetch.CGCategoryList(tmpIdx).ToString
            lbi.Text += " (" & cgFetch.CgToolTip(tmpIdx) & ")"
            _parentNode.Nodes.Add(lbi)
            Exit Sub
        End If
        lbi.Category = TreeNodeCategories.ListWord
        If _dbIDX.RecordType = DBEnums.RecordItem_TYPE.CUSTOMDIC_Item Then
            lbi.Text = _dbIDX.Word & FrResource.GetText("Customize.CusdicTag")
            lbi.FontColor = Color.Green
        End If
        If FrResource.EnableBig5 Then SystemCtrl.GetBig5(lbi.Text)
        _parentNode.Nodes.Add(lbi)
    End Sub

    ''' <summary>
    ''' Confirms a search. The text is pushed to the top of the combo's history, and no check is
    ''' made for duplicates.
    ''' </summary>
    Private Sub BeginSearch()
        If Me.cbSearchTmp = Nothing Then Exit Sub
        Me.cbSearch.Items.Insert(0, Me.cbSearchTmp)
        Select Case myStatus.BtnStatus
            Case FrmMainStatus.btnStatuses.CG
                tbCGEnterPressed(True)
            Case FrmMainStatus.btnStatuses.HISTORY
                If LbLeft.Root.Nodes.Count > 0 AndAlso LbLeft.Root.Nodes(0).Nodes.Count > 0 Then LbLeft.Root.Nodes(0).Nodes(0).IsSelected = True
            Case Else
                tbDicEnterPressed()
        End Select
        ' Selecting the whole text lets the next keystroke replace the query.
        cbSearch.SelectionStart = 0
        cbSearch.SelectionLength = cbSearchTmp.Length
    End Sub

    ''' <summary>
    ''' If nothing is selected, selects the first row of the first group so the list shows a current
    ''' word.
    ''' </summary>
    Private Sub tbDicEnterPressed()
        If LbLeftModel_dicList.Nodes.Count = 0 Then Exit Sub
        If LbLeft.SelectedNode Is Nothing Then
            If LbLeft.Root.Nodes(0).Nodes.Count > 0 Then LbLeft.Root.Nodes(0).Nodes(0).IsSelected = True
        End If
    End Sub

#End Region


End Class
