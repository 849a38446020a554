' Drives the main window's left tree, its search box keys and its tray icon. Selecting a tree row
' is handled according to the row's category: it shows a dictionary explanation with clickable
' section rows, a conjugation table, a search, an anchor jump or a web search, and then usually
' records history. Handlers share several pieces of state: myStatus.RefreshingList guards against
' re-entry, myStatus.CurrentIdx holds the shown entry, cbSearchTmp holds the working word, and
' LbLeftModel_LastNode holds the item whose section rows are currently attached.
' myStatus.EnableHtmlScroll decides whether arrow keys scroll the page or move through the list.
' The rest minimizes and restores the window and keeps the tray icon, balloon and taskbar overlay
' in step with the mouse-capture mode.
Imports System.Runtime.InteropServices
Imports Aga.Controls.Tree
Imports DevComponents.DotNetBar
Imports Peldatia.FrDataBase


Partial Public Class FormMain
    Inherits DevComponents.DotNetBar.RibbonForm

    Private Sub LbLeftSelectFirstItem()
        LbLeftSelectFirstChild(LbLeft.Root)
    End Sub
    ''' <summary>
    ''' Depth-first, pre-order search for the first row whose category is a selectable item
    ''' (example, conjugation or study content). Other categories are searched through their
    ''' children. Returns True as soon as one row is selected, so outer calls stop at the first hit.
    ''' Every Tag must be a LbLeftNode, or the CType fails.
    ''' </summary>
    Private Function LbLeftSelectFirstChild(ByVal parentNode As Aga.Controls.Tree.TreeNodeAdv) As Boolean
        For i As Integer = 0 To parentNode.Nodes.Count - 1
            Select Case CType(parentNode.Nodes(i).Tag, LbLeftNode).Category
                Case TreeNodeCategories.ExampleItem, TreeNodeCategories.CgItem, TreeNodeCategories.StudyContentItem
                    parentNode.Nodes(i).IsSelected = True
                    Return True
                Case Else
                    If (parentNode.Nodes(i).Nodes.Count > 0) Then
                        If LbLeftSelectFirstChild(parentNode.Nodes(i)) Then Return True
                    End If
            End Select
        Next

        Return False
    End Function

    Private Sub LbLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LbLeft.Click
        ' Clearing the flag makes the next Up/Down in the search box move through the list instead
        ' of scrolling the page.
        myStatus.EnableHtmlScroll = False
        LbLeft.Focus()
    End Sub
    Private Sub LbLeft_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles LbLeft.GotFocus
        ' In any status whose enum value is at most CG, focus goes straight back to the search
        ' box, so arrow keys always reach cbSearch_KeyDown.
        If myStatus.BtnStatus <= FrmMainStatus.btnStatuses.CG Then Me.cbSearch.Focus()
    End Sub

    Private Sub LbLeft_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LbLeft.SelectionChanged
        ' The flag is raised for the whole handler, so selection changes caused while it runs are
        ' ignored.
        If myStatus.RefreshingList OrElse LbLeft.SelectedNode Is Nothing Then Exit Sub
        myStatus.RefreshingList = True
        Dim sNode As LbLeftNode = LbLeft.SelectedNode.Tag
        'lazyload 处理
        If Not sNode.dbIdx Is Nothing AndAlso sNode.dbIdx.LazyLoad Then
            CustomizeSQL.GetRealDbIdx(sNode.dbIdx, DicFetch, cgFetch)
        End If
        Select Case sNode.Category
            Case TreeNodeCategories.DicItemExplainSection 'anchor
                ' Section rows built by lbleft_AddExpNode keep their element id in dbIdx.Tag, so
                ' picking one only scrolls the page that is already shown.
                Me.htmlViewer.JumpToAnchor(sNode.dbIdx.Tag)
            Case TreeNodeCategories.ExampleItem, TreeNodeCategories.StudyContentItem
                ' Removes the section rows of the previously shown item before new ones are
                ' attached below this one.
                Me.CleanNodeExpTags()
                Me.dic_ShowExplain(sNode.dbIdx, sNode)
            Case TreeNodeCategories.CgItem
                With sNode
                    Debug.Assert(.dbIdx.IsCg)
                    cbSearchTmp = sNode.Text
                    cbSearch.Text = cbSearchTmp
                    ' Loads the conjugation data for this index into cgFetch.currentCGData, which
                    ' the generate calls below read.
                    cgFetch.GetCGDATA(-1, .dbIdx, False)
                    myStatus.CurrentIdx = .dbIdx
                    cgFetch.currentCGData.WhichCg = .dbIdx.WhichCg
                    ' WhichCg ALL_CG shows every category through CG_GenerateAll; any other value
                    ' shows one category.
                    If .dbIdx.WhichCg = ConjugaisonFetchPC.ALL_CG Then
                        CG_Show(cgFetch.CG_GenerateAll(False, cgFetch.currentCGData))
                    Else
                        CG_Show(cgFetch.CG_Generate(False, cgFetch.currentCGData))
                    End If

                End With
            Case TreeNodeCategories.Search
                ' The "搜索 <text>" row runs the full-text search for its word.
                cbSearchTmp = sNode.dbIdx.Word
                AdvanceSearch(1)
            Case TreeNodeCategories.CgCategory
                ' The row's position in the tree is used as the index into cgFetch.CGCategoryList,
                ' matching the order in which CreateCGPanel adds the rows.
                CGCategoryClicked(LbLeft.SelectedNode.Index)
            Case TreeNodeCategories.GrammaireCategory, TreeNodeCategories.ConjuGrange, TreeNodeCategories.VerbDetail, TreeNodeCategories.ConjuDiscription
                ReferenceNodeSelected(sNode)
            Case TreeNodeCategories.WikiGroup
                ' Builds a search address by substituting the URL-encoded row text and the
                ' language code "fr" into a template.
                htmlViewer.Navigate("http://@langid.m.wikipedia.org/wiki?search=@word".Replace("@word", System.Web.HttpUtility.UrlEncode(sNode.Text)).Replace("@langid", "fr"))
        End Select
        ' History is skipped while navigating history, in the history or reference views, and for
        ' anchor rows. Otherwise it records whatever myStatus.CurrentIdx is at this point.
        If Not ( _
                    myStatus.SeekingHis OrElse _
                    myStatus.BtnStatus = FrmMainStatus.btnStatuses.HISTORY OrElse _
                    myStatus.BtnStatus = FrmMainStatus.btnStatuses.Refrence OrElse _
                    sNode.Category = TreeNodeCategories.DicItemExplainSection) Then
            myCustomize.AddHistory(myStatus.CurrentIdx)
        End If
        myStatus.RefreshingList = False
    End Sub
    '显示翻译解释
    Private Sub dic_ShowExplain(ByVal selectedItem As Peldatia.FrDataBase.DBIndex, Optional ByVal SelectedNode As LbLeftNode = Nothing)
        Dim sExp As String
        If selectedItem Is Nothing Then Exit Sub
        myStatus.RefreshingList = True
        ' Wildcards become spaces before the word fills the search box, e.g. "a*b?" turns into "a
        ' b " and is then trimmed to "a b".
        cbSearchTmp = selectedItem.Word.Replace("?", " ").Replace("*", " ").Trim
        cbSearch.Text = cbSearchTmp
        ' The flag is cleared here, so the tree edits below run with it off.
        myStatus.RefreshingList = False
        myStatus.CurrentIdx = selectedItem
        ' CUSTOMDIC_Item entries are explained from the user's own note, with a fallback text
        ' when no note exists.
        If selectedItem.RecordType = DBEnums.RecordItem_TYPE.CUSTOMDIC_Item Then
            Dim curNote As String = myCustomize.GetCusWordExp(selectedItem.Word)
            If Not String.IsNullOrEmpty(curNote) Then
                sExp = DicFetch.GetCustomDicExplain(selectedItem.Word, curNote)
            Else
                sExp = DicFetch.GetCustomDicExplain(selectedItem.Word, FrResource.GetText("Customize.CusNoFound"))
            End If
            myCustomize.NeedRefreshAnno = True
        Else
            If selectedItem.RecordType = DBEnums.RecordItem_TYPE.Phrase_Item Then
                Dim keyIdx As Peldatia.FrDataBase.DBIndex
                ' A phrase is looked up by the text before its first space. If that word has an
                ' entry, the entry's explanation is shown in place of the phrase's.
                Dim keyWord As String = selectedItem.Word.Substring(0, selectedItem.Word.IndexOf(" "))
                If DicFetch.GetDicIdx(keyWord, False, keyIdx, False) Then
                    selectedItem = keyIdx
                End If
            End If
            sExp = DicFetch.GetHTMLExplain(selectedItem, canPostAsyncData)
            If Not SelectedNode Is Nothing Then
                LbLeft.BeginUpdate()
                ' Adds one child row per section of the explanation just built, pairing
                ' DicSectionNames(i) with DicSectionIDs(i), followed by a fixed row for the user's
                ' note.
                For i As Integer = 0 To DicFetch.HTMLLayout.DicSectionNames.Count - 1
                    lbleft_AddExpNode(SelectedNode, DicFetch.HTMLLayout.DicSectionNames(i), DicFetch.HTMLLayout.DicSectionIDs(i))
                Next

                lbleft_AddExpNode(SelectedNode, "我的笔记", "elCustomNoteChild")
                LbLeft.EndUpdate()
                LbLeft.SelectedNode.Expand()
                ' Remembered so that CleanNodeExpTags can strip these rows when another item is
                ' shown.
                LbLeftModel_LastNode = SelectedNode
            End If
            myCustomize.NeedRefreshAnno = True
        End If
        LoadHtml(sExp)
        ' Speaks the cleaned word, not the raw index word.
        If myStatus.config.Speak_DicAutoSpeak Then TTSSpeak(cbSearchTmp)
    End Sub
    ''' <summary>
    ''' Makes a section row: Word holds the visible name, and Tag holds the element id that the
    ''' SelectionChanged handler jumps to.
    ''' </summary>
    Private Sub lbleft_AddExpNode(ByVal SelectedNode As LbLeftNode, ByVal sectionName As String, ByVal divIdName As String)
        Dim dbAdded As New DBIndex
        Dim nodeAdded As LbLeftNode
        dbAdded.Word = sectionName
        dbAdded.Tag = divIdName
        nodeAdded = New LbLeftNode(dbAdded, TreeNodeCategories.DicItemExplainSection)
        nodeAdded.FontColor = Color.DarkOliveGreen
        SelectedNode.Nodes.Add(nodeAdded)
    End Sub

    ''' <summary>
    ''' Inserts a section row ordered by DicFetch.ExpOrderList, before the first existing child
    ''' whose library ranks later. The last child is never compared. For children [A(rank 0), C(rank
    ''' 2), note], a row of rank 1 lands at index 1. If no child ranks later, i ends at Count-1, so
    ''' the row goes just before the last child.
    ''' </summary>
    Private Sub lbleft_InsertExpNode(ByVal SelectedNode As LbLeftNode, ByVal LibId As Integer, ByVal sectionName As String, ByVal divIdName As String)
        Dim dbAdded As New DBIndex
        Dim nodeAdded As LbLeftNode
        Dim i As Integer
        dbAdded.Word = sectionName
        dbAdded.Tag = divIdName
        nodeAdded = New LbLeftNode(dbAdded, TreeNodeCategories.DicItemExplainSection)
        nodeAdded.FontColor = Color.DarkOliveGreen
        Dim libOrder As Integer = DicFetch.ExpOrderList.IndexOf(LibId)
        For i = 0 To SelectedNode.Nodes.Count - 2
            Dim CurLib As LbLeftNode = SelectedNode.Nodes(i)
            Dim cur_libOrder As Integer = DicFetch.ExpOrderList.IndexOf(DicFetch.GetLibIdByName(CurLib.dbIdx.Word))
            If cur_libOrder > libOrder Then
                SelectedNode.Nodes.Insert(i, nodeAdded)
                Exit Sub
            End If
        Next
        SelectedNode.Nodes.Insert(i, nodeAdded)
    End Sub
    ''' <summary>
    ''' Does nothing when no item has section rows attached. Otherwise it empties that item's
    ''' children inside a batched update and forgets it.
    ''' </summary>
    Private Sub CleanNodeExpTags()
        If LbLeftModel_LastNode Is Nothing Then Exit Sub
        LbLeft.BeginUpdate()
        LbLeftModel_LastNode.Nodes.Clear()
        LbLeftModel_LastNode = Nothing
        LbLeft.EndUpdate()
    End Sub

    Private Sub CGCategoryClicked(ByVal index As Integer)
        ' Ignored during form load and when no entry is current.
        If myStatus.MainfrmLoading OrElse myStatus.CurrentIdx Is Nothing Then Exit Sub
        ' While the current data is in the ERROR state, clicks on categories do nothing.
        If cgFetch.currentCGData.WhichCg <> DBEnums.RecordItem_TYPE.ERROR Then
            cgFetch.currentCGData.WhichCg = cgFetch.CGCategoryList(index).GetWhichCg
            ' The current index takes the chosen category as its RecordType, so it carries that
            ' choice forward, for example into history.
            myStatus.CurrentIdx.RecordType = cgFetch.currentCGData.WhichCg
            If cgFetch.currentCGData.WhichCg <> ConjugaisonFetchPC.ALL_CG Then
                Me.CG_Show(cgFetch.CG_Generate(False, cgFetch.currentCGData))
            Else
                CG_Show(cgFetch.CG_GenerateAll(False, cgFetch.currentCGData))
            End If
        End If
    End Sub

    Private Sub CreateCGPanel()
        ' The category model is built once and reused. It has one row per category index from 0
        ' through VERBPP.
        If LbLeftModel_Cg Is Nothing Then
            LbLeftModel_Cg = New TreeModel
            For i As Integer = 0 To DBEnums.RecordItem_TYPE.VERBPP

                '添加所有组
                LbLeftModel_Cg.Nodes.Add(New LbLeftNode(cgFetch.CgToolTip(i), cgFetch.CGCategoryList(i)))
            Next
        End If
        LbLeft.SelectedRowBackColor = Color_LbLeftSelectionCg
        LbLeft.Model = LbLeftModel_Cg
    End Sub
    ''' <summary>
    ''' Looks up the conjugation for cbSearchTmp and shows it. Returns False and loads a not-found
    ''' page when nothing matches.
    ''' </summary>
    Private Function tbCGEnterPressed(ByVal AddHistory As Boolean) As Boolean
        myStatus.RefreshingList = True
        ' Cuts from "(" onward only when "(" is past the second character, e.g. "aller (v.)"
        ' becomes "aller ".
        Dim pos As Integer = Me.cbSearchTmp.IndexOf("(")
        If pos > 1 Then Me.cbSearchTmp = Me.cbSearchTmp.Remove(pos)
        Dim CGResult As DBIndex = cgFetch.FindCG(Me.cbSearchTmp)
        ' Resets every category row to black, and clears the selection, before matching categories
        ' are marked.
        For i As Integer = 0 To LbLeftModel_Cg.Nodes.Count - 1
            LbLeftModel_Cg.Nodes(i).FontColor = Color.Black
        Next
        For i As Integer = 0 To LbLeft.Root.Nodes.Count - 1
            LbLeft.Root.Nodes(i).IsSelected = False
        Next
        If Not CGResult Is Nothing Then
            Dim selectedCgIndex As List(Of Integer) = cgFetch.GetCGDATA(-1, CGResult, True)
            Dim cgIdx As Integer
            If AddHistory Then
                ' Walks backwards, so cgIdx ends at selectedCgIndex(0), which is then the row
                ' selected. When AddHistory is False, the loop does not run and cgIdx stays 0.
                For m As Integer = selectedCgIndex.Count - 1 To 0 Step -1
                    cgIdx = selectedCgIndex(m)
                    LbLeftModel_Cg.Nodes(cgIdx).FontColor = Color.Blue
                Next
            End If
            LbLeft.Root.Nodes(cgIdx).IsSelected = True
            myStatus.CurrentIdx = CGResult
            Me.CG_Show(cgFetch.CG_Generate(False, cgFetch.currentCGData))
            If AddHistory AndAlso myStatus.BtnStatus <> FrmMainStatus.btnStatuses.HISTORY Then
                myCustomize.AddHistory(CGResult)
            End If
            myStatus.RefreshingList = False
            Return True
        Else
            myStatus.CurrentIdx = Nothing
            myCustomize.NeedRefreshAnno = True
            LoadHtml(cgFetch.CgNoFoundTemple(cbSearchTmp))
            myStatus.RefreshingList = False
            Return False
        End If
    End Function
    Private Sub CG_Show(ByVal cgExplain As String)
        myCustomize.NeedRefreshAnno = True
        LoadHtml(cgExplain)
    End Sub

    ''' <summary>
    ''' The capture form is hidden on every resize, even during load. The layout work below waits
    ''' until loading ends.
    ''' </summary>
    Private Sub FormMain_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        If mouseCaption Is Nothing = False Then
            mouseCaption.captureForm.FormHidden()
        End If
        If myStatus.MainfrmLoading Then Exit Sub

        If Me.WindowState = FormWindowState.Minimized Then
            ' Only on hosts below Windows 7 is the minimized window also hidden.
            If myStatus.HostOS < FrmMainStatus.OSType.Windows7Up Then
                ' On these hosts, hiding the window also takes it off the taskbar. ActiveMe
                ' restores it from the tray icon.
                SystemCtrl.ShowWindow(Me.Handle.ToInt32, SystemCtrl.SW_HIDE)
            End If
        Else
            ' Records the list's height after each restore or resize.
            myStatus.MaxLbNum = LbLeft.Height
        End If
        ' The search box keeps 520 pixels less than the form width, e.g. 480 on a 1000-pixel form.
        cbSearch.ComboWidth = Me.Width - 520
        ToolBar2.PerformLayout()
    End Sub

    ''' <summary>
    ''' Acts as a toggle. With allowDeactive set, a normal or maximized window is minimized.
    ''' Otherwise the window is restored, shown and activated. Any exception here ends the process
    ''' through End.
    ''' </summary>
    Public Sub ActiveMe(ByVal allowDeactive As Boolean)
        Try
            If allowDeactive AndAlso (Me.WindowState = FormWindowState.Normal OrElse Me.WindowState = FormWindowState.Maximized) Then
                WindowState = FormWindowState.Minimized
            Else
                SystemCtrl.ShowWindow(Me.Handle.ToInt32, SystemCtrl.SW_RESTORE)
                Me.Visible = True
                Me.Activate()
            End If
        Catch ex As Exception
            End
        End Try
    End Sub

    Private Sub NotifyIcon_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles myNotifyIcon.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Left Then Me.ActiveMe(True)
    End Sub

    Private Sub NotifyIcon_BalloonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myNotifyIcon.BalloonTipClicked
        ' The Tag set when the balloon was shown selects the action: 1 opens the registration
        ' dialog, and 2 activates the window and opens the update form.
        If CType(myNotifyIcon.Tag, Integer) = 1 Then
            Dim tfrm As New frmREG
            tfrm.ShowDialog()
            tfrm.Dispose()
        ElseIf CType(myNotifyIcon.Tag, Integer) = 2 Then
            Me.ActiveMe(False)
            ShowUpdateFrm()
        End If
        ' The Tag is reset after a click or a close, so clicking a later balloon shown without a
        ' Tag does nothing.
        Me.myNotifyIcon.Tag = 0
    End Sub
    Private Sub myNotifyIcon_BalloonTipClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles myNotifyIcon.BalloonTipClosed
        Me.myNotifyIcon.Tag = 0
    End Sub
    Public Sub ChangeNotifyIconStatus()
        Dim BalloonTips As String
        ' Does nothing while the tray icon is hidden.
        If Not Me.myNotifyIcon.Visible Then Exit Sub
        Select Case myStatus.config.Mouse_CapStatus
            Case Configuration.MouseCapStatuses.AutoCap
                Me.myNotifyIcon.Icon = FrResource.GetIcon("btnAbout.ico")
                BalloonTips = FrResource.GetText("FrmMain.Ballon.Mouse0")
                Me.myNotifyIcon.Text = "法语助手  | " & BalloonTips
            Case Configuration.MouseCapStatuses.CapWhileModifyKey
                Me.myNotifyIcon.Icon = FrResource.GetIcon("btnAbout.ico")
                BalloonTips = FrResource.GetText("FrmMain.Ballon.Mouse1")
                ' The tip text names Ctrl, which is replaced with the modifier the user
                ' configured.
                BalloonTips = BalloonTips.Replace("Ctrl", Me.myStatus.config.Mouse_CapModifyTxt)
                Me.myNotifyIcon.Text = "法语助手  | " & BalloonTips
            Case Configuration.MouseCapStatuses.Manual
                BalloonTips = String.Format(FrResource.GetText("FrmMain.Ballon.Mouse2"), myStatus.config.ShortCut_MouseCaptionOnOFFName)
                Me.myNotifyIcon.Text = "法语助手  | " & BalloonTips
                Me.myNotifyIcon.Icon = FrResource.GetIcon("DisableMouse.ico")
        End Select
        ' A second line describing the highlight-capture setting is appended in either case.
        If myStatus.config.Mouse_HighLightCap Then
            BalloonTips &= vbCrLf + FrResource.GetText("FrmMain.Ballon.MouseHighLight")
        Else
            BalloonTips &= vbCrLf + FrResource.GetText("FrmMain.Ballon.MouseHighLight1")
        End If
        If Not myStatus.MainfrmLoading Then
            ' The balloon shows for 5000 ms. Setting the icon and text still happens during load,
            ' but the balloon itself is suppressed.
            myNotifyIcon.ShowBalloonTip(5000, "法语助手 ", BalloonTips, ToolTipIcon.Info)
        End If
    End Sub

    ''' <summary>
    ''' Picks an overlay icon for the capture mode and uses the tray text as its description. Any
    ''' exception is ignored, which leaves the taskbar as it was.
    ''' </summary>
    Public Sub ChangeTastBarOverlayIconStatus()
        Try
            Select Case myStatus.config.Mouse_CapStatus
                Case Configuration.MouseCapStatuses.AutoCap
                    Windows7.DesktopIntegration.Windows7Taskbar.SetTaskbarOverlayIcon(Me.Handle, FrResource.GetIcon("overlay_ok.ico"), Me.myNotifyIcon.Text)
                Case Configuration.MouseCapStatuses.CapWhileModifyKey
                    Windows7.DesktopIntegration.Windows7Taskbar.SetTaskbarOverlayIcon(Me.Handle, FrResource.GetIcon("overlay_manual.ico"), Me.myNotifyIcon.Text)
                Case Configuration.MouseCapStatuses.Manual
                    Windows7.DesktopIntegration.Windows7Taskbar.SetTaskbarOverlayIcon(Me.Handle, FrResource.GetIcon("overlay_stop.ico"), Me.myNotifyIcon.Text)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SpeakBtnClicked(ByVal forcecg As Boolean)
        ' Text selected in the page is spoken first. Otherwise the source depends on the mode:
        ' generated conjugation text for CG or forcecg, the translation reader in the translation
        ' view, or the current search word.
        Dim txtSpeak As String = htmlViewer.SelectedText
        If String.IsNullOrEmpty(txtSpeak) Then
            If forcecg OrElse myStatus.BtnStatus = FrmMainStatus.btnStatuses.CG Then
                txtSpeak = cgFetch.CG_GenerateSpeak(cgFetch.currentCGData)
            ElseIf myStatus.BtnStatus = FrmMainStatus.btnStatuses.Translation Then
                DoTransRead()
                Exit Sub
            Else
                txtSpeak = cbSearchTmp
            End If
        End If
        TTSSpeak(txtSpeak)
    End Sub
    Private Sub cbSearch_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Marking the wheel event handled keeps the box's default wheel handling from acting.
        CType(e, System.Windows.Forms.HandledMouseEventArgs).Handled = True
    End Sub


    Private Sub cbSearch_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            Case Windows.Forms.Keys.Down
                ' Down either scrolls the page, selects a first row when nothing is selected, or
                ' moves one row forward. In CG mode the first row is a root row. In other modes it
                ' is the first child of the first root.
                If myStatus.EnableHtmlScroll Then
                    Me.htmlViewer.ScrollPageDown()
                ElseIf LbLeft.Root.Nodes.Count > 0 Then
                    If LbLeft.SelectedNode Is Nothing Then
                        If myStatus.BtnStatus = FrmMainStatus.btnStatuses.CG Then
                            LbLeft.Root.Nodes(0).IsSelected = True
                        Else
                            LbLeft.Root.Nodes(0).Nodes(0).IsSelected = True
                        End If
                        LbLeft.Refresh()
                    Else
                        LbLeft.NavigateForward(1)
                    End If
                End If
                e.Handled = True
            Case Windows.Forms.Keys.Up
                If myStatus.EnableHtmlScroll Then
                    Me.htmlViewer.ScrollPageUp()
                ElseIf Me.panelLeftFrame.Visible Then
                    If myStatus.BtnStatus = FrmMainStatus.btnStatuses.CG Then
                        LbLeft.NavigateBackword(1)
                    ElseIf LbLeft.Root.Nodes.Count > 0 AndAlso LbLeft.Root.Nodes(0).Nodes.Count > 0 Then

                        ' Up on the very first item calls DicList_GetPrevoius instead of moving.
                        If LbLeft.Root.Nodes(0).Nodes(0).IsSelected Then
                            Me.DicList_GetPrevoius()
                        Else
                            LbLeft.NavigateBackword(1)
                        End If
                    End If
                End If
                e.Handled = True
            Case Windows.Forms.Keys.PageDown
                Me.htmlViewer.ScrollPageDownLong()
                e.Handled = True
            Case Windows.Forms.Keys.PageUp
                Me.htmlViewer.ScrollPageUpLong()
                e.Handled = True
            Case Windows.Forms.Keys.Escape
                Me.htmlViewer.Focus()
            ' Alt+Enter runs AdvanceSearch(1) and Shift+Enter runs AdvanceSearch(2). A plain Enter
            ' runs the normal search and switches arrows to page scrolling, so the result can be
            ' read with them.
            Case Windows.Forms.Keys.Enter
                If e.Modifiers = Windows.Forms.Keys.Alt Then
                    AdvanceSearch(1)
                ElseIf e.Modifiers = Windows.Forms.Keys.Shift Then
                    AdvanceSearch(2)
                Else
                    e.Handled = True
                    BeginSearch()
                    myStatus.EnableHtmlScroll = True
                End If
                LbLeft.Refresh()

                ' Suppressing the key press keeps the Enter character from reaching the box.
                e.SuppressKeyPress = True
            Case Keys.F4
                e.SuppressKeyPress = True
            Case Else
                ' Any other key returns the arrow keys to list navigation.
                myStatus.EnableHtmlScroll = False

        End Select
        ' Every key in the search box brings back a hidden left panel.
        If Not panelLeftFrame.Visible Then Me.ShowLeftPanel()
    End Sub
    Private Sub cbSearch_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Discards the Enter character that the key-down handler already acted on.
        If e.KeyChar = Chr(13) Then e.Handled = True


    End Sub


    Private Sub FrmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Cases are tested in order, so a configured shortcut equal to an earlier case never
        ' reaches its own case.
        Select Case e.KeyData
            Case Keys.Control Or Keys.C
                If myStatus.BtnStatus <> FrmMainStatus.btnStatuses.Translation Then

                    htmlViewer.Copy()
                    ' Handled only here: in the translation tab, and for text selected in the search
                    ' box (whose own copy follows the page's), the key goes on to the box, which copies.
                    If Not (Me.cbSearch.Focused AndAlso cbSearch.SelectionLength > 0) Then e.Handled = True
                End If
            Case Keys.Control Or Keys.V
                If myStatus.BtnStatus <> FrmMainStatus.btnStatuses.Translation Then
                    ' Outside the search box, Ctrl+V replaces the box text with the clipboard
                    ' text, places the caret at the end and shows the list panel.
                    If Not (Me.cbSearch.Focused OrElse myStatus.BtnStatus = FrmMainStatus.btnStatuses.Translation) Then
                        cbSearch.Text = Windows.Forms.Clipboard.GetText

                        Me.cbSearch.Focus()
                        cbSearch.SelectionStart = cbSearch.Text.Length
                        Me.ShowLeftPanel()
                        ' Handled only here: in the search box and the translation tab the key
                        ' goes on to the text box, which pastes.
                        e.Handled = True
                    End If
                End If
            ' The configured minimize shortcut is compared against the full key data, modifiers
            ' included.
            Case myStatus.config.ShortCut_MiniMainFrm
                WindowState = FormWindowState.Minimized
            Case Keys.Down, Keys.Up
                ' Arrows in the search box are left to cbSearch_KeyDown.
                If Me.cbSearch.Focused Then Exit Sub
                If myStatus.EnableHtmlScroll Then
                    Me.htmlViewer.Focus()
                    e.Handled = True
                ElseIf Me.panelLeftFrame.Visible AndAlso LbLeft.Root.Nodes.Count > 0 AndAlso _
                LbLeft.Root.Nodes(0).Nodes.Count > 0 Then
                    If e.KeyCode = Keys.Down Then
                        LbLeft.NavigateForward(1)
                    Else
                        ' At the first item, this calls DicList_GetPrevoius and also moves back
                        ' one row.
                        If LbLeft.Root.Nodes(0).Nodes(0).IsSelected Then Me.DicList_GetPrevoius()
                        LbLeft.NavigateBackword(1)
                    End If
                    e.Handled = True
                End If
            Case Keys.Enter
                myStatus.EnableHtmlScroll = True
            Case Keys.F2
                Me.ribbonTabDict.RaiseClick()
            Case Keys.F3
                Me.ribbonTabCg.RaiseClick()
            Case Keys.F4
                Me.ribbonTabWiki.RaiseClick()
            Case Keys.F5
                Me.ribbonTabStudy.RaiseClick()
                Me.ribbonTabStudy.SubItems(0).RaiseClick()
            Case Keys.F1
                SystemCtrl.ShellStart("help.chm")
            Case myStatus.config.ShortCut_AddToStudyList
                btnAddToStudyList(Me.myCustomize.CurrentDefaultStudyCategory)
            Case Keys.Control Or Keys.F
                Me.htmlViewer.Focus()
                ' The viewer gets focus first, so the sent Ctrl+F reaches its own find command.
                System.Windows.Forms.SendKeys.Send("^f")
                e.Handled = True
            Case Keys.Control Or Keys.S
                ' Items 5 and 6 are addressed by position, so these shortcuts follow the toolbar's
                ' item order.
                Me.ToolBar2.Items(5).RaiseClick()
            Case Keys.Control Or Keys.H
                Me.ToolBar2.Items(6).RaiseClick()
            Case Keys.Control Or Keys.Left
                Me.NavigateHistory(True)
            Case Keys.Control Or Keys.Right
                Me.NavigateHistory(False)
            Case Keys.Alt Or Keys.F4
                Me.Close()
        End Select
        '输入法切换的时候，V可能会被连续触发
        If Not (Me.cbSearch.Focused OrElse myStatus.BtnStatus = FrmMainStatus.btnStatuses.Translation) Then
            ' Outside the search box and the translation view, typing is redirected to the search
            ' box. Space only moves focus. Other typing keys without Ctrl or Alt (digits, letters,
            ' numeric pad and OEM punctuation) move focus and then re-send the key through
            ' keybd_event, so the character lands in the box.
            If e.KeyCode = Keys.Space Then
                ToolBar2.Focus()
                cbSearch.Focus()
            ElseIf (e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.Divide) OrElse _
                                             (e.KeyCode >= Keys.Oem1 AndAlso e.KeyCode <= Keys.Oemtilde) OrElse _
                                             (e.KeyCode >= Keys.OemOpenBrackets AndAlso e.KeyCode <= Keys.Oem8) Then
                If Not (e.Modifiers = Keys.Control OrElse e.Modifiers = Keys.Alt) Then
                    Me.ToolBar2.Focus()
                    Me.cbSearch.Focus()
                    Me.canPostAsyncData.Reset()
                    SystemCtrl.keybd_event(e.KeyCode, 0, 0, 0)
                End If
            End If
        End If
    End Sub

End Class
