Imports System.IO
Imports System.Windows.Forms
Imports Peldatia
Imports Peldatia.FrDataBase
Imports Peldatia.Reciter
Imports Xunit

''' <summary>The reciter bar (Reciter.exe) used as a user uses it: its buttons and its right-click menu.</summary>
Public Class ReciterTests
    Implements IDisposable
    Private Shared ReadOnly OutDir As String = Path.GetDirectoryName(New Uri(GetType(DataOutput).Assembly.CodeBase).LocalPath)
    Private Shared ReadOnly CfgFile As String = FrDBConstants.myUserAppDataPath & "\Configuration_Reciter.xml"
    Private Const Misc As String = "Software\Francophonie\Peldatia\Miscellaneous"
    Private ReadOnly savedCfg As Byte()

    ''' <summary>Each test starts as a first start; the user's own settings are put back afterwards.</summary>
    Sub New()
        ' ApplicationPath is set first, before Start loads any configuration or creates the bar,
        ' so every test uses the assembly's own folder.
        FrDBConstants.ApplicationPath = OutDir
        If File.Exists(CfgFile) Then savedCfg = File.ReadAllBytes(CfgFile)
        ' Deleting the file makes the next LoadConfiguration see no settings, which is what the
        ' default assertions rely on: location 200,100, first word "à" and interval 100.
        File.Delete(CfgFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToList copies the open forms first, because closing a form removes it from
        ' Application.OpenForms and changing that collection during enumeration would throw.
        For Each f In Application.OpenForms.OfType(Of Reciter.Reciter).ToList()
            f.Close()
        Next
        ' Nothing in savedCfg means no settings file existed before the test, so none is left
        ' behind; otherwise the exact bytes are written back.
        If savedCfg Is Nothing Then File.Delete(CfgFile) Else File.WriteAllBytes(CfgFile, savedCfg)
    End Sub

    ''' <summary>Starts the bar as Sub Main does, after saving the given settings.</summary>
    Private Shared Function Start(Optional ByVal setup As Action(Of Configuration_Reciter) = Nothing) As Reciter.Reciter
        ' With a setup, stored settings are loaded, changed and saved before the form is
        ' constructed, so the new bar starts with them; without one, the bar starts from the file
        ' the constructor removed.
        If setup IsNot Nothing Then
            ' c starts as Nothing and is only usable after LoadConfiguration fills it, so that
            ' call takes it by reference.
            Dim c As Configuration_Reciter = Nothing
            Configuration_Reciter.LoadConfiguration(c)
            setup(c)
            Configuration_Reciter.SaveConfiguration(c)
        End If
        Dim f As New Reciter.Reciter
        f.Show()
        ' The 200 ms pump lets Show's loading and the first timer ticks run before the caller
        ' inspects the strip.
        Pump(200)
        Return f
    End Function

    ''' <summary>
    ''' With no Application.Run on the test thread, DoEvents is what delivers timer ticks, clicks
    ''' and painting. Sleep(5) keeps the loop from spinning, so Pump(50) is about ten passes.
    ''' </summary>
    Private Shared Sub Pump(ByVal ms As Integer)
        Dim sw = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < ms
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
    End Sub

    Private Shared Function AllControls(ByVal c As Control) As IEnumerable(Of Control)
        ' Walks depth-first, each child followed by its own descendants; a control with no
        ' children ends that branch of the recursion.
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    Private Shared Function Bar(ByVal f As Form) As ToolStrip
        ' The bar is the first ToolStrip found inside any Panel placed directly on the form; First
        ' throws if there is none.
        Return f.Controls.OfType(Of Panel).SelectMany(Function(p) p.Controls.OfType(Of ToolStrip)).First()
    End Function

    Private Shared Function Strip(ByVal f As Form) As ctrlScrollWord
        ' TryCast yields Nothing for hosted controls of other types, and the filter skips those
        ' until the first ctrlScrollWord.
        Return Bar(f).Items.OfType(Of ToolStripControlHost).Select(Function(h) TryCast(h.Control, ctrlScrollWord)).First(Function(c) c IsNot Nothing)
    End Function

    ''' <summary>
    ''' Clicks the bar's button of that name, else the right-click menu's item. Mono's PerformClick
    ''' does not raise the strip's ItemClicked, so it is raised as a mouse click raises it.
    ''' </summary>
    Private Shared Sub Click(ByVal f As Form, ByVal name As String)
        Dim ts As ToolStrip = Bar(f)
        ' A name that is not one of the bar's items is taken as an item of the bar's
        ' ContextMenuStrip instead.
        If Not ts.Items.ContainsKey(name) Then ts = ts.ContextMenuStrip
        ' OnItemClicked is protected, so reflection with NonPublic and Instance reaches it;
        ' invoking it on ts runs the handlers of whichever strip, bar or menu, owns the item.
        GetType(ToolStrip).GetMethod("OnItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ts, {New ToolStripItemClickedEventArgs(ts.Items(name))})
        Pump(50)
    End Sub

    ''' <summary>Runs act on the first form of type T to open (a modal dialog the next click shows).</summary>
    Private Shared Sub WhenOpen(Of T As Form)(ByVal act As Action(Of T))
        ' A Windows Forms Timer ticks on the UI thread whenever messages are pumped, including
        ' inside a modal dialog's own loop. That is how act reaches a dialog opened by the click
        ' that follows.
        Dim tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                Dim f = Application.OpenForms.OfType(Of T).FirstOrDefault()
                                If f Is Nothing Then Return
                                ' The timer is disposed before act runs, so a tick during act's
                                ' own message processing cannot run act a second time.
                                tm.Dispose()
                                act(f)
                            End Sub
        tm.Start()
    End Sub

    ''' <summary>The program the click started (ended again here), or, while its exe is not built, the start ShellStart tried.</summary>
    Private Shared Function Launched(ByVal exe As String, ByVal click As Action) As Boolean
        ' Trace output is captured only while click runs, so a "ShellStart <exe>" line can stand
        ' in for the launch when the exe is absent.
        Dim log As New StringWriter, l As New TextWriterTraceListener(log)
        Trace.Listeners.Add(l)
        click()
        Trace.Listeners.Remove(l)
        If Not File.Exists(Path.Combine(OutDir, exe)) Then Return log.ToString().Contains("ShellStart " & exe)
        ' Waits one second so the started child process shows up in the process list.
        Threading.Thread.Sleep(1000)
        ' Only a process this test started: its parent (the 4th field of /proc/<id>/stat) is this one.
        For Each p In Process.GetProcesses()
            ' A process that ends or cannot be read between listing and reading throws here and is
            ' skipped.
            Try
                Dim stat As String = File.ReadAllText("/proc/" & p.Id & "/stat")
                ' The command name in stat is in parentheses and may hold spaces, so the text is
                ' split after the last ")". What follows begins with the state and then the parent
                ' id, which is index 1.
                Dim parent As String = stat.Substring(stat.LastIndexOf(")"c) + 2).Split(" "c)(1)
                ' Both the parent id and the exe name in cmdline must match, so other children of
                ' the test process are left running.
                If parent = CStr(Process.GetCurrentProcess().Id) AndAlso File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains(exe) Then p.Kill() : Return True
            Catch ex As Exception
            End Try
        Next
        Return False
    End Function

    <Fact> Public Sub StartShowsTheBarScrollingTheFirstWord()
        Dim f = Start()
        Assert.True(f.Visible)
        ' First-start defaults: the bar at 200,100 and the dictionary's first word scrolling at a
        ' 100 ms interval.
        Assert.Equal(New Drawing.Point(200, 100), f.Location)
        Dim s = Strip(f)
        Assert.True(s.Visible AndAlso s.Height >= 20 AndAlso s.Width >= 200)
        Assert.Equal("à", s.currentWord)
        Assert.StartsWith("prép. 在", s.currentExp)
        Assert.True(s.ScrollTimer.Enabled)
        Assert.Equal(100, s.ScrollTimer.Interval)
    End Sub

    <Fact> Public Sub ScrollsTheRangeInTheChosenOrderMethodAndSpeedSpeakingEachWord()
        Dim f = Start(Sub(c)
                          c.Rev_BeginLine = "café" : c.Rev_EndLine = "côte"
                          c.Rev_SortType = 1 : c.Rev_ScrollMethod = 1 : c.Rev_ScrollSpeed = 190 : c.Rev_ReadWord = True
                      End Sub)
        Dim s = Strip(f)
        ' The assertions here and in the settings test pair speed 190 with interval 10 and speed
        ' 150 with interval 50.
        Assert.Equal(10, s.ScrollTimer.Interval)
        Dim seen As New List(Of String) From {s.currentWord}
        Dim sw = Stopwatch.StartNew()
        While seen.Count < 5 AndAlso sw.ElapsedMilliseconds < 8000
            Pump(10)
            If s.currentWord <> seen.Last Then seen.Add(s.currentWord)
        End While
        ' SortType 1 runs the café–côte range in reverse. The fifth entry repeats côte, showing
        ' the range starts over after its last word.
        Assert.Equal({"côte", "cote", "chat", "café", "côte"}, seen)
        ' speech is private, so it is read by reflection; with Rev_ReadWord on it must have been
        ' created.
        Assert.NotNull(GetType(ctrlScrollWord).GetField("speech", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(s))
    End Sub

    <Fact> Public Sub BackForwardAndPause()
        Dim f = Start()
        Dim s = Strip(f)
        Click(f, "btnForward")
        Assert.Equal("aller", s.currentWord)
        Click(f, "btnBackward")
        ' From aller, one step back returns to à and the next wraps to the last word, zéro.
        Click(f, "btnBackward")
        Assert.Equal("zéro", s.currentWord)
        Click(f, "btnPause")
        Assert.False(s.ScrollTimer.Enabled)
        Assert.True(CType(Bar(f).Items("btnPause"), ToolStripButton).Checked)
        Click(f, "btnPause")
        Assert.True(s.ScrollTimer.Enabled)
    End Sub

    <Fact> Public Sub SettingsChangeDictionaryRangeOrderMethodAndSpeedAndCancelChangesNothing()
        Dim f = Start()
        Dim s = Strip(f)
        WhenOpen(Of Recite_Setting)(Sub(d)
                                        d.cbFile.SelectedIndex = d.cbFile.FindStringExact("法语例句库")
                                        Assert.Contains("5", d.lbInfo.Text)
                                        d.cbBeginWord.SelectedItem = "avoir" : d.cbEndWord.SelectedItem = "faire"
                                        d.cbSortType.SelectedIndex = 1 : d.Radio2.Checked = True : d.TrackBarSpeed.Value = 150
                                        d.btnOk.PerformClick()
                                    End Sub)
        ' The click opens the dialog modally; the WhenOpen timer runs the setup and OK inside that
        ' dialog's loop, so the assertions below see the applied result.
        Click(f, "btnSetting")
        ' A new range starts at its begin word; in reverse order the end word comes next.
        Assert.Equal("avoir", s.currentWord)
        Click(f, "btnForward")
        Assert.Equal("faire", s.currentWord)
        ' Speed 150 from the dialog shows as a 50 ms interval.
        Assert.Equal(50, s.ScrollTimer.Interval)
        WhenOpen(Of Recite_Setting)(Sub(d)
                                        Assert.Equal({"法语例句库", "avoir"}, {d.cbFile.Text, d.cbBeginWord.SelectedItem})
                                        d.cbFile.SelectedIndex = 0 : d.cbSortType.SelectedIndex = 0 : d.TrackBarSpeed.Value = 20 : d.cbSpeech.Checked = True
                                        d.btnCancel.PerformClick()
                                    End Sub)
        Click(f, "btnSetting")
        ' Cancel leaves the word and interval unchanged, although the dialog's file, order, speed
        ' and speech had all been altered.
        Assert.Equal("faire", s.currentWord)
        Assert.Equal(50, s.ScrollTimer.Interval)
        ' The bar is closed before the file is read, and the stored values must match the accepted
        ' dialog, not the cancelled one.
        f.Close()
        Dim c As Configuration_Reciter = Nothing
        Configuration_Reciter.LoadConfiguration(c)
        Assert.Equal({"法语例句库", "avoir", "faire"}, {c.Rev_CurrentDicName, c.Rev_BeginLine, c.Rev_EndLine})
        Assert.Equal({1, 1, 150}, {c.Rev_SortType, c.Rev_ScrollMethod, c.Rev_ScrollSpeed})
        Assert.False(c.Rev_ReadWord)
    End Sub

    <Fact> Public Sub AddPutsTheShownWordForTheMainProgram()
        ' Removing the file first lets Single prove this add wrote exactly one line.
        File.Delete(FrDBConstants.myUserAppDataPath & "\RevWLTmp.dic")
        Dim f = Start()
        Click(f, "btnForward")
        Click(f, "btnAddWordList")
        ' "0" is the default for a missing value, so "1" can only come from the add.
        Assert.Equal("1", SystemCtrl.RegReadData_User(Misc, "WordList_RevAdded", "0"))
        Assert.StartsWith("aller@v.i. 去", File.ReadAllLines(FrDBConstants.myUserAppDataPath & "\RevWLTmp.dic").Single())
    End Sub

    <Fact> Public Sub ViewAsksTheMainProgramForTheWord()
        ' Clearing the value first means the "aller" read below can only come from this click.
        SystemCtrl.RegWriteData_User(Misc, "rev_request", "")
        Dim f = Start()
        Click(f, "btnForward")
        Dim request As Object = Nothing
        ' Read at once: the main program clears the value when it has read it.
        Assert.True(Launched("Peldatia.exe", Sub()
                                                 Click(f, "btnRunPeldatia")
                                                 request = SystemCtrl.RegReadData_User(Misc, "rev_request", "")
                                             End Sub))
        Assert.Equal("aller", request)
        ' A request the ended child did not read yet must not reach the next test's main window.
        SystemCtrl.RegWriteData_User(Misc, "rev_request", "")
    End Sub

    <Fact> Public Sub ScreenKeyboardAndAbout()
        Dim f = Start()
        Assert.True(Launched("Peldatia.FrKey.exe", Sub() Click(f, "btnRunScreenKey")))
        Dim shown As Boolean
        WhenOpen(Of frmAbout)(Sub(a)
                                  shown = a.Visible
                                  ' The OK button is found by its resource text, wherever it is
                                  ' nested among the form's controls.
                                  AllControls(a).OfType(Of Button).First(Function(b) b.Text = FrResource.GetText("BtnOk")).PerformClick()
                              End Sub)
        Click(f, "btnAbout")
        Assert.True(shown)
        ' Its OK button gives the bar back to the user.
        Assert.True(f.Enabled)
    End Sub

    <Fact> Public Sub PositionAndLastLineKeptOverRestarts()
        Dim f = Start()
        Click(f, "btnForward")
        Click(f, "btnForward")
        ' Two steps forward from à show ami; the new position and that word must both survive
        ' closing and starting again.
        f.Location = New Drawing.Point(300, 150)
        f.Close()
        f = Start()
        Assert.Equal(New Drawing.Point(300, 150), f.Location)
        Assert.Equal("ami", Strip(f).currentWord)
    End Sub
End Class
