' Handles the main window's ribbon, toolbar and context-menu commands for dictionary search, study
' lists, highlights, notes, settings and helper programs. The three click handlers dispatch on the
' clicked item's Name to private helpers, several of which share state through myStatus: BtnStatus
' (the current list mode), CurrentIdx (the shown entry), config and RefreshingList. cbSearchTmp
' keeps the last search text between btnDicClick, AdvanceSearch and the reference branch. Settings
' changes go through btnOptionClickEvent, which calls UpdateConfig to apply the changed config and
' then save it. RefreshCatMenu must be called again after the study categories change, so the
' add-to-study submenu matches them.
Imports System.Reflection
Imports System.ComponentModel


Imports PeldaTia.Html
Imports PeldaTia.FrDataBase

Imports Peldatia.SyncModule
Imports PeldaTia.FrDataBase.FrDBConstants
Imports DevComponents.DotNetBar

Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports Aga.Controls.Tree
Imports Aga.Controls.Tree.NodeControls


Partial Public Class FormMain
    Inherits DevComponents.DotNetBar.RibbonForm


#Region "Menu Event of the ToolBar"

    Private Sub btnDicClick(ByVal word As String)
        ' Any status above DIC_Blur counts as a non-dictionary mode, so the status drops back to
        ' DIC_Normal, the current box text becomes the search, and an empty box clears the list
        ' and shows the welcome page.
        If myStatus.BtnStatus > FrmMainStatus.btnStatuses.DIC_Blur Then
            myStatus.BtnStatus = FrmMainStatus.btnStatuses.DIC_Normal
            If String.IsNullOrEmpty(cbSearch.Text) Then
                LbLeftModel_dicList.Nodes.Clear()
                Me.LoadBienvenuePage()
            End If
            cbSearchTmp = cbSearch.Text
        End If
        ' RefreshingList stays True while the combo text is set in code, for the handlers that
        ' check it; the search itself runs only after it is reset.
        myStatus.RefreshingList = True
        ' VB compares a String with Nothing as with "", so this is True only for a non-empty word.
        If word <> Nothing Then
            cbSearchTmp = word
            cbSearch.Text = cbSearchTmp
        End If
        myStatus.RefreshingList = False
        ' A text of only spaces, such as "  ", gives a trimmed length of 0 and runs no search.
        ' Otherwise the change handler is called directly and the whole box text is selected, so
        ' typing replaces it.
        If cbSearchTmp <> Nothing AndAlso cbSearchTmp.Trim.Length <> 0 Then
            cbSearch_TextChanged(New Object, New EventArgs)
            cbSearch.SelectionStart = 0
            cbSearch.SelectionLength = cbSearchTmp.Length
        End If

        Me.myToolTip.SetToolTip(LbLeft, Nothing)
    End Sub

