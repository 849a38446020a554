' Builds the main window's ribbon and toolbar from localized text and images taken from
' FrResource. CreateBar is the entry point. It adds five ribbon tabs and two right-aligned
' drop-downs, fills the study, tools and help menus, and runs a registration countdown check that
' can end the process. It then fills ToolBar2 with the search box, navigation, save, highlight,
' font-size, speak and add-to-study-list controls, and finally builds the tray and HTML menus.
' CreateToolbarButton and CreateStriptMenuItem build single DotNetBar and WinForms menu items, and
' two shared mouse handlers give every highlight swatch a hover border.
Imports VB = Microsoft.VisualBasic
Imports DevComponents.DotNetBar
Imports System.ComponentModel
Imports System.Web 'HttpUtility.urlEncode()

Partial Public Class FormMain
    Inherits DevComponents.DotNetBar.RibbonForm

    'Facteur temp

    'Type toolbarbutton, simple handy function
    Private Function CreateToolbarButton(ByVal name As String, ByVal text As String, ByVal tooltip As String, ByVal IconResName As String, Optional ByVal GroupName As String = Nothing, Optional ByVal checked As Boolean = False) As ButtonItem
        ' The name becomes the item's Name, which identifies it, and text is its caption. Either
        ' may be Nothing; btnLeft and btnRight pass Nothing text to get icon-only buttons.
        Dim Btn As New ButtonItem(name, text)
        With Btn
            .ButtonStyle = eButtonStyle.ImageAndText
            ' VB string comparison treats Nothing as an empty string, so both Nothing and "" leave
            ' the tooltip unset.
            If tooltip <> Nothing Then .Tooltip = tooltip
            If IconResName IsNot Nothing Then .Image = FrResource.GetImage(IconResName)
            ' OptionGroup and Checked are set only when a group name is given, so the checked
            ' argument has no effect on ungrouped buttons.
            If String.IsNullOrEmpty(GroupName) = False Then
                .OptionGroup = GroupName
                .Checked = checked
            End If
        End With
        Return Btn
    End Function

    'Type Bouton 2, handy function
    Private Function CreateStriptMenuItem(ByVal name As String, ByVal text As String, ByVal tooltip As String, ByVal IconResName As String, Optional ByVal checked As Boolean = False, Optional ByVal IsMenuItem As Boolean = False, Optional ByVal GroupName As String = Nothing) As ToolStripMenuItem
        ' Builds a WinForms ToolStripMenuItem rather than a DotNetBar item. The text goes to the
        ' constructor and the name is assigned separately.
        Dim Btn As New ToolStripMenuItem(text)
        If IsMenuItem Then
            ' Only items flagged as menu items route their clicks to Menu_ItemClicked. Other items
            ' get no click handler here.
            AddHandler Btn.Click, AddressOf Menu_ItemClicked
        End If
        Btn.Name = name
        If tooltip <> Nothing Then Btn.ToolTipText = tooltip
        If IconResName IsNot Nothing Then
            Btn.Image = FrResource.GetImage(IconResName)
            ' Scaling is turned off so the resource image is drawn at its own size instead of
            ' being stretched to the strip's image size.
            Btn.ImageScaling = ToolStripItemImageScaling.None
        End If
        ' A ToolStripMenuItem has no option-group property, so the group name is carried in Tag
        ' for whatever code reads it.
        If GroupName IsNot Nothing Then Btn.Tag = GroupName
        Return Btn
    End Function

    ''' <summary>
    ''' Runs the whole UI setup in a fixed order: ribbon tabs, ribbon drop-downs, the registration
    ''' check, the toolbar, and then the tray and HTML menus. It must run only once, because each
    ''' call adds items again and subscribes the status handler a second time.
    ''' </summary>
    Private Sub CreateBar()
        'Using Suspend/Resume to prevent extra refresh
        ribbonCtrl.SuspendLayout()

        ' OnbtnStatusChange hears every BtnStatusChanged raised by myStatus from now on.
        AddHandler myStatus.BtnStatusChanged, AddressOf OnbtnStatusChange

        '-----------------------------
        '-------------Init------------
        '-----------------------------

        '-------------------
        '--- Ruban-Tab
        '-------------------

        'Insert a dummy text 
        Dim tbDummy As New LabelItem
        ' The dummy label is added before any tab, so it is the first entry in ribbonCtrl.Items
        ' and the tabs follow it.
        ribbonCtrl.Items.Add(tbDummy)


        ' Primary parent ribbon tab:
        '
        ' Create a new instance of the ribbon tab
        ' (RibbonTabItem) and add it to the RibbonControl like
        ' this: RibbonControl.Items.Add(YourRibbonTabItem);
        ribbonTabDict = New RibbonTabItem()
        ribbonTabDict.Name = "btnDic"
        ribbonTabDict.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        ' Only the dictionary tab starts checked, which makes it the selected tab when the form
        ' opens.
        ribbonTabDict.Checked = True
        ribbonTabDict.Text = FrResource.GetText("FrmMain.btnDic")
        ' The tooltip texts are fixed strings rather than FrResource lookups, so they do not
        ' change with the resource language. The F-key shortcuts they mention are not bound here.
        ribbonTabDict.Tooltip = "快捷键 F2"
        ribbonTabDict.HotFontBold = True
        ribbonTabDict.FontBold = True
        ribbonCtrl.Items.Add(ribbonTabDict)

        ribbonTabCg = New RibbonTabItem()
        ribbonTabCg.Name = "btnCG"
        ribbonTabCg.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        ribbonTabCg.Text = FrResource.GetText("FrmMain.btnCG")
        ribbonTabCg.Tooltip = "快捷键 F3"
        ribbonCtrl.Items.Add(ribbonTabCg)

        ribbonTabWiki = New RibbonTabItem()
        ribbonTabWiki.Name = "btnRef"
        ribbonTabWiki.Tooltip = "快捷键 F4"
        ribbonTabWiki.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        ribbonTabWiki.Text = FrResource.GetText("FrmMain.btnRef")
        ribbonCtrl.Items.Add(ribbonTabWiki)

        'Tablet whith buttons under (Liste d'étude)
        ribbonTabStudy = New RibbonTabItem()
        ribbonTabStudy.Name = "btnStudy"
        ribbonTabStudy.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        ribbonTabStudy.Text = FrResource.GetText("FrmMain.btnLists")
        ribbonTabStudy.Tooltip = "快捷键 F5"
        ' Clicking this tab opens its SubItems as a drop-down. The seven study buttons are
        ' attached further down.
        ribbonTabStudy.AutoExpandOnClick = True
        ribbonCtrl.Items.Add(ribbonTabStudy)

        'No under group in this one
        ribbonTabTrans = New RibbonTabItem()
        ribbonTabTrans.Name = "btnTrans"
        ribbonTabTrans.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        ribbonTabTrans.Text = FrResource.GetText("FrmMain.btnSpeak")
        ' This tab gets no SubItems anywhere in this method.
        ribbonCtrl.Items.Add(ribbonTabTrans)

        'Right
        ribbonBtnSetting = New ButtonItem()
        ' Far alignment pushes the settings and help buttons to the right end of the ribbon, and
        ' their order there follows the order they are added.
        ribbonBtnSetting.ItemAlignment = eItemAlignment.Far
        ribbonBtnSetting.AutoExpandOnClick = True
        ribbonBtnSetting.Text = "工具"
        ribbonBtnSetting.HotForeColor = Color.Black
        ribbonCtrl.Items.Add(ribbonBtnSetting)

        ribbonBtnHelp = New ButtonItem()
        ribbonBtnHelp.ItemAlignment = eItemAlignment.Far
        ribbonBtnHelp.HotForeColor = Color.Black
        ribbonBtnHelp.Text = "帮助"
        ribbonBtnHelp.AutoExpandOnClick = True
        ribbonCtrl.Items.Add(ribbonBtnHelp)

        ' Next create the button that will go into the ribbon
        ' tab. There are different types of buttons but I will 
        ' use ButtonItem in my example which can serve as a regular 
        ' button or as a container for other item buttons. 
        Dim ribbonBtnStudyList As New ButtonItem("btnStudyList", FrResource.GetText("FrmMain.btnStudyList"))
        ' Each ribbon button's first constructor argument is its item Name and the second is its
        ' localized caption. Other code can identify the button by that Name.
        ribbonBtnStudyList.Image = FrResource.GetImage("folder_studylist.png")
        ribbonBtnStudyList.HotForeColor = Color.Black

        Dim ribbonBtnNote As New ButtonItem("btnNote", FrResource.GetText("FrmMain.btnNote"))
        ribbonBtnNote.Image = FrResource.GetImage("folder_note.png")
        ribbonBtnNote.HotForeColor = Color.Black

        Dim ribbonBtnCusList As New ButtonItem("btnCusList", FrResource.GetText("FrmMain.btnCusList"))
        ribbonBtnCusList.HotForeColor = Color.Black
        ribbonBtnCusList.Image = FrResource.GetImage("folder_cus.png")

        Dim ribbonBtnHis As New ButtonItem("btnHis", FrResource.GetText("FrmMain.btnHis"))
        ribbonBtnHis.HotForeColor = Color.Black
        ribbonBtnHis.Image = FrResource.GetImage("folder_his.png")

        Dim ribbonBtnListMng As New ButtonItem("btnRunListMng", FrResource.GetText("FrmMain.btnListMng"))
        ribbonBtnListMng.HotForeColor = Color.Black
        ribbonBtnListMng.Image = FrResource.GetImage("btnRunListMng.png")
        ' BeginGroup draws a separator before list management, which splits the four list folders
        ' from the management, sync and backup actions.
        ribbonBtnListMng.BeginGroup = True

        Dim ribbonBtnSyncList As New ButtonItem("btnSyncList", FrResource.GetText("FrmMain.btnSyncList"))
        ribbonBtnSyncList.HotForeColor = Color.Black
        ribbonBtnSyncList.Image = FrResource.GetImage("btnSyncList.png")

        Dim ribbonBtnBackup As New ButtonItem("btnBackup", FrResource.GetText("FrmMain.btnBackup"))
        ribbonBtnBackup.HotForeColor = Color.Black
        ribbonBtnBackup.Image = FrResource.GetImage("btnBackup.png")

        ' Then add the button(s) to the ribbon tab
        ribbonTabStudy.SubItems.Add(ribbonBtnStudyList)
        ' SubItems display in the order they are added.
        ribbonTabStudy.SubItems.Add(ribbonBtnNote)
        ribbonTabStudy.SubItems.Add(ribbonBtnCusList)
        ribbonTabStudy.SubItems.Add(ribbonBtnHis)
        ribbonTabStudy.SubItems.Add(ribbonBtnListMng)
        ribbonTabStudy.SubItems.Add(ribbonBtnSyncList)
        ribbonTabStudy.SubItems.Add(ribbonBtnBackup)

        '----Outils
        Dim ribbonBtnKeyToolBar As New ButtonItem("btnKeyToolBar", FrResource.GetText("FrmMain.btnKeyToolBar"))
        ribbonBtnKeyToolBar.HotForeColor = Color.Black
        ribbonBtnKeyToolBar.Image = FrResource.GetImage("btnKeyToolBar.png")

        Dim ribbonBtnMakeCusDict As New ButtonItem("btnCusdic", FrResource.GetText("FrmMain.btnCusdic"))
        ribbonBtnMakeCusDict.HotForeColor = Color.Black
        ribbonBtnMakeCusDict.Image = FrResource.GetImage("btnCusdic.png")

        Dim ribbonBtnReview As New ButtonItem("btnReview", FrResource.GetText("FrmMain.btnReview"))
        ribbonBtnReview.HotForeColor = Color.Black
        ribbonBtnReview.Image = FrResource.GetImage("btnReview.png")

        '------Speak
        Dim ribbonBtnParler As New ButtonItem("btnParler", FrResource.GetText("Parler.Title"))
        ribbonBtnParler.HotForeColor = Color.Black
        ribbonBtnParler.Image = FrResource.GetImage("btnRunSpkSmall.png")

        ' btnMouseHighLight and btnMouseAuto are assigned to form fields rather than locals, so
        ' their state can still be reached after CreateBar returns.
        btnMouseHighLight = New ButtonItem("btnMouseHighLight", FrResource.GetText("FrmMouse.HighLightCap"))
        btnMouseHighLight.HotForeColor = Color.Black
        btnMouseHighLight.Image = FrResource.GetImage("btnMouseHighLight.png")

        btnMouseAuto = New ButtonItem("btnMouseAuto", FrResource.GetText("FrmMain.btnMouseAuto"))
        btnMouseAuto.HotForeColor = Color.Black
        btnMouseAuto.Image = FrResource.GetImage("btnMouseAuto.png")

        Dim ribbonBtnOption As New ButtonItem("btnOption", FrResource.GetText("FrmMain.btnOption"))
        ribbonBtnOption.HotForeColor = Color.Black
        ribbonBtnOption.Image = FrResource.GetImage("btnOption.png")


        ' Then add the button(s) to the settings button
        ribbonBtnSetting.SubItems.Add(ribbonBtnKeyToolBar)
        ribbonBtnSetting.SubItems.Add(ribbonBtnMakeCusDict)
        ribbonBtnSetting.SubItems.Add(ribbonBtnReview)
        ribbonBtnSetting.SubItems.Add(ribbonBtnParler)
        ' A separator is placed above the two mouse-related entries in the tools menu.
        btnMouseHighLight.BeginGroup = True
        ribbonBtnSetting.SubItems.Add(btnMouseHighLight)
        ribbonBtnSetting.SubItems.Add(btnMouseAuto)
        ribbonBtnSetting.SubItems.Add(ribbonBtnOption)

        'Once you are done setting up the elements on the bar, 
        'resume the layout.
        ribbonCtrl.ResumeLayout()

        '------Aide
        Dim BtnHelp As New ButtonItem("btnBienvenu", FrResource.GetText("FrmMain.btnBienvenu"))
        ' The help menu items are created and attached after ribbonCtrl.ResumeLayout, outside the
        ' suspended block.
        BtnHelp.HotForeColor = Color.Black

        Dim BtnUpdate As New ButtonItem("btnUpdate", FrResource.GetText("FrmMain.btnUpdate"))
        BtnUpdate.HotForeColor = Color.Black
        BtnUpdate.Image = FrResource.GetImage("btnUpdate.png")

        Dim BtnWebSite As New ButtonItem("btnWebSite", FrResource.GetText("FrmMain.btnWebSite"))
        BtnWebSite.HotForeColor = Color.Black

        Dim BtnExWord As New ButtonItem("btnExword", FrResource.GetText("FrmMain.btnExword"))
        BtnExWord.HotForeColor = Color.Black
        BtnExWord.Image = FrResource.GetImage("btnExWord.png")

        Dim BtnShowHelp As New ButtonItem("btnShowHelp", FrResource.GetText("FrmMain.btnShowHelp"))
        BtnShowHelp.HotForeColor = Color.Black
        BtnShowHelp.BeginGroup = True
        BtnShowHelp.Image = FrResource.GetImage("btnShowHelp.png")

        Dim BtnAbout As New ButtonItem("btnAbout", FrResource.GetText("FrmMain.btnAbout"))
        BtnAbout.HotForeColor = Color.Black

        ribbonBtnHelp.SubItems.Add(BtnHelp)
        ribbonBtnHelp.SubItems.Add(BtnUpdate)
        ribbonBtnHelp.SubItems.Add(BtnWebSite)
        ribbonBtnHelp.SubItems.Add(BtnExWord)
        ribbonBtnHelp.SubItems.Add(BtnShowHelp)

        ' When FakeTimeleft differs from this constant, a register entry is added to the help menu
        ' and the current value is written to the current user's registry as TimesLeft3. When it
        ' equals the constant, neither step runs.
        If FakeTimeleft <> 820710 Then
            Dim BtnReg As New ButtonItem("btnReg", FrResource.GetText("FrmMain.btnRegister"))
            BtnReg.Image = FrResource.GetImage("btnReg.png")
            BtnReg.HotForeColor = Color.Black

            ribbonBtnHelp.SubItems.Add(BtnReg)
            SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "TimesLeft3", FakeTimeleft)
        End If

        'Force user to register
        If FakeTimeleft < 30 Then
            ' Below 30 the form is disabled and hidden while frmREG is shown modally. A Yes result
            ' ends the process at once. A value below 1 shows a message and the registration help
            ' and then ends. Anything else restores the form. For example, 15 with a non-Yes
            ' result brings the window back, while 0 with a non-Yes result exits.
            Dim reg1 As New frmREG
            Me.Enabled = False
            Me.Visible = False
            If reg1.ShowDialog = Windows.Forms.DialogResult.Yes Then
                End
            ElseIf FakeTimeleft < 1 Then
                MsgBox(FrResource.GetText("reg1"), MsgBoxStyle.Information, FrResource.GetText("reg0"))
                ' The form's window handle is passed as a 32-bit integer.
                SystemCtrl.showRegHelp(Me.Handle.ToInt32)
                End
            Else
                Me.Enabled = True
                Me.Visible = True
            End If
        End If

        ' About is added after the registration block, so it is always the last help entry,
        ' whether or not the register entry exists.
        ribbonBtnHelp.SubItems.Add(BtnAbout)

        '-----------------------------
        '-------------Toolbar------------
        '-----------------------------

        ToolBar2.SuspendLayout()
        ' Toolbar tooltips follow the config flag as read at this moment. This line does not track
        ' later changes to the flag.
        ToolBar2.ShowToolTips = myStatus.config.System_ShowToolTip
        ToolBar2.BackColor = Color.White

        '【Les boutons】
        '-----------------------------------------------
        '-------------Toolbar: cherchercher-------------
        '-----------------------------------------------

        Dim lbliSearch As New LabelItem("lbsearch", FrResource.GetText("FrmMain.LbSearch"))
        lbliSearch.ForeColor = Color.Black
        lbliSearch.PaddingLeft = 10
        ToolBar2.Items.Add(lbliSearch)

        '入力欄
        cbSearch = New ComboBoxItem()
        Me.ImeMode = Windows.Forms.ImeMode.Hangul  '保证首次点入也是全的
        cbSearch.ComboBoxEx.BackColor = Color.White
        cbSearch.ComboBoxEx.ImeMode = Windows.Forms.ImeMode.Hangul
        ' The width is taken from the form once, at setup. For example, a form 1200 wide gives a
        ' 680-wide box, and nothing here adjusts it when the form is resized.
        cbSearch.ComboWidth = Me.Width - 520
        ' The box borrows LbLeft's font family at a fixed size of 11.
        cbSearch.ComboBoxEx.Font = New Font(LbLeft.Font.FontFamily, 11)
        cbSearch.Tooltip = FrResource.GetText("FrmMain.ToolTip_cbSearch")
        ' Key, wheel and focus events are taken from the inner ComboBoxEx, while text changes come
        ' through the ComboBoxItem's own ComboBoxTextChanged event.
        AddHandler cbSearch.ComboBoxEx.KeyPress, AddressOf cbSearch_KeyPress
        AddHandler cbSearch.ComboBoxEx.KeyDown, AddressOf cbSearch_KeyDown
        AddHandler cbSearch.ComboBoxEx.MouseWheel, AddressOf cbSearch_MouseWheel
        AddHandler cbSearch.ComboBoxTextChanged, AddressOf cbSearch_TextChanged
        AddHandler cbSearch.ComboBoxEx.GotFocus, AddressOf cbSearch_GotFocus

        cbSearch.AlwaysShowCaption = True
        ' DropDown style lets the user type free text as well as pick from the list.
        cbSearch.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        ToolBar2.Items.Add(cbSearch)

        'Bouton avance
        Dim btnSearch As New ButtonItem("btnSearch")
        ' The search button has an icon but no caption. Clicking it opens four search-mode
        ' entries, which have no tooltip or icon.
        btnSearch.Image = FrResource.GetImage("btnSearch.png")
        btnSearch.Tooltip = FrResource.GetText("FrmMain.AdvSearchTip")
        btnSearch.AutoExpandOnClick = True
        ToolBar2.Items.Add(btnSearch)
        btnSearch.SubItems.Add(CreateToolbarButton("btnNormalSearch", FrResource.GetText("FrmMain.AdvSearch0"), Nothing, Nothing))
        btnSearch.SubItems.Add(CreateToolbarButton("btnDistanceSearch", FrResource.GetText("FrmMain.AdvSearch1"), Nothing, Nothing))
        btnSearch.SubItems.Add(CreateToolbarButton("btnFullTxtSearch", FrResource.GetText("FrmMain.AdvSearch2"), Nothing, Nothing))
        btnSearch.SubItems.Add(CreateToolbarButton("btnSearchInContext", FrResource.GetText("FrmMain.AdvSearch3"), Nothing, Nothing))

        '<-
        Dim btn As ButtonItem = CreateToolbarButton("btnLeft", Nothing, "快捷键 Ctrl + ←", "btnLeft.png")
        ' The separator starts the navigation group. Both arrow buttons are icon-only.
        btn.BeginGroup = True
        ToolBar2.Items.Add(btn)
        '->
        ToolBar2.Items.Add(CreateToolbarButton("btnRight", Nothing, "快捷键 Ctrl + →", "btnRight.png"))

        '-----------------------------------------------
        '-------------Toolbar: 热点--------------
        '-----------------------------------------------

        ToolBar2.Items.Add(CreateToolbarButton("btnSave", FrResource.GetText("FrmMain.btnSave"), "快捷键 Ctrl + S", "btnSave.png"))

        '高亮
        Dim btnHighLight As New ButtonItem("btnHighLight", FrResource.GetText("FrmMain.btnHighLight"))
        btnHighLight.Image = FrResource.GetImage("btnHighLight.png")
        btnHighLight.ButtonStyle = eButtonStyle.ImageAndText
        ' Every swatch gets the same name "mnuHightLight", so only its BackColor, or the last
        ' entry's caption, tells one swatch from another. All of them share the two hover
        ' handlers.
        Dim subMenu As New LabelItem("mnuHightLight")
        subMenu.BackColor = Color.Yellow
        subMenu.Width = 150
        ' The first swatch is 23 high and the rest are 25.
        subMenu.Height = 23
        AddHandler subMenu.MouseEnter, AddressOf HightlightMenuMouseEnter
        AddHandler subMenu.MouseLeave, AddressOf HightlightMenuMouseLeave
        btnHighLight.SubItems.Add(subMenu)
        subMenu = New LabelItem("mnuHightLight")
        subMenu.Width = 150
        subMenu.Height = 25
        AddHandler subMenu.MouseEnter, AddressOf HightlightMenuMouseEnter
        AddHandler subMenu.MouseLeave, AddressOf HightlightMenuMouseLeave
        subMenu.BackColor = Color.CornflowerBlue
        btnHighLight.SubItems.Add(subMenu)
        subMenu = New LabelItem("mnuHightLight")
        subMenu.BackColor = Color.Coral
        subMenu.Width = 150
        subMenu.Height = 25
        AddHandler subMenu.MouseEnter, AddressOf HightlightMenuMouseEnter
        AddHandler subMenu.MouseLeave, AddressOf HightlightMenuMouseLeave
        btnHighLight.SubItems.Add(subMenu)
        subMenu = New LabelItem("mnuHightLight")
        subMenu.BackColor = Color.GreenYellow
        subMenu.Width = 150
        subMenu.Height = 25
        AddHandler subMenu.MouseEnter, AddressOf HightlightMenuMouseEnter
        AddHandler subMenu.MouseLeave, AddressOf HightlightMenuMouseLeave
        btnHighLight.SubItems.Add(subMenu)
        subMenu = New LabelItem("mnuHightLight")
        subMenu.BackColor = Color.Aqua
        subMenu.Width = 150
        subMenu.Height = 25
        AddHandler subMenu.MouseEnter, AddressOf HightlightMenuMouseEnter
        AddHandler subMenu.MouseLeave, AddressOf HightlightMenuMouseLeave
        btnHighLight.SubItems.Add(subMenu)
        subMenu = New LabelItem("mnuHightLight")
        subMenu.BackColor = Color.MistyRose
        subMenu.Width = 150
        subMenu.Height = 25
        AddHandler subMenu.MouseEnter, AddressOf HightlightMenuMouseEnter
        AddHandler subMenu.MouseLeave, AddressOf HightlightMenuMouseLeave
        btnHighLight.SubItems.Add(subMenu)
        subMenu = New LabelItem("mnuHightLight")
        subMenu.BackColor = Color.DarkOrange
        subMenu.Width = 150
        subMenu.Height = 25
        AddHandler subMenu.MouseEnter, AddressOf HightlightMenuMouseEnter
        AddHandler subMenu.MouseLeave, AddressOf HightlightMenuMouseLeave
        btnHighLight.SubItems.Add(subMenu)
        ' The last entry has a caption and no back color, which sets it apart from the colored
        ' swatches as the remove-highlight entry.
        subMenu = New LabelItem("mnuHightLight", FrResource.GetText("FrmMain.btnRemoveHighLight"))
        subMenu.Width = 150
        subMenu.Height = 25
        subMenu.TextAlignment = Drawing.StringAlignment.Center
        AddHandler subMenu.MouseEnter, AddressOf HightlightMenuMouseEnter
        AddHandler subMenu.MouseLeave, AddressOf HightlightMenuMouseLeave
        subMenu.ForeColor = Color.Black
        btnHighLight.SubItems.Add(subMenu)
        ToolBar2.Items.Add(btnHighLight)


        '字体--------------------------------
        btnSearch = New ButtonItem("btnFont", FrResource.GetText("FrmMain.btnFont"))
        btnSearch.ButtonStyle = eButtonStyle.ImageAndText
        btnSearch.Image = FrResource.GetImage("btnFont.png")
        btnSearch.AutoExpandOnClick = True
        ToolBar2.Items.Add(btnSearch)
        ' The five font entries share FontGroup, and each is checked when the configured size
        ' equals its value: 13, 11, 10, 9 or 8. A size of 10 checks btnFont_2. A size of 12
        ' matches none, so nothing is checked.
        btnSearch.SubItems.Add(CreateToolbarButton("btnFont_0", FrResource.GetText("FrmMain.btnFont_0"), Nothing, Nothing, "FontGroup", myStatus.config.System_FontSize = 13))
        btnSearch.SubItems.Add(CreateToolbarButton("btnFont_1", FrResource.GetText("FrmMain.btnFont_1"), Nothing, Nothing, "FontGroup", myStatus.config.System_FontSize = 11))
        btnSearch.SubItems.Add(CreateToolbarButton("btnFont_2", FrResource.GetText("FrmMain.btnFont_2"), Nothing, Nothing, "FontGroup", myStatus.config.System_FontSize = 10))
        btnSearch.SubItems.Add(CreateToolbarButton("btnFont_3", FrResource.GetText("FrmMain.btnFont_3"), Nothing, Nothing, "FontGroup", myStatus.config.System_FontSize = 9))
        btnSearch.SubItems.Add(CreateToolbarButton("btnFont_4", FrResource.GetText("FrmMain.btnFont_4"), Nothing, Nothing, "FontGroup", myStatus.config.System_FontSize = 8))

        'Sonorisation
        ToolBar2.Items.Add(CreateToolbarButton("btnToolSpeak", FrResource.GetText("FrmMain.btnToolSpeak"), FrResource.GetText("FrmMain.btnToolSpeakTip") + myStatus.config.ShortCut_SpeakName, "btnToolSpeak.png"))

        '-----------------------------------------------
        '-------------Toolbar: ajouter le mot dans la liste d'étude-------------
        '-----------------------------------------------

        Dim btnLists As New ButtonItem("btnAddToStudyList", FrResource.GetText("FrmMain.btnAddToStudyList"))
        btnLists.Image = FrResource.GetImage("btnAddToStudyList.png")
        btnLists.ButtonStyle = eButtonStyle.ImageAndText
        ' This tooltip is also a fixed string, and the shortcut it names is not bound here.
        btnLists.Tooltip = "默认快捷键 Ctrl + A"

        Dim catBtn As ButtonItem
        ' Adds one entry per study category whose Tombstone is False. Every entry has the name
        ' "mnuAddStudyCat", so the CategoryId in Tag is what identifies the target list. With
        ' categories id 3 (live) and id 5 (tombstoned), only id 3 appears.
        For Each it As StudyCategoryItemSQL In myCustomize.StudyCategory
            If it.Tombstone = False Then
                catBtn = CreateToolbarButton("mnuAddStudyCat", it.Name, Nothing, Nothing)
                catBtn.Tag = it.CategoryId
                btnLists.SubItems.Add(catBtn)
            End If
        Next
        ' The manage-categories entry always comes last, after a separator. If there are no live
        ' categories, it is the only entry.
        catBtn = CreateToolbarButton("mnuAddStudyCatSet", FrResource.GetText("FrmMain.btnManageCat"), Nothing, "category16.png")
        catBtn.BeginGroup = True
        btnLists.SubItems.Add(catBtn)
        ToolBar2.Items.Add(btnLists)

        ' The False argument resumes layout without forcing an immediate layout pass.
        ToolBar2.ResumeLayout(False)

        '-----------------------------
        '-------------SystemTray------------
        '-----------------------------

        CreateNotifyIconMenu()
        ' The tray menu and the HTML menu are built only after the ribbon and toolbar are
        ' complete.
        CreateHTMLMenu()
    End Sub

    ''' <summary>
    ''' Shared hover handler for every highlight swatch: it draws a single-line border in RGB
    ''' 51,153,255 around the label under the mouse.
    ''' </summary>
    Private Sub HightlightMenuMouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        With DirectCast(sender, LabelItem)
            .BorderType = eBorderType.SingleLine
            .SingleLineColor = Color.FromArgb(51, 153, 255)
        End With
    End Sub

    ''' <summary>
    ''' Removes the border on mouse leave, so only the swatch under the pointer stays outlined.
    ''' </summary>
    Private Sub HightlightMenuMouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        With DirectCast(sender, LabelItem)
            .BorderType = eBorderType.None
        End With
    End Sub

End Class
