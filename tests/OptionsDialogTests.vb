Imports System.IO
Imports Microsoft.Win32
Imports Peldatia
Imports Xunit

''' <summary>The options dialog driven as the program drives it: opened on a configuration (on a named tab or
''' by clicking one), a setting changed on a panel, then OK or Cancel; reopening shows what was kept.</summary>
Public Class OptionsDialogTests
    ''' <summary>
    ''' The current-user registry key holding the update switch, which the update panel writes and
    ''' reads.
    ''' </summary>
    Private Const UpdateKey As String = "Software\Francophonie\Peldatia\Update"

    ''' <summary>
    ''' Holds an exception thrown by an act inside the dialog, so Check can rethrow it once
    ''' ShowDialog returns. It is Shared, so only one Answer can be pending at a time.
    ''' </summary>
    Private Shared failure As Exception

    ''' <summary>Answers the next options dialog to open: runs act once it is up, then presses OK or Cancel.</summary>
    Private Shared Sub Answer(ByVal ok As Boolean, ByVal act As Action(Of frmConfiguration))
        ' Cleared so a failure left over from an earlier dialog is not reported again.
        failure = Nothing
        ' ShowDialog blocks the test's call, so this timer is the way in: the dialog's own message
        ' loop runs Tick every 100 ms until the dialog appears.
        Dim tm As New Timer With {.Interval = 100}
        AddHandler tm.Tick, Sub()
            ' Before the dialog is visible nothing is found, and the tick simply waits for the
            ' next one.
            Dim f = Application.OpenForms.OfType(Of frmConfiguration).FirstOrDefault(Function(x) x.Visible)
            If f Is Nothing Then Return
            ' Disposed before act runs, because act may pump messages (Panel calls DoEvents), and
            ' a live timer could then re-enter this handler.
            tm.Dispose()
            Try
                act(f)
            Catch ex As Exception
                failure = ex
            End Try
            ' Button1 is pressed only when OK was asked for and act succeeded. A failed act
            ' presses Button2 instead, so its half-made change is cancelled and the modal loop
            ' still ends instead of hanging the test.
            If ok AndAlso failure Is Nothing Then f.Button1.PerformClick() Else f.Button2.PerformClick()
        End Sub
        tm.Start()
    End Sub

    Private Shared Sub Check()
        ' Wrapping keeps the original exception as the inner one and marks that it was thrown
        ' inside the dialog.
        If failure IsNot Nothing Then Throw New Exception("in the dialog", failure)
    End Sub

    ''' <summary>Shows frmConfiguration(c, dl, Nothing, loadTab) modally and answers it.</summary>
    Private Shared Function Dialog(ByVal c As Configuration, ByVal loadTab As String, ByVal ok As Boolean, ByVal act As Action(Of frmConfiguration), Optional ByVal dl As FrDataBase.DicLibsWindows = Nothing) As DialogResult
        ' Must be armed before ShowDialog, which does not return until a button is pressed.
        Answer(ok, act)
        Using f As New frmConfiguration(c, dl, Nothing, loadTab)
            Dim r = f.ShowDialog()
            ' Check runs after the modal loop ends, so an assertion that failed inside act fails
            ' the test here, while Using still disposes the dialog.
            Check()
            Return r
        End Using
    End Function

    ''' <summary>The panel on show: the one opened with the dialog, or the one a click on the tab named shows.</summary>
    Private Shared Function Panel(Of T As UserControl)(ByVal f As frmConfiguration, Optional ByVal tab As String = Nothing) As T
        ' A tab name clicks that side-bar tab, and DoEvents lets the new panel be put in place.
        ' Single throws unless exactly one panel of type T is shown; with T as UserControl it
        ' returns whichever panel is on show.
        If tab IsNot Nothing Then f.SideBar.Tabs(tab).RaiseClick()
        Application.DoEvents()
        Return f.CtrlPanel.Controls.OfType(Of T).Single()
    End Function

    ''' <summary>Raises a control's event as the keyboard or mouse raises it (SendKeys and xdotool do not reach a test's window).</summary>
    Private Shared Sub Raise(ByVal c As Control, ByVal onEvent As String, ByVal e As EventArgs)
        ' Calls Control's protected On… method by name, so the control's handlers run as they
        ' would for real input. A misspelt name makes GetMethod return Nothing, and the call then
        ' throws.
        GetType(Control).GetMethod(onEvent, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {e})
    End Sub

    <Fact> Public Sub SystemPanelShowsAndSavesTheStartAndWindowSettings()
        Dim c As New Configuration With {.System_ShowToolTip = True, .System_RunMin = False}
        Assert.Equal(DialogResult.OK, Dialog(c, Nothing, True, Sub(f)
            ' Opened with no tab, the dialog shows no panel until a tab is clicked.
            Assert.Empty(f.CtrlPanel.Controls)
            Dim p = Panel(Of optSystem)(f, "btnSystem")
            Assert.True(p.cbShowToolTip.Checked)
            p.cbShowToolTip.Checked = False
            p.cbRunMin.Checked = True
        End Sub))
        Assert.False(c.System_ShowToolTip)
        Assert.True(c.System_RunMin)
        ' Cancel round: the panel shows the values OK saved, and the change made here is dropped.
        Dialog(c, Nothing, False, Sub(f)
            Dim p = Panel(Of optSystem)(f, "btnSystem")
            Assert.False(p.cbShowToolTip.Checked)
            Assert.True(p.cbRunMin.Checked)
            p.cbRunMin.Checked = False
        End Sub)
        Assert.True(c.System_RunMin)
    End Sub

    <Fact> Public Sub ShortCutsPanelRecordsTheKeysPressed()
        Dim c As New Configuration
        Dialog(c, Nothing, True, Sub(f)
            Dim p = Panel(Of optShortCuts)(f, "btnShortCuts")
            Dim box = p.tbMiniMainFrm.Controls.OfType(Of TextBox).Single()
            Assert.Equal("Ctrl + M", box.Text)
            ' A key-down of Shift alone, with Ctrl and Shift held, comes first; only the K that
            ' follows completes the combination shown in the box.
            Raise(box, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.Shift Or Keys.ShiftKey))
            Raise(box, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.Shift Or Keys.K))
            Assert.Equal("Ctrl + Shift + K", box.Text)
            p.cbScreenKey.Checked = False
        End Sub)
        Assert.Equal(Keys.Control Or Keys.Shift Or Keys.K, c.ShortCut_MiniMainFrm)
        Assert.False(c.ScreenKey_EnableShortCut)
        ' The speak shortcut was not touched, so it keeps its default of Ctrl+Alt+S.
        Assert.Equal(Keys.Control Or Keys.Alt Or Keys.S, c.ShortCut_Speak)
    End Sub

    <Fact> Public Sub MousePanelOpenedOnItsTabSavesDelayAndModifierCapture()
        Dim c As New Configuration With {.Mouse_CapDelay = 700}
        Dialog(c, "btnMouse", True, Sub(f)
            ' Opened with loadTab "btnMouse", the mouse panel is on show without clicking a tab.
            Dim p = Panel(Of optMouse)(f)
            ' 700D because NumericUpDown.Value is a Decimal and Assert.Equal needs both sides of
            ' the same type.
            Assert.Equal(700D, p.numDelay.Value)
            Assert.True(p.cbMouseAuto.Checked)
            p.numDelay.Value = 1200
            p.cbShift.Checked = True
        End Sub)
        Assert.Equal(1200, c.Mouse_CapDelay)
        Assert.True(c.Mouse_CapWhileShift)
        ' Ticking Shift while automatic capture is on is saved as the capture-while-modifier
        ' status.
        Assert.Equal(Configuration.MouseCapStatuses.CapWhileModifyKey, c.Mouse_CapStatus)
    End Sub

    <Fact> Public Sub ScreenKeyPanelSavesOpacityPhrasesAndInputKeyAndShowsThemAgain()
        Dim c As New Configuration
        Dialog(c, Nothing, True, Sub(f)
            Dim p = Panel(Of optScreenKey)(f, "btnScreenKey")
            p.TrackBarOpacity.Value = 45
            p.TextBox1.Text = "Bien à vous,"
            p.gbSpace.Checked = True
        End Sub)
        ' The track bar's 45 is saved as 0.45, and the ticked space option as input type 1.
        Assert.Equal(0.45, c.ScreenKey_Opacity)
        Assert.Equal("Bien à vous,", c.Screenkey_ShortCutStr1)
        Assert.Equal(1, c.Screenkey_InputType)
        Dialog(c, Nothing, False, Sub(f)
            Dim p = Panel(Of optScreenKey)(f, "btnScreenKey")
            Assert.Equal(45, p.TrackBarOpacity.Value)
            Assert.True(p.gbSpace.Checked)
        End Sub)
        ' The screen keyboard started after the main window saved the settings fades to that opacity.
        Dim file = FrDataBase.FrDBConstants.myUserAppDataPath & "\Configuration.xml"
        Dim saved = If(IO.File.Exists(file), IO.File.ReadAllBytes(file), Nothing)
        Try
            c.ScreenKey_EnableShortCut = False ' no key filter left behind for the tests that follow
            ' Saved before FrmFrkey is made, so the 0.45 opacity is on disk when the window
            ' starts.
            Configuration.SaveConfiguration(c)
            Using k As New FrmFrkey
                k.Show()
                ' Leaving its first panel with the mouse starts the fade; the opacity is compared
                ' to two decimal places.
                Raise(k.Controls.OfType(Of Panel).First(), "OnMouseLeave", EventArgs.Empty)
                Assert.Equal(0.45, k.Opacity, 2)
                k.Close()
            End Using
        Finally
            If saved Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllBytes(file, saved)
        End Try
    End Sub

    <Fact> Public Sub UpdatePanelSwitchIsWhereTheMainWindowReadsItAndProxyIsKept()
        ' Starts from "False" so the panel opens with Disable chosen.
        Registry.CurrentUser.CreateSubKey(UpdateKey).SetValue("EnableAutoUpdte", "False")
        Dim c As New Configuration
        Dialog(c, "btnUpdate", True, Sub(f)
            Dim p = Panel(Of optAutoUpdate)(f)
            Assert.True(p.rbDisable.Checked)
            p.rbEnable.Checked = True
            ' The surrounding spaces are trimmed on save, giving "jean"; the password is kept
            ' exactly as typed.
            p.tbUser.Text = " jean "
            p.tbPass.Text = "secret"
        End Sub)
        ' The switch is saved to the registry rather than to the Configuration, so it is read from
        ' there, with "False" as the default.
        Assert.Equal("True", CStr(SystemCtrl.RegReadData_User(UpdateKey, "EnableAutoUpdte", "False")))
        Assert.Equal("jean", c.NET_Proxy_UserName)
        Assert.Equal("secret", c.NET_Proxy_Password)
        ' Choosing Disable and then pressing Cancel leaves the registry at "True".
        Dialog(c, "btnUpdate", False, Sub(f) Panel(Of optAutoUpdate)(f).rbDisable.Checked = True)
        Assert.Equal("True", CStr(SystemCtrl.RegReadData_User(UpdateKey, "EnableAutoUpdte", "False")))
        ' Puts the switch back to "False" for the tests that follow.
        Registry.CurrentUser.CreateSubKey(UpdateKey).SetValue("EnableAutoUpdte", "False")
    End Sub

    <Fact> Public Sub RegistrationPanelShowsMachineCodeAndWordCount()
        Dim c As New Configuration With {.System_WordCount = 42}
        Dialog(c, Nothing, True, Sub(f)
            Dim p = Panel(Of optReg)(f, "btnReg")
            Assert.Contains(SystemCtrl.getMachineCode(), p.TextBox1.Text)
            Assert.EndsWith("42", p.lbNum.Text)
        End Sub)
    End Sub

    ''' <summary>Every public setting, as text, to tell whether Cancel left any of them changed.</summary>
    Private Shared Function Settings(ByVal c As Configuration) As String
        ' Joins name=value for every public field of Configuration with "|". Arrays are spelled
        ' out with commas, since their ToString gives only the type name, and a Nothing value
        ' shows as "name=".
        Return String.Join("|", GetType(Configuration).GetFields().Select(Function(fi) fi.Name & "=" & If(TypeOf fi.GetValue(c) Is Array, String.Join(",", CType(fi.GetValue(c), Array).Cast(Of Object)), fi.GetValue(c)?.ToString())))
    End Function

    <Fact> Public Sub CancelKeepsEveryPanelsSettings()
        Dim c As New Configuration
        Dim before = Settings(c)
        ' Every panel is visited and changed before Cancel; the registration panel is only checked
        ' for its type.
        Assert.Equal(DialogResult.Cancel, Dialog(c, Nothing, False, Sub(f)
            Panel(Of optSystem)(f, "btnSystem").cbCloseIsMinimize.Checked = True
            Panel(Of optShortCuts)(f, "btnShortCuts").cbScreenKey.Checked = False
            Panel(Of optMouse)(f, "btnMouse").cbMouseAuto.Checked = False
            Panel(Of optScreenKey)(f, "btnScreenKey").TextBox2.Text = "Merci"
            Panel(Of optAutoUpdate)(f, "btnUpdate").tbUser.Text = "paul"
            Panel(Of optSpeaker)(f, "btnSpeak").cbDicAutoSpeak.Checked = True
            Assert.IsType(Of optReg)(Panel(Of UserControl)(f, "btnReg"))
        End Sub))
        ' Comparing whole snapshots catches a change in any field, not only the ones touched.
        Assert.Equal(before, Settings(c))
    End Sub

    <Fact> Public Sub DictionaryPanelOpenedOnTheOnlineListSavesOrderAndVisibility()
        ' Removing the user's libcfg.xml first means Libs reads an order no earlier test saved.
        File.Delete(FrDataBase.FrDBConstants.myUserAppDataPath & "\libcfg.xml")
        Dim dl = Libs()
        ' Copied to a list so this order stays fixed while the dialog changes the libraries.
        Dim order = dl.ExpOrderList.ToList()
        Dialog(New Configuration, "btnDicLibs", True, Sub(f)
            Dim p = Panel(Of optDicLibs)(f)
            ' Tab 2 is the online list, which loadTab "btnDicLibs" opens on.
            Assert.Equal(2, p.Tabs.SelectedIndex)
            Assert.Equal(2, OnlineRows(p))
            p.Tabs.SelectedIndex = 0
            ' Row 1 is selected and moved up by the first toolbar button, swapping the first two
            ' dictionaries; then the third row's box is unticked.
            p.cbDicList.Items(1).Selected = True
            p.ToolStrip1.Items(0).PerformClick()
            Box(p, 2).Checked = False
        End Sub, dl)
        Dim dl2 = Libs()
        ' A fresh load reads what OK saved: the first two dictionaries swapped, and the unticked
        ' one left out of the list.
        Assert.Equal({order(1), order(0)}, dl2.ExpOrderList.Take(2))
        Assert.DoesNotContain(order(2), dl2.ExpOrderList)
    End Sub

    ''' <summary>The rows of the online list, once it is drawn as it comes in from the web stand-in, or five seconds on.</summary>
    Private Shared Function OnlineRows(ByVal p As optDicLibs) As Integer
        ' Polls for up to 5000 ms, pumping messages so the list can fill as its data arrives. The
        ' count is returned either way, so a timeout shows up as a count mismatch.
        Dim sw = Stopwatch.StartNew()
        While p.cbDicList.Items.Count = 0 AndAlso sw.ElapsedMilliseconds < 5000
            Application.DoEvents()
        End While
        Return p.cbDicList.Items.Count
    End Function

    ''' <summary>The libraries of the output folder, as libcfg.xml has them.</summary>
    Private Shared Function Libs() As FrDataBase.DicLibsWindows
        ' Turns the assembly's CodeBase URI into a local path, then takes its folder.
        Dim outDir = Path.GetDirectoryName(New Uri(GetType(Configuration).Assembly.CodeBase).LocalPath)
        ' ApplicationPath is set to the output folder before the libraries are built from
        ' Peldatia.exe there.
        FrDataBase.FrDBConstants.ApplicationPath = outDir
        Dim dl As New FrDataBase.DicLibsWindows(Path.Combine(outDir, "Peldatia.exe"), True)
        dl.LoadLibs()
        Return dl
    End Function

    ''' <summary>The visibility box drawn on a row of the dictionary list.</summary>
    Private Shared Function Box(ByVal p As optDicLibs, ByVal row As Integer) As CheckBox
        ' Lets the rows be laid out, so their bounds and boxes match the current order.
        Application.DoEvents()
        ' The boxes sit on the inner control Mono draws the rows on.
        Dim rows = CType(GetType(ListView).GetField("item_control", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(p.cbDicList), Control)
        ' The box is matched to the row by its top edge among the visible ones. Single throws if
        ' none, or more than one, lines up.
        Return rows.Controls.OfType(Of CheckBox).Single(Function(b) b.Visible AndAlso b.Top = p.cbDicList.Items(row).Bounds.Top)
    End Function

    <Fact> Public Sub DictionaryPanelHidesTheDictionaryShownInTheRowAfterAMove()
        File.Delete(FrDataBase.FrDBConstants.myUserAppDataPath & "\libcfg.xml")
        Dim dl = Libs()
        Dim order = dl.ExpOrderList.ToList()
        Dialog(New Configuration, Nothing, True, Sub(f)
            Dim p = Panel(Of optDicLibs)(f, "btnDicLibs")
            ' The online tab, opened while its list is still being fetched.
            p.Tabs.SelectedIndex = 2
            Assert.Equal(2, OnlineRows(p))
            p.Tabs.SelectedIndex = 0
            ' The third dictionary moved to the top; the first, now in the second row, unticked.
            p.cbDicList.Items(2).Selected = True
            ' Two moves up take the third row to the top: [0,1,2] becomes [0,2,1], then [2,0,1].
            ' Row 1 now holds the first dictionary, which is unticked, so the saved list starts
            ' with 2 and then 1.
            p.ToolStrip1.Items(0).PerformClick()
            p.ToolStrip1.Items(0).PerformClick()
            Box(p, 1).Checked = False
        End Sub, dl)
        Dim dl2 = Libs()
        Assert.Equal({order(2), order(1)}, dl2.ExpOrderList.Take(2))
        Assert.DoesNotContain(order(0), dl2.ExpOrderList)
    End Sub

    <Fact> Public Sub MainWindowOpensTheDialogFromItsMenuAndLinkAndAppliesWhatOkSaves()
        Dim file = FrDataBase.FrDBConstants.myUserAppDataPath & "\Configuration.xml"
        Dim saved = If(IO.File.Exists(file), IO.File.ReadAllBytes(file), Nothing)
        Registry.CurrentUser.CreateSubKey("Software\Francophonie\Peldatia\Customer Info").DeleteValue("TimesLeft3", False)
        FrDataBase.FrDBConstants.ApplicationPath = Path.GetDirectoryName(New Uri(GetType(FormMain).Assembly.CodeBase).LocalPath)
        ' Forms already open are noted, so cleanup disposes only the ones this test makes.
        Dim known = Application.OpenForms.Cast(Of Form).ToList()
        Dim m As New FormMain
        Try
            m.Show()
            Application.DoEvents()
            ' Tools > Options: no tab chosen; tooltips off, the capture window see-through.
            Answer(True, Sub(f)
                Panel(Of optSystem)(f, "btnSystem").cbShowToolTip.Checked = False
                Panel(Of optMouse)(f, "btnMouse").cbMouseTans.Checked = True
            End Sub)
            ' The private ribbon handler is called with a new ButtonItem named "btnOption" as the
            ' sender, as the Tools > Options menu item would call it.
            GetType(FormMain).GetMethod("Ribbon_ItemClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(m, {New DevComponents.DotNetBar.ButtonItem("btnOption", ""), EventArgs.Empty})
            Check()
            ' After OK, the private ToolBar2 has tooltips off and the mouse caption has 0.8
            ' opacity.
            Assert.False(CType(GetType(FormMain).GetProperty("ToolBar2", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(m), DevComponents.DotNetBar.Bar).ShowToolTips)
            Assert.Equal(0.8, m.mouseCaption.Opacity, 2)
            Dim c As Configuration = Nothing
            ' LoadConfiguration fills c from disk, which shows that OK also wrote the file.
            Configuration.LoadConfiguration(c)
            Assert.False(c.System_ShowToolTip)
            ' The page's "more dictionaries" link opens it on the online list; Cancel keeps the settings.
            Answer(False, Sub(f)
                Assert.Equal(2, Panel(Of optDicLibs)(f).Tabs.SelectedIndex)
                Panel(Of optSystem)(f, "btnSystem").cbShowToolTip.Checked = True
            End Sub)
            GetType(FormMain).GetMethod("Html_BeforeNavigate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(m, {m.htmlViewer, New Html.BeforeNavigateEventArgs("cmd://extradic")})
            Check()
            Assert.False(m.myStatus.config.System_ShowToolTip)
        Finally
            ' AppExiting is set before Close, as in the mouse tests' Dispose.
            m.myStatus.AppExiting = True
            m.Close()
            m.Dispose()
            ' The windows it made (the capture pop-up…) and its store's connection go with it.
            For Each w In Application.OpenForms.Cast(Of Form).Except(known).ToList()
                w.Dispose()
            Next
            ' Runs finalizers now, before the saved configuration file is written back.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            If saved Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllBytes(file, saved)
        End Try
    End Sub
End Class
