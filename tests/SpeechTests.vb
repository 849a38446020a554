Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32
Imports Peldatia.Parler
Imports Xunit

' The reader (Parler) used as a user would: its buttons and menus clicked, its dialogs answered.
Public Class SpeechTests
    ''' <summary>
    ''' Registry key under the current user that holds the trial counter; the trial test writes the
    ''' value TimesLeft3 here and deletes it again in Finally, so the next run starts without it.
    ''' </summary>
    Private Const CustKey As String = "Software\Francophonie\Peldatia\Customer Info"

    ' Dialogs opened by a click are answered in turn from a timer, which runs inside their modal loop;
    ' a step returns False for a window it does not handle (e.g. the conversion progress window).
    Private Shared Sub Answer(ParamArray steps() As Func(Of Form, Boolean))
        ' Forms open before the click are recorded, so only windows that appear afterwards reach
        ' the steps; a window a step accepts is added here as well, so it is not offered again
        ' while it is still closing.
        Dim known = Application.OpenForms.Cast(Of Form).ToList()
        Dim i = 0
        ' A Windows Forms timer ticks on the thread's message loop, so its Tick still runs while a
        ' dialog opened by PerformClick is inside its modal loop, and it can touch that dialog's
        ' controls.
        Dim t As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               ' Each tick works on a ToList snapshot, because closing a form
                               ' inside the loop changes Application.OpenForms while it is being
                               ' enumerated.
                               For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible AndAlso Not known.Contains(x)).ToList()
                                   ' Steps are used strictly in order: step i is tried on every
                                   ' new visible window, and i moves on only when the step returns
                                   ' True; with ChooseFile then CloseMsg, a message box that shows
                                   ' first is refused by ChooseFile and offered to it again on
                                   ' later ticks.
                                   If i < steps.Length AndAlso steps(i)(f) Then known.Add(f) : i += 1
                               Next
                               ' The timer stops only once every step has answered; until then
                               ' each tick looks for new windows again.
                               If i = steps.Length Then t.Stop()
                           End Sub
        ' Answer must be called before the click, since PerformClick does not return until the
        ' modal dialog has closed.
        t.Start()
    End Sub

    ''' <summary>
    ''' Text of the message box CloseMsg closed last, read by a test after its click returns; it is
    ''' shared and never cleared, so each test checks it right after the click that produced it.
    ''' </summary>
    Private Shared lastMsg As String
    Private Shared Function CloseMsg(f As Form) As Boolean
        ' A window counts as a message box only when its type has a private instance field named
        ' msgbox_text; any other form is refused with False, which keeps this step waiting for the
        ' next window.
        Dim fld = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If fld Is Nothing Then Return False
        lastMsg = CStr(fld.GetValue(f))
        f.Close()
        Return True
    End Function

    ' Types a path into a file dialog and presses its Open/Save button.
    Private Shared Function ChooseFile(f As Form, path As String) As Boolean
        ' The file name box is the first editable drop-down combo among the dialog's direct
        ' controls; a form without one, such as a message box, is refused.
        Dim name = f.Controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
        If name Is Nothing Then Return False
        name.Text = path
        ' The button is matched by its caption, Open or Save, so one helper answers both open and
        ' save dialogs; First throws if neither caption is there.
        f.Controls.OfType(Of Button).First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
        Return True
    End Function

    ''' <summary>
    ''' Polls cond while pumping messages, so timers, events posted to the synchronization context
    ''' and UI updates keep running during the wait; it returns False after the given seconds (20 by
    ''' default), and WaitFor(Function() False, 1) serves as a one second pause that keeps the UI
    ''' alive.
    ''' </summary>
    Private Shared Function WaitFor(cond As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim sw = Stopwatch.StartNew()
        Do Until cond()
            If sw.Elapsed.TotalSeconds > seconds Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    Private Shared Function Open() As FormSpeechMain
        ' The reader's speech events come through the thread's context, as on its UI thread (xunit sets its own).
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim f As New FormSpeechMain
        ' Show rather than ShowDialog leaves the test in control, and the single DoEvents lets the
        ' form handle the messages queued by showing it before the test touches its controls.
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ' A button or menu item by name, from the tool bars, the menus and the text's context menu.
    Private Shared Function Item(f As FormSpeechMain, name As String) As ToolStripItem
        ' Items are collected depth first. Each tool strip found by walking the control tree from
        ' the form contributes its items and every nested drop-down level. The text box's context
        ' menu is not a child control, so it is added separately.
        Dim all As New List(Of ToolStripItem)
        Dim add As Action(Of ToolStripItemCollection) = Sub(items)
                                                            For Each i As ToolStripItem In items
                                                                all.Add(i)
                                                                If TypeOf i Is ToolStripMenuItem Then add(CType(i, ToolStripMenuItem).DropDownItems)
                                                            Next
                                                        End Sub
        Dim walk As Action(Of Control) = Sub(c)
                                             If TypeOf c Is ToolStrip Then add(CType(c, ToolStrip).Items)
                                             For Each k As Control In c.Controls : walk(k) : Next
                                         End Sub
        walk(f)
        add(f.tbContent.ContextMenuStrip.Items)
        ' First returns the earliest item with that name and throws when none has it, so a renamed
        ' button fails here rather than at the click.
        Return all.First(Function(x) x.Name = name)
    End Function

    <Fact> Public Sub ReadsAloudSelectingEachWordInTurn()
        Using f = Open()
            f.tbContent.Text = "Bonjour à tous les amis"
            ' Each distinct selection start seen while speaking is recorded once; the reader marks
            ' the word being spoken by selecting it.
            Dim starts As New List(Of Integer)
            f.btnSpeak.PerformClick()
            ' Speaking counts as started when Speak turns disabled and as finished when it is
            ' enabled again.
            Assert.True(WaitFor(Function() Not f.btnSpeak.Enabled))
            Assert.True(WaitFor(Function()
                                    If f.tbContent.SelectionLength > 0 AndAlso Not starts.Contains(f.tbContent.SelectionStart) Then starts.Add(f.tbContent.SelectionStart)
                                    Return f.btnSpeak.Enabled
                                End Function))
            ' The five word offsets follow from the lengths: Bonjour is at 0 (7 letters plus a
            ' space gives 8 for à), then 8+2=10 for tous, 10+5=15 for les and 15+4=19 for amis.
            Assert.Equal({0, 8, 10, 15, 19}, starts.ToArray())
            ' Once the last word has been spoken, the selection is cleared.
            Assert.Equal(0, f.tbContent.SelectionLength)
        End Using
    End Sub

    <Fact> Public Sub PausesResumesAndStops()
        Using f = Open()
            ' Four copies of an eight-word line give 32 words, long enough for speech to still be
            ' running through the pause and resume checks.
            f.tbContent.Text = String.Join(" ", Enumerable.Repeat("un deux trois quatre cinq six sept huit", 4))
            f.btnSpeak.PerformClick()
            Assert.True(WaitFor(Function() f.tbContent.SelectionStart > 0))
            f.btnPause.PerformClick()
            ' A one second pause lets the pause take effect before the position is read; the
            ' second pause then shows the selection has not moved.
            WaitFor(Function() False, 1)
            Dim pausedAt = f.tbContent.SelectionStart
            WaitFor(Function() False, 1)
            Assert.Equal(pausedAt, f.tbContent.SelectionStart)
            f.btnPause.PerformClick()
            ' After resuming, the selection has to move past the paused word within five seconds.
            Assert.True(WaitFor(Function() f.tbContent.SelectionStart > pausedAt, 5))
            f.btnStop.PerformClick()
            ' Stop has to bring the buttons back to idle, with Speak enabled and Stop disabled,
            ' within two seconds.
            Assert.True(WaitFor(Function() f.btnSpeak.Enabled AndAlso Not f.btnStop.Enabled, 2))
        End Using
    End Sub

    <Fact> Public Sub ChangesSpeedVolumeAndVoice()
        Using f = Open()
            ' The engine is reached through the form's private field myTTS, whose TTS object
            ' carries Rate, Volume and Voice, so the test checks what the controls set on the
            ' engine.
            Dim tts = CType(GetType(FormSpeechMain).GetField("myTTS", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), Peldatia.SpeechClass).TTS
            ' A speed value of 6 is expected as rate 6 unchanged, while a volume value of -30 is
            ' expected as engine volume 70.
            f.trackSpeed.Value = 6
            f.trackVol.Value = -30
            ' IndexOf gives -1 for a voice that is not listed, and setting SelectedIndex to -1
            ' clears the choice, so the voice check then fails.
            Dim en = f.comboSpeech.Items.IndexOf("English (Great Britain)")
            f.comboSpeech.SelectedIndex = en
            Assert.Equal(6, tts.Rate)
            Assert.Equal(70, tts.Volume)
            Assert.Equal("English (Great Britain)", tts.Voice.GetDescription())
        End Using
    End Sub

    <Fact> Public Sub OpensATextFileOrSaysItCannot()
        ' A fixed name in the temp folder, overwritten on each run.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "parler-open.txt")
        File.WriteAllText(path, "Le petit prince")
        Using f = Open()
            ' The first open answers only the file dialog; the file's text is in the content box
            ' by the time PerformClick returns.
            Answer(Function(d) ChooseFile(d, path))
            Item(f, "btnOpen").PerformClick()
            Assert.Equal("Le petit prince", f.tbContent.Text)
            ' Holding the file with FileShare.None makes the reader's own open fail, which has to
            ' show the OpenFail message; the lock is released when the Using ends, after the
            ' click.
            Using lockIt As New FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                Answer(Function(d) ChooseFile(d, path), AddressOf CloseMsg)
                Item(f, "btnOpen").PerformClick()
            End Using
            ' The message is compared with the resource text, so the check follows whatever
            ' language the resources hold.
            Assert.Equal(Peldatia.FrResource.GetText("Parler.OpenFail"), lastMsg)
        End Using
    End Sub

    <Fact> Public Sub SavesAsMp3AndRefusesABlankText()
        ' A new name on each run, so an mp3 left by an earlier run cannot make the test pass.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "parler-" & Guid.NewGuid().ToString("N") & ".mp3")
        Using f = Open()
            Dim save = Item(f, "btnSaveMp3")
            ' A text of only spaces counts as blank: the click has to show the ConvertErr message
            ' without any file dialog, so CloseMsg is the only step queued.
            f.tbContent.Text = "   "
            Answer(AddressOf CloseMsg)
            save.PerformClick()
            Assert.Equal(Peldatia.FrResource.GetText("Parler.ConvertErr"), lastMsg)
            f.tbContent.Text = "Bonjour le monde"
            ' For real text the file dialog comes first, then the success message; a progress
            ' window in between is refused by both steps and so skipped.
            Answer(Function(d) ChooseFile(d, path), AddressOf CloseMsg)
            save.PerformClick()
            Assert.Equal(Peldatia.FrResource.GetText("Config.Speech.Mp3Ok"), lastMsg)
        End Using
        ' It plays: lame decodes it back to sound.
        Dim p = Process.Start(New ProcessStartInfo("lame", "--quiet --decode """ & path & """ """ & path & ".wav""") With {.UseShellExecute = False})
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
        ' A wav over 10000 bytes shows that real sound was encoded, not just a header.
        Assert.True(New FileInfo(path & ".wav").Length > 10000)
    End Sub

    <Fact> Public Sub TranslatesTheTextAndTheSelection()
        Using f = Open()
            ' An empty text is not sent: the message saying so stays.
            Item(f, "btnTrans").PerformClick()
            ' WaitFor returning False means the text stayed the TransNull message for two seconds,
            ' so nothing was sent for the empty text.
            Assert.False(WaitFor(Function() f.tbTrans.Text <> Peldatia.FrResource.GetText("Parler.TransNull"), 2))
            f.tbContent.Text = "le chat noir"
            Item(f, "btnTrans").PerformClick()
            Assert.True(WaitFor(Function() f.tbTrans.Text.Contains("le chat noir")))
            ' Select(3, 4) picks "chat" out of "le chat noir", so the selection's translation has
            ' to contain chat and not noir.
            f.tbContent.Select(3, 4)
            Item(f, "btnTransSel").PerformClick()
            Assert.True(WaitFor(Function() f.tbTrans.Text.Contains("chat") AndAlso Not f.tbTrans.Text.Contains("noir")))
        End Using
    End Sub

    <Fact> Public Sub SpeakerOptionsListTheVoicesAndSpeakTheTestLine()
        ' The speaker page is built here without the main form, so the synchronization context
        ' that Open would set is set directly.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim tts As New Peldatia.SpeechClass
        Dim stopped = False
        AddHandler tts.OnAudioStop, Sub() stopped = True
        Using f As New Form, page As New Peldatia.optSpeaker(New Peldatia.Configuration, tts)
            f.Controls.Add(page)
            f.Show()
            ' The voice box is the first group box holding a combo; its first combo lists the
            ' voices and its first button speaks the test line.
            Dim box = page.Controls.OfType(Of GroupBox).First(Function(g) g.Controls.OfType(Of ComboBox).Any())
            Dim voices = box.Controls.OfType(Of ComboBox).First()
            ' The list holds one entry per engine voice, and the text shown at first is the
            ' DefaultEngine resource text.
            Assert.Equal(tts.TTS.GetVoices().Count, voices.Items.Count)
            Assert.Equal(Peldatia.FrResource.GetText("Config.Speech.DefaultEngine"), voices.Text)
            box.Controls.OfType(Of Button).First().PerformClick()
            ' The test line counts as spoken once the engine raises OnAudioStop.
            Assert.True(WaitFor(Function() stopped))
        End Using
    End Sub

    <Fact> Public Sub TrialCounterLowersAndAsksForRegistrationBelow30()
        ' The counter is stored as a string; from 30 the form has to lower it to 29 and, since
        ' that is below 30, show the registration window.
        Registry.CurrentUser.CreateSubKey(CustKey).SetValue("TimesLeft3", "30")
        Try
            Dim asked As String = Nothing
            ' The registration window opens while Open runs, so its answer is queued first; the
            ' step records the window's type name and closes it.
            Answer(Function(r)
                       asked = r.GetType().Name
                       r.Close()
                       Return True
                   End Function)
            Using f = Open()
                Assert.Equal("frmREG", asked)
                Assert.Equal("29", CStr(Registry.CurrentUser.OpenSubKey(CustKey).GetValue("TimesLeft3")))
            End Using
        Finally
            ' DeleteValue with False does not throw when the value is already gone.
            Registry.CurrentUser.OpenSubKey(CustKey, True).DeleteValue("TimesLeft3", False)
        End Try
    End Sub
End Class
