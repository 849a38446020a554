Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit
Imports Peldatia
Imports Peldatia.FrDataBase
Imports Peldatia.Html

''' <summary>
''' The main window's jobs, each driven through FormMain's own code as a user's keys, clicks and
''' links reach it. Every test starts a new window, behind the trial check, on a fresh counter.
''' </summary>
Public Class MainWindowTests
    Implements IDisposable
    ''' <summary>
    ''' Registry key, under the current user, that holds the trial counter TimesLeft3 and the serial
    ''' code.
    ''' </summary>
    Private Const CustomerKey As String = "Software\Francophonie\Peldatia\Customer Info"
    ''' <summary>
    ''' Reaches members of any visibility, both static and instance, for the reflection helpers
    ''' below.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
    ''' <summary>
    ''' The window of the running test; Dispose closes it if a test started one.
    ''' </summary>
    Private f As FormMain

    ''' <summary>Starts the main window; timesLeft Nothing means a fresh trial counter.</summary>
    Private Function Start(Optional ByVal timesLeft As Object = Nothing) As FormMain
        ' Deleting TimesLeft3 gives a fresh counter, and a number sets the count directly.
        ' DeleteValue's False keeps it from throwing when the value is absent.
        Using k = Registry.CurrentUser.CreateSubKey(CustomerKey)
            If timesLeft Is Nothing Then k.DeleteValue("TimesLeft3", False) Else k.SetValue("TimesLeft3", timesLeft)
        End Using
        ' The trailing separator is trimmed so that paths built by adding a separator do not
        ' double it.
        FrDBConstants.ApplicationPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        f = New FormMain
        f.Show()
        ' Half a second of message loop lets the window's start-up work and first page finish
        ' before the test acts.
        Pump(500)
        Return f
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If f Is Nothing Then Return
        ' AppExiting is set before Close. A modal window opened by Close runs its own loop inside
        ' the action, where Dialog's timer records and cancels it, and waitMs 0 leaves only a
        ' short pump afterwards.
        f.myStatus.AppExiting = True
        Dim seen = Dialog(AddressOf f.Close, Nothing, 0)
        f.Dispose()
        ' Closing the window must not open any dialog.
        Assert.Null(seen)
    End Sub

    ''' <summary>Runs the message loop for ms milliseconds or until the condition holds.</summary>
    Private Shared Sub Pump(ByVal ms As Integer, Optional ByVal until As Func(Of Boolean) = Nothing)
        ' A 50 ms timer checks the deadline and the condition, and ctx.ExitThread ends
        ' Application.Run. Messages are therefore handled while the helper waits. Pump(5000,
        ' until) returns at the first tick on which until holds, or after about five seconds.
        Dim t = Now.AddMilliseconds(ms), ctx As New ApplicationContext, tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                If Now >= t OrElse (until IsNot Nothing AndAlso until()) Then tm.Stop() : ctx.ExitThread()
                            End Sub
        tm.Start()
        Application.Run(ctx)
    End Sub

    Private Function Run(ByVal name As String, ParamArray args As Object()) As Object
        ' Finds a FormMain method by name and argument count, taking the first if overloads share
        ' both, and invokes it on f. Private event handlers thus run as the UI would call them.
        Return GetType(FormMain).GetMethods(Flags).First(Function(m) m.Name = name AndAlso m.GetParameters.Length = args.Length).Invoke(f, args)
    End Function

    Private Function Field(ByVal name As String) As Object
        Return GetType(FormMain).GetField(name, Flags).GetValue(f)
    End Function

    Private Sub Key(ByVal k As Keys)
        ' The key goes to FrmMain_KeyDown with the window as sender, and 300 ms of pumping let
        ' what it started finish.
        Run("FrmMain_KeyDown", f, New KeyEventArgs(k))
        Pump(300)
    End Sub

    ''' <summary>Follows a link of the page as a click does.</summary>
    Private Sub Link(ByVal url As String)
        ' The viewer is the sender, as when a click on a link raises the event.
        Run("Html_BeforeNavigate", f.htmlViewer, New BeforeNavigateEventArgs(url))
        Pump(300)
    End Sub

    ''' <summary>A mouse click on the page where the last piece (text or picture) linking to href is drawn, in its right-hand part.</summary>
    Private Sub ClickLink(ByVal href As String)
        Dim at As Point
        ' Walks the engine's private "lines" field; each fragment linking to href overwrites at,
        ' so the last one wins, and at stays 0,0 if none does. X is 8 plus three quarters of the
        ' fragment's width. Y is three pixels above the line's bottom plus AutoScrollPosition.Y,
        ' which turns page coordinates into view coordinates. For example, X 100, width 40, Top
        ' 200, Height 20, unscrolled, gives a click at 138,217.
        For Each l In CType(GetType(Browser.PageView).GetField("lines", Flags).GetValue(Engine), IEnumerable)
            For Each fr In l.Frags
                ' 8: the page's left margin
                If fr.Run.Href = href Then at = New Point(CInt(8 + fr.X + fr.W * 3 / 4), CInt(l.Top + l.Height - 3) + Engine.AutoScrollPosition.Y)
            Next
        Next
        For Each m In {"OnMouseDown", "OnMouseUp"}
            GetType(Browser.PageView).GetMethod(m, Flags).Invoke(Engine, {New MouseEventArgs(MouseButtons.Left, 1, at.X, at.Y, 0)})
        Next
        Pump(300)
    End Sub

    Private Function Engine() As Browser.PageView
        ' The first child of the viewer is the PageView engine.
        Return CType(f.htmlViewer.Controls(0), Browser.PageView)
    End Function

    ''' <summary>A click on a tool bar button or menu item.</summary>
    Private Sub ClickBar(ByVal name As String)
        ' The handler gets a new ButtonItem with the item's name as sender.
        Run("ToolBar2_ItemClick", New DevComponents.DotNetBar.ButtonItem(name), EventArgs.Empty)
        Pump(300)
    End Sub

    Private Sub Typed(ByVal text As String)
        ' Setting Text on the search box, then pumping, lets the list update that the text change
        ' starts.
        CType(Field("cbSearch"), DevComponents.DotNetBar.ComboBoxItem).Text = text
        Pump(300)
    End Sub

    ''' <summary>Keys pressed on the test display (xdotool), the pointer resting on the window's page.</summary>
    Private Sub Press(ByVal keys As String)
        ' The pointer is moved onto the window first, since xdotool sends keys to whatever the
        ' display has focused. WaitForExit makes sure the keys have been sent before pumping
        ' begins.
        Cursor.Position = f.PointToScreen(New Point(f.ClientSize.Width - 10, f.ClientSize.Height - 10))
        Process.Start("xdotool", "key " & keys).WaitForExit()
        Pump(500)
    End Sub

    Private Function PageText() As String
        ' Reading the page text selects everything, which replaces any selection the test made.
        f.htmlViewer.SelectAll()
        Return f.htmlViewer.SelectedText
    End Function

    ''' <summary>
    ''' Flattens the left tree depth first, each parent followed by its children, starting at the
    ''' model's root.
    ''' </summary>
    Private Function Rows(Optional ByVal n As Aga.Controls.Tree.Node = Nothing) As List(Of LbLeftNode)
        If n Is Nothing Then n = f.LbLeft.Model.Root
        Dim l As New List(Of LbLeftNode)
        For Each c As LbLeftNode In n.Nodes
            l.Add(c)
            l.AddRange(Rows(c))
        Next
        Return l
    End Function

    Private Sub Sel(ByVal n As Aga.Controls.Tree.Node)
        Dim find As Func(Of Aga.Controls.Tree.TreeNodeAdv, Aga.Controls.Tree.TreeNodeAdv) = Nothing
        ' find starts as Nothing so that the lambda can call itself. It returns the view node
        ' whose Tag is the model node n, searching depth first. n must be shown in the tree;
        ' otherwise find returns Nothing and setting IsSelected fails.
        find = Function(a) If(a.Tag Is n, a, a.Nodes.Select(find).FirstOrDefault(Function(x) x IsNot Nothing))
        find(f.LbLeft.Root).IsSelected = True
        Pump(300)
    End Sub

    ''' <summary>Runs the action; each modal window it opens is closed (after onShown, unless that closed it); returns their type names.</summary>
    Private Shared Function Dialog(ByVal action As Action, Optional ByVal onShown As Action(Of Form) = Nothing, Optional ByVal waitMs As Integer = 3000) As String
        ' seen collects the type name of each modal window, separated by spaces, so callers use
        ' Contains. The timer also ticks inside any modal loop the action starts. On each tick it
        ' handles only the first visible modal form: it records the name, runs onShown, and
        ' cancels the form unless onShown closed it or set its result.
        Dim seen As String = Nothing
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               For Each w As Form In Application.OpenForms
                                   If w.Modal AndAlso w.Visible Then
                                       seen &= w.GetType.Name & " "
                                       ' before lets a result that onShown set, such as OK from a
                                       ' button click, be told apart from an untouched one.
                                       Dim before = w.DialogResult
                                       If onShown IsNot Nothing Then onShown(w)
                                       If w.Visible AndAlso w.DialogResult = before Then w.DialogResult = DialogResult.Cancel
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        action()
        ' After the action returns, Pump waits up to waitMs for a first window to be seen, and
        ' ends at once if one already was.
        Pump(waitMs, Function() seen IsNot Nothing)
        t.Stop()
        Return seen
    End Function

    <Fact> Public Sub StartsWithTheWelcomePage()
        Start()
        ' The quote element shows "请稍候" until its content arrives, for up to five seconds.
        Pump(5000, Function() Not f.htmlViewer.GetInnerText("elQod").Contains("请稍候"))
        Assert.NotEqual("", f.htmlViewer.GetInnerText("elQod").Trim)
        Assert.Contains("每日提示", PageText)
    End Sub

    <Fact> Public Sub TypedWordGivesCandidatesAndItsExplanationWithSectionRows()
        Start()
        ' Typing fills the candidates. Enter and BeginSearch then open the explanation, whose
        ' sections become child rows of the word's row.
        Typed("all")
        Assert.Contains("aller", Rows.Select(Function(r) r.Text))
        Key(Keys.Enter)
        Run("BeginSearch")
        Pump(500)
        Assert.Equal("aller", f.myStatus.CurrentIdx.Word)
        Assert.Contains("去", PageText)
        Dim word = Rows.First(Function(r) r.Text = "aller")
        Assert.Contains(TreeNodeCategories.DicItemExplainSection, word.Nodes.Cast(Of LbLeftNode).Select(Function(r) r.Category))
    End Sub

    <Fact> Public Sub WildcardAndDistanceSearch()
        Start()
        Typed("c*t")
        Assert.Contains("chat", Rows.Select(Function(r) r.Text))
        Typed("chst")
        ' AdvanceSearch(2) runs the distance search, whose hits go under a root row labelled
        ' "模糊搜索".
        Run("AdvanceSearch", 2)
        Dim root = Rows.First(Function(r) r.Text = "模糊搜索")
        Assert.Contains("chat", root.Nodes.Cast(Of LbLeftNode).Select(Function(r) r.Text))
    End Sub

    <Fact> Public Sub FullTextSearchFromTheSearchRow()
        Start()
        Typed("Paris")
        ' Selecting the search row runs the full-text search for "Paris". Its hits, in order, are
        ' the children of the root row, and selecting the second one opens "aller".
        Sel(Rows.First(Function(r) r.Category = TreeNodeCategories.Search))
        Dim root = Rows.First(Function(r) r.Text = "全文检索")
        Assert.Equal({"à", "aller"}, root.Nodes.Cast(Of LbLeftNode).Select(Function(r) r.Text).ToArray())
        Sel(root.Nodes(1))
        Assert.Equal("aller", f.myStatus.CurrentIdx.Word)
        Assert.Contains("去", PageText)
    End Sub

    <Fact> Public Sub F3ShowsTheConjugationOfATypedForm()
        Start()
        ' The conjugated form is opened first; F3 must then switch to the conjugation view, where
        ' more than ten rows show its category list.
        f.NavigateDic("allons")
        Pump(300)
        Key(Keys.F3)
        Assert.Equal(FrmMainStatus.btnStatuses.CG, f.myStatus.BtnStatus)
        Assert.Contains("nous allons", PageText)
        Assert.True(Rows.Count > 10)
    End Sub

    <Fact> Public Sub F4ShowsTheReferenceTreeAndWikipediaTitles()
        Start()
        ' F4 opens the reference tree. Typing then brings title rows, which may take a while, so
        ' the test waits up to five seconds for them and again for the page.
        Key(Keys.F4)
        Assert.Contains("在线百科", Rows.Select(Function(r) r.Text))
        Typed("Paris")
        Pump(5000, Function() Rows.Any(Function(r) r.Category = TreeNodeCategories.WikiText))
        Dim title = Rows.First(Function(r) r.Category = TreeNodeCategories.WikiText)
        Sel(title)
        Pump(5000, Function() PageText.Contains(title.Text))
        Assert.Contains(title.Text, PageText)
    End Sub

    <Fact> Public Sub TranslationTabTranslatesTheText()
        Start()
        f.myStatus.config.Trans_OrgText = "bonjour"
        CType(Field("ribbonTabTrans"), DevComponents.DotNetBar.RibbonTabItem).RaiseClick()
        Pump(300)
        Link("cmd://dotrans")
        Pump(5000, Function() PageText.Contains("] bonjour"))
        Assert.Contains("] bonjour", PageText)
    End Sub

    <Fact> Public Sub StudyListAddRateListSortFilterDeleteAndCategories()
        Start()
        f.NavigateDic("maison")
        Pump(300)
        Run("btnAddToStudyList", f.myCustomize.CurrentDefaultStudyCategory)
        Link("cmd://studyflag4")
        Assert.Equal(4, f.myCustomize.SqlGetStudyListItemRating(f.myStatus.CurrentIdx))
        Key(Keys.F5)
        f.myStatus.config.System_LeftListSortType = 2
        f.lbFillList(True)
        Assert.Contains("maison", Rows.First(Function(r) r.Text.StartsWith("4 ")).Nodes.Cast(Of LbLeftNode).Select(Function(r) r.Text))
        ' Typing filters the study list. The selected row that is deleted must be gone after a
        ' refill, and the category menu item must open frmCategory.
        Typed("mai")
        Assert.Contains("maison", Rows.Select(Function(r) r.Text))
        Sel(Rows.First(Function(r) r.Text = "maison"))
        Run("lp_btnDel_Click", Nothing, EventArgs.Empty)
        f.lbFillList(True)
        Assert.DoesNotContain("maison", Rows.Select(Function(r) r.Text))
        Assert.Contains("frmCategory", Dialog(Sub() ClickBar("mnuAddStudyCatSet")))
    End Sub

    <Fact> Public Sub GroupRowSelectedDeletesNoEntry()
        Start()
        f.NavigateDic("maison")
        Pump(300)
        Run("btnAddToStudyList", f.myCustomize.CurrentDefaultStudyCategory)
        Key(Keys.F5)
        ' The group row that holds "maison" is selected, not the word itself, and deleting must
        ' then leave the entry in place.
        Sel(Rows.First(Function(r) r.Nodes.Cast(Of LbLeftNode).Any(Function(c) c.Text = "maison")))
        Run("lp_btnDel_Click", Nothing, EventArgs.Empty)
        f.lbFillList(True)
        Assert.Contains("maison", Rows.Select(Function(r) r.Text))
    End Sub

    <Fact> Public Sub StudyListDeleteAndSortButtonsShownAtTheFirstWidth()
        Start()
        Key(Keys.F5)
        ' The bar's first control is its ToolStrip. Items 1 and 2 must stay on the strip instead
        ' of overflowing, and their right edges, offset by the bar's Left, must lie within the
        ' left panel's width.
        Dim bar = CType(Field("_LeftPanelBar"), Control), items = CType(bar.Controls(0), ToolStrip).Items
        For Each i In {items(1), items(2)}
            Assert.Equal(ToolStripItemPlacement.Main, i.Placement)
            Assert.InRange(bar.Left + i.Bounds.Right, 1, f.panelLeftFrame.Width)
        Next
    End Sub

    <Fact> Public Sub DeletedWordsPageShowsNoStars()
        Start()
        f.NavigateDic("maison")
        Pump(300)
        Dim search = CType(Field("cbSearch"), DevComponents.DotNetBar.ComboBoxItem)
        ' The caret is put at the end of the text, so the later "x" shows exactly where input goes
        ' after the real Ctrl+D and the rating link.
        search.Focus()
        search.SelectionStart = search.Text.Length
        Press("ctrl+d")
        Link("cmd://studyflag3")
        ' The balloon of Ctrl+D leaves the keyboard focus and the caret in the search box.
        Press("x")
        Assert.Equal("maisonx", search.Text)
        Key(Keys.F5)
        Typed("maison")
        Sel(Rows.First(Function(r) r.Text = "maison"))
        ' The study entry's page shows rating stars. After the delete, the page that is then shown
        ' must have none.
        Assert.Contains("★", PageText)
        Run("lp_btnDel_Click", Nothing, EventArgs.Empty)
        Assert.DoesNotContain("★", PageText)
    End Sub

    ''' <summary>An unregistered user's saved account is not synced weekly, as frmSync does not sync it.</summary>
    <Fact> Public Sub WeeklySyncStaysBehindTheRegistration()
        ' A fresh random account is created through the sync root's account page. WeeklySync runs
        ' on another thread and must end within 20 seconds without getting a token. The user name
        ' is cleared afterwards so that the account is not left in the configuration.
        Dim user = "u" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SystemCtrl.DownloadWebDataString(SyncManager.SyncRoot.Replace("sync/", "NewAccount.aspx?user=" & user & "&pass=pw"))
        Start()
        f.myStatus.config.Sync_UserName = user
        f.myStatus.config.Sync_Pass = "pw"
        Dim t As New Threading.Thread(Sub() Run("WeeklySync"))
        t.Start()
        Assert.True(t.Join(20000))
        Assert.Equal("", f.myStatus.config.Sync_Token)
        f.myStatus.config.Sync_UserName = ""
    End Sub

    <Fact> Public Sub NoteAndHighlightAreKept()
        Start()
        f.NavigateDic("livre")
        Pump(300)
        f.htmlViewer.SelectAll()
        ' Highlighting the whole selected page must also put the word on today's list.
        Run("AddHighLight", False)
        Assert.Contains("livre", f.myCustomize.GetSortedList(CustomizeSQL.CustomizeListType.TodayList, 1).Select(Function(i) i.Word))
        ' This first addnote only checks that the note dialog opens; Dialog cancels it.
        Assert.Contains("frmAnnoAdd", Dialog(Sub() Link("cmd://addnote")))
        ' A note written, then cleared: each is kept as OK leaves it.
        For Each note In {"revoir", ""}
            ' onShown writes the note and presses OK, so the note element must then show it. The
            ' empty note must clear it.
            Dialog(Sub() Link("cmd://addnote"), Sub(w)
                                                   CType(w, frmAnnoAdd).TextBox1.Text = note
                                                   CType(w, frmAnnoAdd).btnOK.PerformClick()
                                               End Sub)
            Assert.Equal(note, f.htmlViewer.GetInnerText("elCustomNoteChild"))
        Next
    End Sub

    <Fact> Public Sub ALinkToAWordOpensItAndAnEmptyOneDoesNothing()
        Start()
        f.NavigateDic("aller")
        Link("dic://venir")
        Assert.Equal("venir", f.myStatus.CurrentIdx.Word)
        Link("dic://")
        Assert.Equal("venir", f.myStatus.CurrentIdx.Word)
    End Sub

    <Fact> Public Sub ArrowKeysAndEnterOnAnEmptyListMoveNothing()
        Start()
        ' The history view is chosen and filtered to nothing. The moving keys, sent to the search
        ' box and to the page, must run on the empty list without error and leave the view as
        ' HISTORY.
        Run("Ribbon_ItemClick", New DevComponents.DotNetBar.ButtonItem("btnHis"), EventArgs.Empty)
        Typed("zzz")
        Assert.Empty(Rows)
        ' Typed in the search box, then Up; Down in the page; Enter in the search box.
        Run("cbSearch_KeyDown", Nothing, New KeyEventArgs(Keys.Z))
        Run("cbSearch_KeyDown", Nothing, New KeyEventArgs(Keys.Up))
        f.htmlViewer.Focus()
        Key(Keys.Down)
        Run("cbSearch_KeyDown", Nothing, New KeyEventArgs(Keys.Enter))
        Assert.Equal(FrmMainStatus.btnStatuses.HISTORY, f.myStatus.BtnStatus)
    End Sub

    <Fact> Public Sub HistoryStepsOneEntryPerKeyFromTheSearchBoxAndThePage()
        Start()
        ' Four words are visited in turn. Ctrl+Left from the search box goes from parler back to
        ' finir, a second press from the page goes to maison, and Ctrl+Right goes to finir again.
        ' Each press therefore moves exactly one entry, whichever control has focus.
        For Each w In {"chat", "maison", "finir", "parler"}
            f.NavigateDic(w)
        Next
        Pump(300)
        CType(Field("cbSearch"), DevComponents.DotNetBar.ComboBoxItem).ComboBoxEx.Focus()
        Press("ctrl+Left")
        Assert.Equal("finir", f.myStatus.CurrentIdx.Word)
        f.htmlViewer.Focus()
        Press("ctrl+Left")
        Assert.Equal("maison", f.myStatus.CurrentIdx.Word)
        f.htmlViewer.Focus()
        Press("ctrl+Right")
        Assert.Equal("finir", f.myStatus.CurrentIdx.Word)
    End Sub

    <Fact> Public Sub CtrlVPastesIntoTheTranslationBox()
        Start()
        ' The clipboard text reaches the page's translation box through a real Ctrl+V and is then
        ' translated.
        Clipboard.SetText("Je vais à Paris demain.")
        CType(Field("ribbonTabTrans"), DevComponents.DotNetBar.RibbonTabItem).RaiseClick()
        Pump(300)
        f.htmlViewer.Controls(0).Controls.OfType(Of TextBox).First.Focus()
        Press("ctrl+v")
        Link("cmd://dotrans")
        Pump(5000, Function() PageText.Contains("] Je vais"))
        Assert.Contains("] Je vais à Paris demain.", PageText)
    End Sub

    <Fact> Public Sub CtrlCCopiesTheSelectionOfTheSearchBoxTheTranslationBoxAndThePage()
        Start()
        Typed("maison")
        Dim search = CType(Field("cbSearch"), DevComponents.DotNetBar.ComboBoxItem)
        search.Focus()
        ' Characters 2 to 4 of "maison" are "iso". The same Ctrl+C then copies from the page
        ' selection and from the translation box, depending on which control has focus.
        search.SelectionStart = 2 : search.SelectionLength = 3
        Press("ctrl+c")
        Assert.Equal("iso", Clipboard.GetText())
        f.htmlViewer.Focus()
        Engine.SelectRange(0, 6)
        Press("ctrl+c")
        Assert.Equal(Engine.SelectedText, Clipboard.GetText())
        CType(Field("ribbonTabTrans"), DevComponents.DotNetBar.RibbonTabItem).RaiseClick()
        Pump(300)
        Dim box = f.htmlViewer.Controls(0).Controls.OfType(Of TextBox).First
        box.Focus()
        box.Text = "bonjour"
        box.SelectAll()
        Press("ctrl+c")
        Assert.Equal("bonjour", Clipboard.GetText())
    End Sub

    ''' <summary>What the reciter's add and view leave for the main program, read at its next start.</summary>
    <Fact> Public Sub ReciterAddAndViewReachTheNextStart()
        Const Misc As String = "Software\Francophonie\Peldatia\Miscellaneous"
        ' Before start, "chat" is removed from the study list, and the registry values and word
        ' file are written as the reciter leaves them.
        Call New CustomizeSQL().SqlDeleteStudyListItem(New DBIndex(DBEnums.RecordItem_TYPE.DIC_Item, "chat"))
        SystemCtrl.RegWriteData_User(Misc, "WordList_RevAdded", "1")
        IO.File.WriteAllText(FrDBConstants.myUserAppDataPath & "\RevWLTmp.dic", "chat@n.m. 猫" & vbCrLf)
        SystemCtrl.RegWriteData_User(Misc, "rev_request", "chat")
        Start()
        ' At start the window must open "chat" and empty rev_request. The default "x" is returned
        ' only when the value is missing, so "" shows that it was emptied rather than deleted.
        Assert.Equal("chat", f.myStatus.CurrentIdx.Word)
        Assert.Equal("", SystemCtrl.RegReadData_User(Misc, "rev_request", "x"))
        Key(Keys.F5)
        Assert.Contains("chat", Rows.Select(Function(r) r.Text))
    End Sub

    <Fact> Public Sub SpeakReadsTheWord()
        Start()
        f.NavigateDic("bonjour")
        Pump(300)
        f.SpeakWordBtnClicked()
        ' Speaking is read right after the call, so the speech must still be running.
        Assert.True(CType(Field("TTSSpeech"), SpeechClass).Speaking)
    End Sub

    <Fact> Public Sub FontSizeIsAppliedAndKept()
        Start()
        ' btnFont_0 must set 13 both in the configuration and as the engine's base font size.
        ClickBar("btnFont_0")
        Assert.Equal(13, f.myStatus.config.System_FontSize)
        Assert.Equal(13.0F, CType(f.htmlViewer.Controls(0), Browser.PageView).BaseFontSize)
    End Sub

    <Fact> Public Sub DialogsOpenFromTheirButtons()
        Start()
        f.NavigateDic("chat")
        Pump(300)
        Dim click = Sub(name As String) Run("Ribbon_ItemClick", New DevComponents.DotNetBar.ButtonItem(name), EventArgs.Empty)
        ' Each button must open its modal dialog, and Dialog cancels each one in turn.
        Assert.Contains("DialogForm", Dialog(Sub() ClickBar("btnSave"))) ' the save dialog
        Assert.Contains("frmBackup", Dialog(Sub() click("btnBackup")))
        Assert.Contains("frmSync", Dialog(Sub() click("btnSyncList")))
        Assert.Contains("frmAbout", Dialog(Sub() click("btnAbout")))
        Assert.Contains("FrmWebUpdate", Dialog(Sub() click("btnUpdate")))
    End Sub

    <Fact> Public Sub RegistrationRefusesAKey()
        Start()
        ' A serial code is stored and FakeTimeleft is set. CheckREG must return False, with any
        ' message it shows closed by Dialog, and the serial is removed afterwards.
        Registry.CurrentUser.CreateSubKey(CustomerKey).SetValue("SerialCode", "ABCDE-FGHIJ-KLMNO-PQRST")
        f.FakeTimeleft = 820710
        Dim ok As Boolean = True
        Dialog(Sub() ok = CBool(Run("CheckREG")))
        Assert.False(ok)
        Registry.CurrentUser.OpenSubKey(CustomerKey, True).DeleteValue("SerialCode")
    End Sub

    <Fact> Public Sub UpdateCheckFindsTheNewVersion()
        Start()
        ' GetInfo must find update information for the current database version. With auto update
        ' on and LastMonth set to -1, CheckAutoUpdate runs, and the test waits for the notify
        ' icon's Tag to become 2.
        Dim u As New WebUpdate With {.CurrentDicVer = f.DicFetch.DatabaseVersion}
        Assert.True(u.GetInfo())
        Registry.CurrentUser.CreateSubKey("Software\Francophonie\Peldatia\Update").SetValue("EnableAutoUpdte", "True")
        Registry.CurrentUser.CreateSubKey("Software\Francophonie\Peldatia\Update").SetValue("LastMonth", "-1")
        Run("CheckAutoUpdate")
        Pump(5000, Function() Equals(f.myNotifyIcon.Tag, 2))
        Assert.Equal(2, f.myNotifyIcon.Tag)
    End Sub

    <Fact> Public Sub ErrorReporterShowsAnUnhandledError()
        Dim su = GetType(FormMain).Assembly.GetType("Peldatia.Startup")
        ' OnThreadException is a private shared handler of Startup. Invoking it with a new
        ' exception must show frmErrorReporter, and no window is started.
        Assert.Contains("frmErrorReporter", Dialog(Sub() su.GetMethod("OnThreadException", Flags).Invoke(Nothing, {Nothing, New Threading.ThreadExceptionEventArgs(New Exception("test"))})))
    End Sub

    ''' <summary>The word's picture is drawn in its page; a click on it opens the picker; the one chosen is saved, shown and weighted.</summary>
    <Fact> Public Sub ThumbnailChosenIsSavedForTheWord()
        Start()
        f.NavigateDic("chat")
        Dim shown = Function() Engine.Runs.FirstOrDefault(Function(r) r.Picture IsNot Nothing AndAlso r.Href = "cmd://thumbnail_select")
        Pump(5000, Function() shown() IsNot Nothing)
        Dim file = IO.Path.Combine(FrDBConstants.myUserAppDataPath, "thumbs", "chat")
        ' The saved thumbnail is deleted, so finding it afterwards shows that the choice was
        ' written.
        IO.File.Delete(file)
        Dim pb As PictureBox = Nothing
        Dim pick = Sub(w As Form)
                       If Not TypeOf w Is ThumbnailSelector Then Return
                       ' pick keeps the last picture of the selector and clicks it through the
                       ' protected OnClick. Its pixel and Tag are compared afterwards with the
                       ' page and the weights file.
                       pb = w.Controls.OfType(Of FlowLayoutPanel).First.Controls.OfType(Of PictureBox).Last
                       GetType(Control).GetMethod("OnClick", Flags).Invoke(pb, {EventArgs.Empty})
                   End Sub
        Assert.Contains("ThumbnailSelector", Dialog(Sub() ClickLink("cmd://thumbnail_select"), pick))
        Assert.True(IO.File.Exists(file))
        Assert.Equal(CType(pb.Image, Bitmap).GetPixel(2, 2), CType(shown().Picture, Bitmap).GetPixel(2, 2))
        Dim weights = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "webstate", "imageweights.txt")
        ' The weights file must get a line holding the word, a tab, the chosen picture's Tag and a
        ' tab. That line is written later, so the test waits for it.
        Dim weighted = Function() IO.File.Exists(weights) AndAlso IO.File.ReadAllText(weights).Contains("chat" & vbTab & pb.Tag.ToString() & vbTab)
        Pump(5000, weighted)
        Assert.True(weighted())
    End Sub

    <Fact> Public Sub EveryClickOnARatingStarIsStored()
        Start()
        f.NavigateDic("rue")
        Pump(300)
        ' Each star from 1 to 5 is clicked on the page, and the stored rating must follow every
        ' click, not only the first.
        For i = 1 To 5
            ClickLink("cmd://studyflag" & i)
            Assert.Equal(i, f.myCustomize.SqlGetStudyListItemRating(f.myStatus.CurrentIdx))
        Next
    End Sub

    <Fact> Public Sub CtrlFFindsEachMatchInThePage()
        Start()
        f.NavigateDic("livre")
        Pump(300)
        Dim found As New List(Of Integer), said As String = Nothing, closedAt As Date? = Nothing
        Dim t As New Timer With {.Interval = 300}
        ' The find window is modal, so it is handled from a timer. Once the window is seen, the
        ' timer stops and "LIVRE" is searched three times, each time noting where the selection
        ' starts. Then "chaise" is searched, and the label is read before the window closes.
        AddHandler t.Tick, Sub()
                               Dim w = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Modal AndAlso x.Visible)
                               If w Is Nothing Then Return
                               t.Stop()
                               w.Controls.OfType(Of TextBox).First.Text = "LIVRE"
                               For i = 1 To 3
                                   w.AcceptButton.PerformClick()
                                   found.Add(Engine.SelectionStart)
                               Next
                               w.Controls.OfType(Of TextBox).First.Text = "chaise"
                               w.AcceptButton.PerformClick()
                               said = w.Controls.OfType(Of Label).First.Text
                               w.Close()
                               closedAt = Now
                           End Sub
        t.Start()
        Run("FrmMain_KeyDown", f, New KeyEventArgs(Keys.Control Or Keys.F))
        ' The find window opens inside this loop, which handles the keys SendKeys queued; the loop
        ' ends a while after the window is closed, once the window's own loop is over.
        Pump(5000, Function() closedAt.HasValue AndAlso Now > closedAt.Value.AddMilliseconds(300))
        t.Stop()
        Dim text = Engine.PageText, first = text.IndexOf("livre")
        ' The search ignores case. The third result is the first "livre" again, after the second
        ' match, so the search wraps around.
        Assert.Equal({first, text.IndexOf("livre", first + 1), first}, found)
        ' A word that is not on the page must be named in the window's label.
        Assert.Contains("chaise", said)
    End Sub

    <Fact> Public Sub ReferenceFoldersOpenByDoubleClickAndArrowKeys()
        Start()
        Key(Keys.F4)
        Dim folder = Rows.First(Function(r) r.Nodes.Count > 0 AndAlso Not r.IsExpanded)
        ' The tree's private rows list holds the rows as shown. y is the first pixel whose row
        ' index is the folder's, so the double click lands on that folder.
        Dim shown = CType(GetType(Aga.Controls.Tree.TreeViewAdv).GetField("rows", Flags).GetValue(f.LbLeft), List(Of Aga.Controls.Tree.Node))
        Dim y = Enumerable.Range(0, f.LbLeft.Height).First(Function(py) f.LbLeft.IndexFromY(py) = shown.IndexOf(folder))
        Dim input = Sub(name As String, e As EventArgs) GetType(Aga.Controls.Tree.TreeViewAdv).GetMethod(name, Flags).Invoke(f.LbLeft, {e})
        ' A double click opens the folder and a second one closes it. Right and Left on the
        ' selected folder must do the same.
        input("OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 100, y, 0))
        Assert.True(folder.IsExpanded)
        input("OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 100, y, 0))
        Assert.False(folder.IsExpanded)
        Sel(folder)
        input("OnKeyDown", New KeyEventArgs(Keys.Right))
        Assert.True(folder.IsExpanded)
        input("OnKeyDown", New KeyEventArgs(Keys.Left))
        Assert.False(folder.IsExpanded)
    End Sub

    <Fact> Public Sub QuavefenOnTheCommandLineOpensTheInstallDialog()
        ' A package downloaded to a folder whose name holds capitals.
        Dim file = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "Downloads")).FullName, "Proverbes.quavefen")
        ' The file name is copied with a capital P while the source file is lowercase, and the
        ' copy overwrites any earlier one.
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "tests", "data", "proverbes.quavefen"), file, True)
        Dim su = GetType(FormMain).Assembly.GetType("Peldatia.Startup")
        ' Main is invoked with the package path as its only argument and must open frmAddDict.
        Assert.Contains("frmAddDict", Dialog(Sub() su.GetMethod("Main", Flags).Invoke(Nothing, {New String() {file}})))
    End Sub

    <Fact> Public Sub TrialCounterLowersAndForcesRegistrationBelow30()
        ' Starting with 29 uses left must show frmREG and leave 28, so each start lowers the
        ' counter by one.
        Dim seen = Dialog(Sub() Start(29))
        Assert.Contains("frmREG", seen)
        Assert.Equal(28, CInt(Registry.CurrentUser.OpenSubKey(CustomerKey).GetValue("TimesLeft3")))
    End Sub
End Class
