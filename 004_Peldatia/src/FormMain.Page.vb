' Drives the main window's HTML result pane and its left-hand word tree. Link clicks in the pane
' are intercepted in Html_BeforeNavigate and turned into dictionary lookups, CG lookups or in-app
' commands such as speaking, rating a study item or choosing a thumbnail. When a page finishes
' loading, the ready-state handler applies the pending annotation, rating, highlighting, font size
' and thumbnail, then signals canPostAsyncData. Results that arrive later from online dictionaries
' and wiki searches are merged into the page and tree by the async update methods. lbFillList
' rebuilds the tree for the history, study, today and favourite lists, and lbFillSortedList groups
' the entries by date, name or rating.
Imports System.Threading
Imports System.Web
Imports peldatia.Html
Imports PeldaTia.FrDataBase
Imports System.Media
Imports System.ComponentModel
Imports DevComponents.Tree
Imports DevComponents.DotNetBar
Imports System.Drawing
Imports DevComponents.DotNetBar.Controls
Imports System.Threading.Thread
Imports Tessnet2
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.IO
Imports Microsoft.Win32

Partial Public Class FormMain
    Inherits DevComponents.DotNetBar.RibbonForm

    ''' <summary>
    ''' Picks the text to read aloud from the current mode. In CG mode it speaks text generated from
    ''' the current CG data; in every other mode it speaks the last search text in cbSearchTmp.
    ''' </summary>
    Public Sub SpeakWordBtnClicked()
        If myStatus.BtnStatus = FrmMainStatus.btnStatuses.CG Then
            TTSSpeak(cgFetch.CG_GenerateSpeak(cgFetch.currentCGData))
        Else
            TTSSpeak(cbSearchTmp)
        End If
    End Sub

    ''' <summary>
    ''' 提示及链接在左边显示处理过程
    ''' </summary>
    Private Sub Html_BeforeNavigate(ByVal s As Object, ByVal e As BeforeNavigateEventArgs) Handles htmlViewer.BeforeNavigate
        e.Cancel = True ' 先取消
        Dim url As String = e.Target.Replace("about:blank", "").ToLower()
        ' Passing Nothing as the replacement removes the error-page prefix the browser adds for
        ' unknown protocols, which leaves the custom scheme text at the front.
        url = url.Replace("res://ieframe.dll/unknownprotocol.htm#", Nothing)

        ' Anything shorter than six characters cannot hold a six-character scheme, so the method
        ' returns with navigation still cancelled.
        If url.Length < 6 Then
            Exit Sub
        End If

        e.Cancel = True

        url = url.Replace("about:", "").ToLower()
        If url.EndsWith("/") Then url = url.TrimEnd("/"c)
        ' Checked again: "dic://" or "about:x" is shorter than a scheme once stripped.
        If url.Length < 6 Then Exit Sub
        Select Case url.Substring(0, 6)
            Case "dic://"
                NavigateDic(HttpUtility.UrlDecode(url.Substring(6)).Trim)
            Case "cg_://", "cga://"
                NavigateCG(url.Substring(6).Replace("%20", " ").Replace(ChrW(1) & ChrW(1), "").Trim, True)
            Case "about:", "oln://"
                ' For this branch the word is decoded by SystemCtrl.DecodeUrl and wrapped in a
                ' DBIndex as a dictionary item. The other dictionary path passes a plain string.
                Dim sw As String = SystemCtrl.DecodeUrl(url.Substring(6).Replace("%20", " ").Replace(ChrW(1) & ChrW(1), "").Trim)
                NavigateDic(New DBIndex(DBEnums.RecordItem_TYPE.DIC_Item, sw))
            Case "cmd://"
                e.Cancel = False
                Select Case url.Substring(6)
                    Case "links"
                        Me.ribbonTabWiki.RaiseClick()
                        ' Expands the third root node of the left tree after switching to the wiki
                        ' tab.
                        LbLeft.Root.Nodes(2).Expand()
                    Case "addnote"
                        AddNote()
                    Case "showhelp"
                        SystemCtrl.ShellStart("help.chm")
                    Case "speak"
                        SpeakBtnClicked(False)
                    Case "speakword"
                        SpeakWordBtnClicked()
                    Case "speakcg"
                        SpeakWordBtnClicked()
                    Case "extradic"
                        btnOptionClickEvent("btnDicLibs")
                    Case "changeprob"
                        btnOptionClickEvent(Nothing)
                    ' Each studyflagN link passes its digit N (0 to 5) as the new rating of the
                    ' current entry. The rating is shown in htmlViewer and reported through the
                    ' notify icon.
                    Case "studyflag0"
                        myCustomize.UpdateStudyListRating(myStatus.CurrentIdx, 0, htmlViewer, Me.myNotifyIcon)
                    Case "studyflag1"
                        myCustomize.UpdateStudyListRating(myStatus.CurrentIdx, 1, htmlViewer, Me.myNotifyIcon)
                    Case "studyflag2"
                        myCustomize.UpdateStudyListRating(myStatus.CurrentIdx, 2, htmlViewer, Me.myNotifyIcon)
                    Case "studyflag3"
                        myCustomize.UpdateStudyListRating(myStatus.CurrentIdx, 3, htmlViewer, Me.myNotifyIcon)
                    Case "studyflag4"
                        myCustomize.UpdateStudyListRating(myStatus.CurrentIdx, 4, htmlViewer, Me.myNotifyIcon)
                    Case "studyflag5"
                        myCustomize.UpdateStudyListRating(myStatus.CurrentIdx, 5, htmlViewer, Me.myNotifyIcon)
                    Case "thumbnail_select"
                        Dim selector As New ThumbnailSelector(myStatus.CurrentIdx.Word, DicFetch)
                        ' OK means an image was chosen: the thumbnail is reloaded and the choice
                        ' is reported to the image service. No means the user removed it, so the
                        ' slot is emptied. Any other result changes nothing.
                        Dim r = selector.ShowDialog()
                        If r = DialogResult.OK Then
                            LoadThumbnail()
                            Dim url_weight = "http://api.wordimages.example/api/v2/dicts/image/updateweight?id=@id&word=@word&lang=fr"
                            ' The selected image id and the URL-encoded current word are
                            ' substituted into the request template.
                            url_weight = url_weight.Replace("@id", selector.selectedImageId).Replace("@word", HttpUtility.UrlEncode(myStatus.CurrentIdx.Word))
                            ' The weight update is queued with BeginInvoke, so this handler
                            ' returns before the download runs.
                            Me.BeginInvoke(New SystemCtrl.DownloadWebDataSyncDelegate(AddressOf DownloadWebDataString), url_weight)
                        ElseIf r = DialogResult.No Then
                            ClearThumbnail()
                        End If
                    Case "dotrans"
                        DoTranslation()

                    Case "dotrans_read"
                        DoTransRead()

                    Case "dotrans_readresult"
                        DoTransReadResult()
                    Case "dotrans_savesound"
                        DoTransSaveMp3()

                    Case Else
                        ' Any other command is checked for a "tresor" keyword at positions 6 to
                        ' 11. Whatever follows it is handed to DicFetch as a setting string.
                        If url.Substring(6, 6) = "tresor" Then
                            DicFetch.SetTresorSetting(url.Substring(12))
                        End If
                End Select

            Case Else
                ' Links with no recognised scheme are allowed to navigate normally.
                e.Cancel = False
        End Select
    End Sub
    Private Sub htmlViewer_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles htmlViewer.KeyDown
        ' Ctrl+T only starts a translation while the window is in Translation mode. In any other
        ' mode the key press is ignored here.
        If myStatus.BtnStatus = FrmMainStatus.btnStatuses.Translation AndAlso e.KeyData = (Keys.T Or Keys.Control) Then
            DoTranslation()
        End If
    End Sub

    Private Sub htmlViewer_ReadyStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles htmlViewer.ReadyStateComplete
        ' NeedRefreshAnno works as a one-shot flag. It is cleared straight away, so the per-entry
        ' work below runs once per loaded entry, not on every ready-state event.
        If myCustomize.NeedRefreshAnno AndAlso myStatus.CurrentIdx IsNot Nothing Then
            pFoundWordCount += 1
            myCustomize.NeedRefreshAnno = False
            ' The stored study rating is pushed into the page first, then the annotation is drawn.
            htmlViewer.SetStudyRating(myCustomize.SqlGetStudyListItemRating(myStatus.CurrentIdx))

            myCustomize.ShowAnno(myStatus.CurrentIdx, htmlViewer)

            If myStatus.CurrentIdx.RecordType = DBEnums.RecordItem_TYPE.DIC_Item Then
                ' Dictionary entries highlight the looked-up word. Full-text searches additionally
                ' highlight the search string.
                htmlViewer.FindWordAndHighLight(myStatus.CurrentIdx.Word)
            End If
            If myStatus.BtnStatus = FrmMainStatus.btnStatuses.DIC_FullTxt Then
                htmlViewer.FindWordAndHighLight(myStatus.FullTxtStr)
            End If
            ' Signals canPostAsyncData now that the page and its placeholders exist, so
            ' asynchronous results waiting on it can be inserted.
            canPostAsyncData.Set()
            ' Translation pages get no thumbnail.
            If myStatus.BtnStatus <> FrmMainStatus.btnStatuses.Translation Then LoadThumbnail()
        End If
        ' Ten is treated as the page's base size, so the font is only changed when the configured
        ' size differs from it.
        If myStatus.config.System_FontSize <> 10 Then
            htmlViewer.changeFontSize(myStatus.config.System_FontSize)
        End If

        ' Outside Translation and Refrence modes, focus returns to the search box with all its
        ' text selected, so typing replaces the previous word at once.
        If myStatus.BtnStatus <> FrmMainStatus.btnStatuses.Translation AndAlso myStatus.BtnStatus <> FrmMainStatus.btnStatuses.Refrence Then
            cbSearch.SelectionStart = 0
            cbSearch.SelectionLength = cbSearch.Text.Length
            cbSearch.Focus()
        End If
    End Sub

    Private Sub htmlViewer_OnDbClickNav(ByVal s As String) Handles htmlViewer.OnDbClickNav
        NavigateDic(s)
    End Sub

    Friend Sub LoadHtml(ByVal s As String)
        htmlViewer.LoadHtml(s)
    End Sub

    Private Sub LoadThumbnail()
        If Me.DicFetch.MainDataBase IsNot Nothing AndAlso Me.DicFetch.ExpOrderList.Contains(DicLibsBase.MainDB.IMAGE) Then
            ' Thumbnails are cached as files in the "thumbs" folder under the user data path, with
            ' the word itself as the file name.
            Dim path = IO.Path.Combine(FrDBConstants.myUserAppDataPath, "thumbs\") & myStatus.CurrentIdx.Word
            If File.Exists(path) Then
                ' A random query token gives the image URL a different value on each load, so a
                ' newly downloaded file is shown rather than an earlier image for the same path.
                Dim r As New Random
                ' set inner HTML after thumbnail is loaded
                htmlViewer.SetInnerHTML("word-thumbnail-image", _
                    "<a href=""cmd://thumbnail_select""> <img class=""word-thumbnail-image"" src=""file://@path?t=@token""/></a>".Replace("@path", path).Replace("@token", r.Next.ToString))
            Else
                ' When no cached file exists, DownloadThumbnailFileSync is started through the
                ' delegate's BeginInvoke so it runs asynchronously and does not block the UI
                ' thread.
                Dim m = New MethodInvoker(AddressOf DownloadThumbnailFileSync)
                m.BeginInvoke(Nothing, Nothing)
            End If
        End If
    End Sub

    Private Sub ClearThumbnail()
        ' Empties the thumbnail element in the page.
        htmlViewer.SetInnerHTML("word-thumbnail-image", "")
    End Sub

    ''' <summary>
    ''' Handles a finished online-dictionary result; the sender must be an OnlineDicData. Its
    ''' Explain HTML replaces the page element whose id is its Uuid.
    ''' </summary>
    Private Sub HtmlViewer_UpdateAsyncExp(ByVal sender As Object, ByVal e As EventArgs)
        Dim p As OnlineDicData = CType(sender, OnlineDicData)
        htmlViewer.SetInnerHTML(p.Uuid, p.Explain)
        If LbLeft.SelectedNode IsNot Nothing Then
            Dim node As LbLeftNode = CType(LbLeft.SelectedNode.Tag, LbLeftNode)
            ' If the selected tree node is not itself an online-dictionary node, its parent is
            ' tried instead. This lets a selected child still receive the new section.
            If node IsNot Nothing AndAlso node.Category <> TreeNodeCategories.OnlineDic_txt AndAlso node.Category <> TreeNodeCategories.OnlineDicList Then
                node = CType(LbLeft.SelectedNode.Parent.Tag, LbLeftNode)
            End If
            If node IsNot Nothing AndAlso (node.Category = TreeNodeCategories.OnlineDic_txt OrElse node.Category = TreeNodeCategories.OnlineDicList) Then
                ' The section is added to the left tree only when an online-dictionary node was
                ' found. Otherwise only the page is updated.
                lbleft_InsertExpNode(node, p.LibID, p.SectionName, p.DivIDName)
            End If
        End If

        ' Some results carry a script, which is run in the page after the HTML has been inserted.
        If p.Script <> Nothing Then
            htmlViewer.ExecScript(p.Script)
        End If
    End Sub

    Private Sub UpdateAsyncWikiList(ByVal lists As List(Of String))
        ' Wiki results are ignored unless the window is still in Refrence mode. This drops lists
        ' that arrive after the user has switched modes.
        If myStatus.BtnStatus = FrmMainStatus.btnStatuses.Refrence Then
            Dim nodeRoot As Aga.Controls.Tree.Node = LbLeftModel_Ref.Nodes(0)
            ' The first root node's children are replaced by one WikiText node per title, in the
            ' order received.
            nodeRoot.Nodes.Clear()
            For Each ss_ As String In lists
                Dim wiki As New LbLeftNode()
                wiki.Text = ss_
                wiki.Category = TreeNodeCategories.WikiText
                nodeRoot.Nodes.Add(wiki)
            Next
            ' auto select first
            If wikiFetch.AutoSelectFirst AndAlso lists.Count > 0 Then
                ' Selecting the first child triggers loading of that article, but only when
                ' auto-select is enabled and at least one title came back.
                LbLeft.Root.Nodes(0).Nodes(0).IsSelected = True
            End If
        End If
    End Sub

    Friend Sub lbFillList(ByVal ClearFilter As Boolean)
        ' Relies on the enum order: only StudyList and the statuses that follow it own a left
        ' list.
        If myStatus.BtnStatus < FrmMainStatus.btnStatuses.StudyList Then Exit Sub

        If Not panelLeftFrame.Visible Then
            ShowLeftPanel()
        End If
        ' RefreshingList stays True while the tree is rebuilt, and BeginUpdate and EndUpdate wrap
        ' the changes so the control redraws once.
        myStatus.RefreshingList = True
        LbLeft.BeginUpdate()
        LbLeftModel_dicList.Nodes.Clear()
        Dim listType As CustomizeSQL.CustomizeListType
        Select Case myStatus.BtnStatus
            Case FrmMainStatus.btnStatuses.HISTORY
                listType = CustomizeSQL.CustomizeListType.HistoryList
            Case FrmMainStatus.btnStatuses.StudyList
                listType = CustomizeSQL.CustomizeListType.StudyList
            Case FrmMainStatus.btnStatuses.ANNO
                listType = CustomizeSQL.CustomizeListType.TodayList
            Case FrmMainStatus.btnStatuses.CustomList
                listType = CustomizeSQL.CustomizeListType.FavoriteList
        End Select
        ' The list comes back already sorted by the configured sort type. The branches below only
        ' group it.
        Dim mySortedList As List(Of CustomizeListItemSQL) = myCustomize.GetSortedList(listType, myStatus.config.System_LeftListSortType)
        ' Without search text, or when ClearFilter is set, the full grouped view is built.
        ' Otherwise a single node collects only the words that IndexOprt.IsSimilar matches against
        ' the search text.
        If cbSearchTmp = Nothing OrElse ClearFilter Then ' 不筛选
            lbFillSortedList(mySortedList)
        Else
            Dim node As New LbLeftNode("筛选 " & cbSearchTmp & " 开头的单词")
            For i As Integer = 0 To mySortedList.Count - 1
                If IndexOprt.IsSimilar(mySortedList(i).Word, cbSearchTmp) Then
                    LBLeftAddNew(mySortedList(i).dbidx, mySortedList(i).Rating, node)
                End If
            Next
            ' The filter node is added only if it found something, so a search with no matches
            ' leaves the tree empty.
            If node.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(node)
        End If

        LeftPanelBar.Refresh()
        LbLeft.ExpandAll()
        LbLeft.EndUpdate()
        myStatus.RefreshingList = False
    End Sub
    Private Sub lbFillSortedList(ByVal mySortedList As List(Of CustomizeListItemSQL))
        ' Sort type 0 groups by age, 1 by name and 2 by rating. Any other value leaves the tree
        ' empty.
        Dim sortType As Integer = myStatus.config.System_LeftListSortType
        If sortType = 0 Then ' by adddate
            ' In StudyList mode each study category gets its own subtree. In other modes the first
            ' pass adds the groups to the root and Exit For ends the loop. As a result, category
            ' membership is never checked there, and nothing is shown if there are no categories.
            For Each sc As StudyCategoryItemSQL In myCustomize.StudyCategory
                Dim node0 As New LbLeftNode("今天")
                Dim node1 As New LbLeftNode("昨天")
                Dim node2 As New LbLeftNode("本周")
                Dim node3 As New LbLeftNode("本月")
                Dim node4 As New LbLeftNode("更早")
                For index0 As Integer = 0 To mySortedList.Count - 1

                    ' Tombstoned items are skipped. Outside StudyList mode every item passes the
                    ' category test.
                    If Not mySortedList(index0).Tombstone AndAlso (myStatus.BtnStatus <> FrmMainStatus.btnStatuses.StudyList OrElse mySortedList(index0).CategoryTag.Contains(sc.CategoryId)) Then
                        Dim nde As LbLeftNode
                        Dim days As TimeSpan = Now.Subtract(mySortedList(index0).ItemAddtime)
                        ' Age buckets are under 1 day, under 3 days, under 7 days, under 30 days,
                        ' then older. For example, an item added 2.5 days ago fails the first test
                        ' and lands in node1; one added 10 days ago lands in node3.
                        If days.TotalDays < 1 Then
                            nde = node0
                        ElseIf days.TotalDays < 3 Then
                            nde = node1
                        ElseIf days.TotalDays < 7 Then
                            nde = node2
                        ElseIf days.TotalDays < 30 Then
                            nde = node3
                        Else
                            nde = node4
                        End If
                        LBLeftAddNew(mySortedList(index0).dbidx, mySortedList(index0).Rating, nde)
                    End If

                Next

                If myStatus.BtnStatus = FrmMainStatus.btnStatuses.StudyList Then
                    Dim rootNode As New LbLeftNode(sc.Name)

                    ' Empty buckets are left out, and a category node is added only if at least
                    ' one of its buckets has items.
                    If node0.Nodes.Count > 0 Then rootNode.Nodes.Add(node0)
                    If node1.Nodes.Count > 0 Then rootNode.Nodes.Add(node1)
                    If node2.Nodes.Count > 0 Then rootNode.Nodes.Add(node2)
                    If node3.Nodes.Count > 0 Then rootNode.Nodes.Add(node3)
                    If node4.Nodes.Count > 0 Then rootNode.Nodes.Add(node4)
                    If rootNode.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(rootNode)
                Else
                    ' add to root
                    If node0.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(node0)
                    If node1.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(node1)
                    If node2.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(node2)
                    If node3.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(node3)
                    If node4.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(node4)
                    Exit For
                End If
            Next
        ElseIf sortType = 1 Then ' by name
            ' In StudyList mode each category node lists its non-tombstoned members directly, in
            ' sorted order.
            If myStatus.BtnStatus = FrmMainStatus.btnStatuses.StudyList Then ' 生词单本身，需要分类
                For Each sc As StudyCategoryItemSQL In myCustomize.StudyCategory
                    Dim rootNode As New LbLeftNode(sc.Name)

                    For index0 As Integer = 0 To mySortedList.Count - 1
                        If Not mySortedList(index0).Tombstone AndAlso mySortedList(index0).CategoryTag.Contains(sc.CategoryId) Then
                            LBLeftAddNew(mySortedList(index0).dbidx, mySortedList(index0).Rating, rootNode)
                        End If
                    Next
                    ' add to root
                    If rootNode.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(rootNode)
                Next
            Else
                For index0 As Integer = 0 To mySortedList.Count - 1
                    ' Other lists put every item straight under the root in the order returned.
                    LBLeftAddNew(mySortedList(index0).dbidx, mySortedList(index0).Rating, LbLeftModel_dicList.Root)
                Next
            End If
        ElseIf sortType = 2 Then
            For Each sc As StudyCategoryItemSQL In myCustomize.StudyCategory
                ' Ratings 2 to 5 are labelled with one resource text and ratings 0 and 1 with
                ' another.
                Dim starMain As String = FrResource.GetText("FrmMain.StudyStars")
                Dim starAux As String = FrResource.GetText("FrmMain.StudyStar")
                Dim node5 As New LbLeftNode("5 " & starMain)
                Dim node4 As New LbLeftNode("4 " & starMain)
                Dim node3 As New LbLeftNode("3 " & starMain)
                Dim node2 As New LbLeftNode("2 " & starMain)
                Dim node1 As New LbLeftNode("1 " & starAux)
                Dim node0 As New LbLeftNode("0 " & starAux)
                For index0 As Integer = 0 To mySortedList.Count - 1
                    If Not mySortedList(index0).Tombstone AndAlso (myStatus.BtnStatus <> FrmMainStatus.btnStatuses.StudyList OrElse mySortedList(index0).CategoryTag.Contains(sc.CategoryId)) Then

                        Dim nde As LbLeftNode
                        Select Case mySortedList(index0).Rating
                            Case 5
                                nde = node5
                            Case 4
                                nde = node4
                            Case 3
                                nde = node3
                            Case 2
                                nde = node2
                            Case 1
                                nde = node1
                            ' Case Else catches 0 and any value outside 1 to 5, so a rating of 7
                            ' or -1 also goes into the 0 group.
                            Case Else ' 0 
                                nde = node0
                        End Select
                        LBLeftAddNew(mySortedList(index0).dbidx, mySortedList(index0).Rating, nde)
                    End If
                Next
                If myStatus.BtnStatus = FrmMainStatus.btnStatuses.StudyList Then
                    Dim rootNode As New LbLeftNode(sc.Name)

                    ' Groups are added from highest to lowest rating, skipping empty ones, so
                    ' five-star items appear first.
                    If node5.Nodes.Count > 0 Then rootNode.Nodes.Add(node5)
                    If node4.Nodes.Count > 0 Then rootNode.Nodes.Add(node4)
                    If node3.Nodes.Count > 0 Then rootNode.Nodes.Add(node3)
                    If node2.Nodes.Count > 0 Then rootNode.Nodes.Add(node2)
                    If node1.Nodes.Count > 0 Then rootNode.Nodes.Add(node1)
                    If node0.Nodes.Count > 0 Then rootNode.Nodes.Add(node0)
                    If rootNode.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(rootNode)
                Else
                    ' add to root
                    If node5.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(node5)
                    If node4.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(node4)
                    If node3.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(node3)
                    If node2.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(node2)
                    If node1.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(node1)
                    If node0.Nodes.Count > 0 Then LbLeftModel_dicList.Nodes.Add(node0)
                    ' Outside StudyList mode the rating groups are built once from all items, and
                    ' the loop stops after the first category.
                    Exit For
                End If
            Next
        End If
    End Sub
End Class