#End Region


    ''' <summary>
    ''' LoadTab is passed to the settings dialog, and Nothing is passed when no tab is asked for.
    ''' The global hot key is paused for as long as the modal dialog is open. On OK a ConfigChanged
    ''' flag is written to the user registry before the new settings are applied.
    ''' </summary>
    Public Sub btnOptionClickEvent(ByVal LoadTab As String)
        Dim ConfigForm As New frmConfiguration(myStatus.config, DicFetch, TTSSpeech, LoadTab)
        mouseCaption.myHotKey.SuspendHotKey = True
        If ConfigForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Miscellaneous", "ConfigChanged", "True")
            UpdateConfig()
        End If
        mouseCaption.myHotKey.SuspendHotKey = False
        ConfigForm.Dispose()
    End Sub

    ''' <summary>
    ''' Applies config to the running window in place, then always saves it, even when nothing
    ''' differs.
    ''' </summary>
    Private Sub UpdateConfig()
        If myStatus.config Is Nothing Then Exit Sub
        With myStatus.config
            ToolBar2.ShowToolTips = .System_ShowToolTip

            ' Opacity is changed only when the transparency flag disagrees with the current state:
            ' flag True with opacity 0.99 gives 0.8, and flag False with opacity 0.8 gives 0.99.
            If .Mouse_Tansparent <> (mouseCaption.Opacity = 0.8) Then
                If .Mouse_Tansparent Then mouseCaption.Opacity = 0.8 Else mouseCaption.Opacity = 0.99
            End If

            mouseCaption.SetCaptureDelay()
            mouseCaption.ChangeMouseCapStatus()
            ' The HTML template is reloaded before the selected node is touched below.
            DicFetch.HTMLLayout.LoadHtmlTmple()


            ' The selected node is deselected and then selected again once the template is
            ' reloaded. For an FR_Field node, its parent is selected instead.
            Dim selectedNode As TreeNodeAdv = Me.LbLeft.SelectedNode
            If selectedNode IsNot Nothing Then
                selectedNode.IsSelected = False
                If CType(selectedNode.Tag, LbLeftNode).Category = TreeNodeCategories.FR_Field Then
                    selectedNode = selectedNode.Parent
                End If
                selectedNode.IsSelected = True
            End If


        End With
        Configuration.SaveConfiguration(myStatus.config)
    End Sub

#Region "ShowBall in Menu"
    ''' <summary>
    ''' clearhightlight True with no text selected removes the entry's highlight annotations. With
    ''' text selected, it paints the selection white and stores it. False paints with the configured
    ''' color. Nothing happens when no entry is shown.
    ''' </summary>
    Private Sub AddHighLight(ByVal clearhightlight As Boolean)
        If myStatus.CurrentIdx Is Nothing Then Exit Sub
        Dim tmpString As String
        If clearhightlight = True Then
            If String.IsNullOrEmpty(htmlViewer.SelectedText) Then
                myCustomize.RemoveAnnoHighlight(myStatus.CurrentIdx, htmlViewer)
            Else
                tmpString = htmlViewer.HighLightSelection("white")
                myCustomize.AddHighLight(myStatus.CurrentIdx, tmpString)
            End If
        Else
            tmpString = htmlViewer.HighLightSelection(myStatus.config.System_Main_HighLightColor)
            myCustomize.AddHighLight(myStatus.CurrentIdx, tmpString)
        End If
    End Sub

    Private Sub AddNote()
        If myStatus.CurrentIdx Is Nothing Then Exit Sub

        myCustomize.AddNote(myStatus.CurrentIdx)
        myCustomize.ShowAnno(myStatus.CurrentIdx, htmlViewer)
    End Sub

    Private Sub btnAddToStudyList(ByVal category As Long)
        If (myStatus.BtnStatus <> FrmMainStatus.btnStatuses.StudyList) AndAlso (myStatus.CurrentIdx Is Nothing) Then Exit Sub
        If myStatus.CurrentIdx Is Nothing Then Exit Sub

        Dim addseccess As Boolean
        ' The second argument is 0 for an entry whose IsCg is set and 1 for any other.
        If myStatus.CurrentIdx.IsCg Then
            addseccess = myCustomize.AddStudyListItem(myStatus.CurrentIdx, 0, category)
        Else
            addseccess = myCustomize.AddStudyListItem(myStatus.CurrentIdx, 1, category)
        End If

        If addseccess Then
            ' The balloon is shown through ShowNoActivate. Success shows the word and the
            ' category's new count for 5000 ms and sets the study rating to 1. Failure shows only
            ' the count for 1000 ms.
            ShowNoActivate(Sub() myNotifyIcon.ShowBalloonTip(5000, FrResource.GetText("FrmMain.Ballon.StudyTitle"), String.Format(FrResource.GetText("FrmMain.Ballon.Study"), myStatus.CurrentIdx.Word, myCustomize.StudyListCount(category).ToString), ToolTipIcon.Info))
            htmlViewer.SetStudyRating(1)
        Else
            ShowNoActivate(Sub() myNotifyIcon.ShowBalloonTip(1000, FrResource.GetText("FrmMain.Ballon.StudyTitle"), String.Format(FrResource.GetText("FrmMain.Ballon.Study1"), myCustomize.StudyListCount(category).ToString), ToolTipIcon.Info))
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Mode 1 is full-text search and mode 2 is distance search. Any other mode only shows the left
    ''' panel.
    ''' </summary>
    Private Sub AdvanceSearch(ByVal Mode As Integer)
        ' An empty box equals Nothing here, so nothing is searched.
        If cbSearch.Text = Nothing Then Exit Sub

        ' Outside dictionary mode (BtnStatus above DIC_Blur), the normal search runs instead.
        If myStatus.BtnStatus > FrmMainStatus.btnStatuses.DIC_Blur Then
            BeginSearch()
            Exit Sub
        End If
        ' The search text goes to the top of the drop-down history on every call, even when it is
        ' already listed.
        cbSearch.Items.Insert(0, cbSearchTmp)

        Select Case Mode
            Case 1, 2
                ' The list is rebuilt inside BeginUpdate/EndUpdate with RefreshingList set.
                ' The root is added to the model only after it has been filled, so the tree
                ' draws the result once. The pages of the entries a full-text search (1) finds
                ' highlight the text (FullTxtStr).
                myStatus.RefreshingList = True
                LbLeft.BeginUpdate()
                LbLeftModel_dicList.Nodes.Clear()
                Dim newrootnode As New LbLeftNode(If(Mode = 1, FrResource.GetText("FrmMain.AdvSearch2"), "模糊搜索"))
                newrootnode.IsExpanded = True
                ' Both search functions get the same text, database and -1. Each hit is added
                ' under the new root.
                Dim found As IEnumerable(Of DBIndex) = If(Mode = 1, AdvSearch.PerformFullTextSearch(cbSearchTmp, DicFetch.MainDataBase, -1), AdvSearch.PerformDistanceSearch(cbSearchTmp, DicFetch.MainDataBase, -1))
                For Each item As DBIndex In found
                    LBLeftAddNew(item, -1, newrootnode)
                Next
                ' FullTxtStr is set only for full-text results, and the status records which
                ' search filled the list.
                If Mode = 1 Then myStatus.FullTxtStr = cbSearchTmp
                myStatus.BtnStatus = If(Mode = 1, FrmMainStatus.btnStatuses.DIC_FullTxt, FrmMainStatus.btnStatuses.DIC_Blur)
                LbLeftModel_dicList.Nodes.Add(newrootnode)
                LbLeft.EndUpdate()
                myStatus.RefreshingList = False
        End Select

        If Not panelLeftFrame.Visible Then ShowLeftPanel()

    End Sub


    ''' <summary>
    ''' Items that are not ButtonItem fail the cast and are ignored.
    ''' </summary>
    Private Sub Ribbon_ItemClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ribbonCtrl.ItemClick
        Dim myButton As DevComponents.DotNetBar.ButtonItem
        Try
            myButton = CType(sender, DevComponents.DotNetBar.ButtonItem)
        Catch ex As Exception
            Exit Sub
        End Try

        Select Case myButton.Name
            Case "btnDic"
                NavigateDic()
            Case "btnCG"
                NavigateCG()
            Case "btnRef"
                myStatus.BtnStatus = FrmMainStatus.btnStatuses.Refrence
                ' With no earlier search text, the reference view opens the daily page. Otherwise
                ' the word's list is fetched asynchronously and its first result is to be
                ' selected.
                If String.IsNullOrEmpty(cbSearchTmp) Then
                    NavigateWikiToday()
                Else
                    wikiFetch.LibGetDicListAsync(cbSearchTmp)
                    wikiFetch.AutoSelectFirst = True
                End If
            Case "btnTrans"
                myStatus.BtnStatus = FrmMainStatus.btnStatuses.Translation
            Case "btnRunSpk"
                ' This and the other ShellStart cases launch a separate executable by name and do
                ' not wait for it.
                SystemCtrl.ShellStart("Parler.exe")
            Case "btnOption"
                btnOptionClickEvent(Nothing)
            Case "btnCusdic"
                SystemCtrl.ShellStart("ListMng.exe")
            Case "btnReview"
                SystemCtrl.ShellStart("Reciter.exe")
            Case "btnParler"
                SystemCtrl.ShellStart("Parler.exe")
            Case "btnBackup"
                ' The third argument is the Boolean result of comparing FakeTimeleft with a fixed
                ' value. If the backup dialog returns Retry, the window is closed with AppExiting
                ' set first.
                Dim BackupForm As New frmBackup(myCustomize, myStatus.config, FakeTimeleft = 820710)
                If BackupForm.ShowDialog() = Windows.Forms.DialogResult.Retry Then
                    myStatus.AppExiting = True
                    Me.Close()
                End If
                BackupForm.Dispose()


            Case "btnKeyToolBar"
                SystemCtrl.ShellStart("Peldatia.FrKey.exe")
            Case "btnNote"
                myStatus.BtnStatus = FrmMainStatus.btnStatuses.ANNO
                panelBarTitle.Text = FrResource.GetText("FrmMain.Lists.Anno")
            Case "btnHis"
                myStatus.BtnStatus = FrmMainStatus.btnStatuses.HISTORY
                panelBarTitle.Text = FrResource.GetText("FrmMain.Lists.History")
            Case "btnStudy"
                ' The status is changed only below StudyList. The study ribbon tab is selected in
                ' every case.
                If myStatus.BtnStatus < FrmMainStatus.btnStatuses.StudyList Then
                    myStatus.BtnStatus = FrmMainStatus.btnStatuses.StudyList
                    panelBarTitle.Text = FrResource.GetText("FrmMain.Lists.Study")
                End If
                ribbonTabStudy.Select()
            Case "btnStudyList"
                myStatus.BtnStatus = FrmMainStatus.btnStatuses.StudyList
                panelBarTitle.Text = FrResource.GetText("FrmMain.Lists.Study")
            Case "btnCusList"
                myStatus.BtnStatus = FrmMainStatus.btnStatuses.CustomList
                panelBarTitle.Text = FrResource.GetText("FrmMain.Lists.Cus")
            Case "btnRunListMng"
                myCustomize.SaveLists(myStatus.config)
                SystemCtrl.ShellStart("ListMng.exe")
            Case "btnSyncList"
                Dim SyncConfigForm As New frmSync(myCustomize, myStatus.config, FakeTimeleft = 820710)
                SyncConfigForm.ShowDialog()
                SyncConfigForm.Dispose()
            ' Both the ribbon and the toolbar register buttons open the same dialog.
            Case "btnReg", "btnRibbonReg"
                Dim registerForm As New frmREG
                registerForm.ShowDialog()
                registerForm.Dispose()
            Case "btnUpdate"
                ShowUpdateFrm()
            Case "btnBienvenu"
                ' The panel is hidden through its own click handler, with Nothing for sender and
                ' event arguments.
                lp_btnHidePanel_Click(Nothing, Nothing)
                LoadBienvenuePage()
            Case "btnShowHelp"
                SystemCtrl.ShowHelp()
            Case "btnWebSite"
                SystemCtrl.GoHomePage()
            Case "btnExword"
                SystemCtrl.ShellStart("http://www.dictionary-vendor.example/exword.htm")
            Case "btnAbout"
                Dim AboutForm As New frmAbout(DicFetch.DatabaseVersion)
                AboutForm.ShowDialog()
                AboutForm.Dispose()
            Case "btnMouseAuto"

                ' The mode is taken from the button's current Checked state, inverted: unchecked
                ' sets AutoCap and checked sets Manual. mouseCaption then applies it.
                If Not btnMouseAuto.Checked Then
                    myStatus.config.Mouse_CapStatus = Configuration.MouseCapStatuses.AutoCap
                Else
                    myStatus.config.Mouse_CapStatus = Configuration.MouseCapStatuses.Manual
                End If
                mouseCaption.ChangeMouseCapStatus()
            Case "btnMouseHighLight"
                myStatus.config.Mouse_HighLightCap = Not btnMouseHighLight.Checked
                mouseCaption.ChangeMouseCapStatus()

        End Select
    End Sub


    ''' <summary>
    ''' The static welcome page is loaded at once. If news is enabled or the custom quote is
    ''' disabled, LoadStartWebContent runs through the delegate's BeginInvoke, off the UI thread,
    ''' with no callback.
    ''' </summary>
    Private Sub LoadBienvenuePage()
        LoadHtml(myStatus.BienVenuPage)
        If myStatus.config.System_Startup_ShowNews OrElse Not myStatus.config.System_Startup_ShowCusQod Then
            Dim LoadStartPage As New System.Windows.Forms.MethodInvoker(AddressOf LoadStartWebContent)
            LoadStartPage.BeginInvoke(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Handles both the toolbar and the left panel bar. Here the sender is cast to BaseItem, so
    ''' label items such as the color entries are handled too.
    ''' </summary>
    Private Sub ToolBar2_ItemClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolBar2.ItemClick, LeftPanelBar.ItemClick
        Dim myButton As DevComponents.DotNetBar.BaseItem = CType(sender, DevComponents.DotNetBar.BaseItem)
        Select Case myButton.Name

            Case "btnFont_0"
                ' The five font buttons map indexes 0 to 4 to sizes 13, 11, 10, 9 and 8.
                ChangeFont(13)
            Case "btnFont_1"
                ChangeFont(11)
            Case "btnFont_2"
                ChangeFont(10)
            Case "btnFont_3"
                ChangeFont(9)
            Case "btnFont_4"
                ChangeFont(8)
            Case "btnNormalSearch"
                BeginSearch()
            Case "btnFullTxtSearch"
                AdvanceSearch(1)
            Case "btnSearchInContext"
                htmlViewer.Focus()
                ' The viewer must have focus before Ctrl+F is sent, because SendKeys goes to the
                ' focused control.
                System.Windows.Forms.SendKeys.Send("^f")
            Case "btnDistanceSearch"
                AdvanceSearch(2)

            Case "btnSortByTime"
                ' Sort type 0 is by time, 1 is alphabetical and 2 is by importance. The list is
                ' refilled with True to apply the new sort.
                myStatus.config.System_LeftListSortType = 0
                lbFillList(True)
            Case "btnSortByAlpha"
                myStatus.config.System_LeftListSortType = 1
                lbFillList(True)
            Case "btnSortByImportant"
                myStatus.config.System_LeftListSortType = 2
                lbFillList(True)
            Case "mnuHightLight"
                ' The highlight button is found by position 6 in ToolBar2, so reordering the
                ' toolbar changes which item this is. It takes the clicked label's BackColor as
                ' its ForeColor.
                Dim btnHighLight As DevComponents.DotNetBar.ButtonItem = CType(ToolBar2.Items.Item(6), DevComponents.DotNetBar.ButtonItem)
                btnHighLight.ForeColor = CType(myButton, DevComponents.DotNetBar.LabelItem).BackColor
                ' A color with ARGB value zero has the Name "0", and that choice clears the
                ' highlight instead. Any other color is saved to config and applied.
                If btnHighLight.ForeColor.Name <> "0" Then
                    myStatus.config.System_Main_HighLightColor = btnHighLight.ForeColor.Name
                    AddHighLight(False)
                Else
                    AddHighLight(True)
                End If
            Case "mnuAddStudyCat"
                ' The Tag holds the CategoryId set in RefreshCatMenu.
                btnAddToStudyList(CType(myButton.Tag, Long))
            Case "mnuAddStudyCatSet"
                Dim mng As New frmCategory(myCustomize)
                mng.ShowDialog()
                mng.Dispose()
                ' The submenu is rebuilt after the category dialog closes, so added, renamed or
                ' removed categories appear.
                RefreshCatMenu()
            Case "btnRight"
                NavigateHistory(False)
            Case "btnLeft"
                NavigateHistory(True)
            Case "btnSave"
                Dim docName As String
                If myStatus.CurrentIdx Is Nothing Then
                    docName = "法语助手 "
                Else
                    ' Characters that would break a file name become underscores, so "a/b.c" is
                    ' saved as "a_b_c". With no entry shown, a fixed literal name is used.
                    docName = myStatus.CurrentIdx.Word.Replace(".", "_").Replace("\", "_").Replace("/", "_")
                End If
                htmlViewer.SaveAs(docName, Peldatia.FrDataBase.FrDBConstants.ApplicationPath)
            Case "btnHighLight"
                AddHighLight(False)
            Case "btnToolSpeak"
                SpeakBtnClicked(False)
            Case "btnAddToStudyList"
                btnAddToStudyList(myCustomize.CurrentDefaultStudyCategory)
        End Select
    End Sub

    ''' <summary>
    ''' Context-menu and tray commands. Unlike the ribbon handler, the cast to ToolStripMenuItem is
    ''' not guarded.
    ''' </summary>
    Private Sub Menu_ItemClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim myButton As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Select Case myButton.Name

            Case "btnCopy"
                htmlViewer.Copy()
            Case "mnuRemoveHighLight"
                If myStatus.CurrentIdx IsNot Nothing Then
                    ' The left list is refilled only when a highlight was really removed and the
                    ' annotation list is the one shown.
                    If myCustomize.RemoveAnnoHighlight(myStatus.CurrentIdx, htmlViewer) AndAlso myStatus.BtnStatus = FrmMainStatus.btnStatuses.ANNO Then
                        lbFillList(False)
                    End If
                End If
            Case "mnuAddNote"
                AddNote()
            Case "mnuSelAll"
                htmlViewer.SelectAll()
            Case "mnuPaste"
                htmlViewer.Paste()
            Case "mnuFindWord"
                ' Only a non-empty selection starts a lookup.
                If htmlViewer.SelectedText <> Nothing Then NavigateDic(htmlViewer.SelectedText)
            Case "mnuFindCG"
                If htmlViewer.SelectedText <> Nothing Then NavigateCG(htmlViewer.SelectedText, True)
            Case "mnuHighLight"
                AddHighLight(False)

            Case "btnToolSpeak"
                SpeakBtnClicked(False)
            Case "btnExit"
                myStatus.AppExiting = True
                Me.Close()
            Case "btnActiveMe"
                ActiveMe(False)
            Case "btnMouseAuto"

                If Not btnMouseAuto.Checked Then
                    myStatus.config.Mouse_CapStatus = Configuration.MouseCapStatuses.AutoCap
                Else
                    myStatus.config.Mouse_CapStatus = Configuration.MouseCapStatuses.Manual
                End If
                mouseCaption.ChangeMouseCapStatus()
            Case "btnMouseHighLight"
                myStatus.config.Mouse_HighLightCap = Not btnMouseHighLight.Checked
                mouseCaption.ChangeMouseCapStatus()

            Case "btnAbout"
                ' The main window is activated before a dialog opens from the tray menu, so the
                ' dialog has a visible owner.
                ActiveMe(False)
                Dim AboutForm As New frmAbout(DicFetch.DatabaseVersion)
                AboutForm.ShowDialog()
                AboutForm.Dispose()
            Case "btnOption"
                ActiveMe(False)
                btnOptionClickEvent(Nothing)
            Case "btnParler" : SystemCtrl.ShellStart("Parler.exe")
            Case "btnShowHelp" : SystemCtrl.ShowHelp()
            Case "btnKeyToolBar" : SystemCtrl.ShellStart("Peldatia.FrKey.exe")
            Case "btnCusdic" : SystemCtrl.ShellStart("ListMng.exe")
            Case "btnReview" : SystemCtrl.ShellStart("Reciter.exe")
        End Select
    End Sub

#Region "ShowBall in Menu"
    ''' <summary>
    ''' Rebuilds the add-to-study submenu from scratch. It has one item per category not marked
    ''' Tombstone, in the order of myCustomize.StudyCategory, and ends with a manage entry.
    ''' </summary>
    Public Sub RefreshCatMenu()
        ' The button is found by its key, not by its position.
        Dim btnLists As ButtonItem = CType(ToolBar2.Items.Item("btnAddToStudyList"), ButtonItem)
        btnLists.SubItems.Clear()
        For Each item As StudyCategoryItemSQL In myCustomize.StudyCategory
            If Not item.Tombstone Then
                Dim menu = CreateToolbarButton("mnuAddStudyCat", item.Name, Nothing, Nothing, Nothing, False)
                menu.Tag = item.CategoryId
                btnLists.SubItems.Add(menu)
            End If
        Next
        Dim menu2 = CreateToolbarButton("mnuAddStudyCatSet", FrResource.GetText("FrmMain.btnManageCat"), Nothing, "category16.png", Nothing, False)
        ' BeginGroup puts a separator before the manage entry, keeping it apart from the
        ' categories.
        menu2.BeginGroup = True
        btnLists.SubItems.Add(menu2)
    End Sub

#End Region


End Class
