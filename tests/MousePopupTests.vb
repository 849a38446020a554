Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit
Imports Peldatia
Imports Peldatia.FrDataBase
Imports Caps = Peldatia.Configuration.MouseCapStatuses

''' <summary>
''' The main window's mouse-over word pop-up, driven by the pointer and the keys of the test display
''' (xdotool) as a user's hand drives them. Each test starts a new main window behind the trial check.
''' </summary>
Public Class MousePopupTests
    Implements IDisposable
    ''' <summary>
    ''' The main window under test; the constructor makes a fresh one and Dispose closes it, so no
    ''' test sees another test's window or settings.
    ''' </summary>
    Private f As FormMain

    Public Sub New()
        ' Deletes a value under the current user's key before the window is built; the False
        ' argument skips the error when the value is already absent, so a first run works too.
        Registry.CurrentUser.CreateSubKey("Software\Francophonie\Peldatia\Customer Info").DeleteValue("TimesLeft3", False)
        ' Trims either separator so the test output folder is stored without a trailing slash,
        ' whichever platform produced the base directory.
        FrDBConstants.ApplicationPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        f = New FormMain
        f.Show()
        ' Lets the new window finish its start-up messages and painting before a test reads its
        ' controls.
        Pump(500)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Parks the pointer at (0,0) so the next test's window does not start with a word under
        ' it.
        Cursor.Position = Point.Empty
        ' Swaps in a default Configuration before closing, so the close sees defaults rather than
        ' the status, delay or transparency a test changed.
        f.myStatus.config = New Configuration
        f.myStatus.AppExiting = True
        f.Close()
        f.Dispose()
    End Sub

    ''' <summary>
    ''' Keeps the message loop running for ms milliseconds in 20 ms naps, so timers, paints and
    ''' input reach the window while the test waits. Pump(300) makes about fifteen passes, and a
    ''' plain Sleep would deliver none of them.
    ''' </summary>
    Private Shared Sub Pump(ByVal ms As Integer)
        Dim t = Now.AddMilliseconds(ms)
        Do While Now < t
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Blocks until xdotool exits, then pumps for 300 ms so the window handles the input it
    ''' produced before the test asserts.
    ''' </summary>
    Private Shared Sub Xdo(ByVal args As String)
        Process.Start("xdotool", args).WaitForExit()
        Pump(300)
    End Sub

    ''' <summary>Moves the pointer away, then lets it rest on p.</summary>
    Private Shared Sub Rest(ByVal p As Point, Optional ByVal ms As Integer = 900)
        ' Starting from the corner makes the rest at p begin with a real move, even when the
        ' pointer was already at p.
        Cursor.Position = Point.Empty
        Pump(150)
        Cursor.Position = p
        Pump(ms)
    End Sub

    ''' <summary>
    ''' Read again on each use, so it always gives the capture window the mouse caption currently
    ''' holds.
    ''' </summary>
    Private ReadOnly Property Popup As FrmMouseCaption.CaptureWindow
        Get
            Return f.mouseCaption.captureForm
        End Get
    End Property

    Private Function PopupText() As String
        ' The text is read through SelectedText, so the whole view is left selected afterwards.
        Popup.View.SelectAll()
        Return Popup.View.SelectedText
    End Function

    Private Sub SetStatus(ByVal s As Caps)
        ' Writes the status into the window's configuration, then has the mouse caption apply it.
        f.myStatus.config.Mouse_CapStatus = s
        f.mouseCaption.ChangeMouseCapStatus()
    End Sub

    ''' <summary>The translation page's text box, holding text.</summary>
    Private Function TextBox(ByVal text As String) As TextBox
        f.myStatus.config.Trans_OrgText = text
        ' Clicks the private translation tab through reflection, which builds the page from
        ' Trans_OrgText set just above.
        CType(GetType(FormMain).GetField("ribbonTabTrans", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), DevComponents.DotNetBar.RibbonTabItem).RaiseClick()
        Pump(300)
        Return f.htmlViewer.Controls(0).Controls.OfType(Of TextBox).First
    End Function

    Private Shared Function CharPoint(ByVal tb As TextBox, ByVal i As Integer) As Point
        ' Adds 2 px right and 6 px down to the character's top-left corner so the point lands
        ' inside the glyph; a character at (10,3) in the box gives (12,9) before conversion to
        ' screen coordinates.
        Return tb.PointToScreen(tb.GetPositionFromCharIndex(i) + New Size(2, 6))
    End Function

    <Fact> Public Sub RestingOnAWordInThePageShowsItAndStepsThroughTheMouseDictionaries()
        f.NavigateDic("aller")
        Pump(300)
        ' The headword begins the page's first line.
        Dim view = f.htmlViewer.Controls(0)
        ' Scans an 8 by 8 grid, 5 px apart across and 4 px apart down, from (5,4) to (40,32), row
        ' by row, and keeps the first point whose screen capture reads "aller". First throws if no
        ' point does.
        Dim p = Enumerable.Range(1, 8).SelectMany(Function(y) Enumerable.Range(1, 8).Select(Function(x) view.PointToScreen(New Point(x * 5, y * 4)))).First(Function(s) WordCapture.ScreenCapture.CaptureAt(s, Nothing).Word = "aller")
        ' The private search box is focused with its caret at the end, so a typed letter is
        ' appended to the text.
        Dim search = CType(GetType(FormMain).GetField("cbSearch", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), DevComponents.DotNetBar.ComboBoxItem)
        search.Focus()
        search.SelectionStart = search.Text.Length
        Rest(p)
        Assert.True(Popup.Visible)
        ' The pop-up leaves the keyboard focus where it was: a letter typed now lands in the search box.
        Xdo("type x")
        Assert.Equal("allerx", search.Text)
        Assert.Contains("去，走", PopupText)
        ' Next replaces the first dictionary's explanation with the next one's, and Prev brings
        ' the first back.
        Popup.btnNext.PerformClick()
        Assert.Contains("venir", PopupText)
        Assert.DoesNotContain("去，走", PopupText)
        Popup.btnPrev.PerformClick()
        Assert.Contains("去，走", PopupText)
        ' With every mouse dictionary hidden in the options, a step finds none and stays put.
        f.DicFetch.MouseExpOrderList.Clear()
        Popup.btnNext.PerformClick()
        Assert.Contains("去，走", PopupText)
    End Sub

    <Fact> Public Sub OffShowsNothingAndWithAModifierOnlyWhileItIsHeld()
        Dim p = CharPoint(TextBox("Le chat dort"), 4)
        SetStatus(Caps.Manual)
        Rest(p)
        Assert.False(Popup.Visible)
        ' Ctrl is chosen as the modifier, then the status is switched to capture only while a
        ' modifier is held.
        f.myStatus.config.Mouse_CapWhileCtrl = True
        SetStatus(Caps.CapWhileModifyKey)
        Rest(p)
        Assert.False(Popup.Visible)
        ' Finally releases Ctrl even if the key-down or the pump throws, so a held modifier cannot
        ' carry into later tests.
        Try
            Xdo("keydown ctrl")
            Pump(500)
        Finally
            Xdo("keyup ctrl")
        End Try
        Assert.True(Popup.Visible)
        Assert.Contains("猫", PopupText)
    End Sub

    <Fact> Public Sub HighlightCaptureExplainsTheSelectedText()
        Dim tb = TextBox("Il faut faire attention")
        SetStatus(Caps.Manual)
        ' In "Il faut faire attention", index 8 is the f of "faire" and index 22 is the last n.
        ' The extra 8 px pushes the end of the drag past that letter, so it is selected too.
        Dim a = CharPoint(tb, 8), z = CharPoint(tb, 22) + New Size(8, 0)
        ' Press and release go in two xdotool calls with a pump between them, so the window sees a
        ' drag rather than a click.
        Xdo(String.Format("mousemove {0} {1} mousedown 1", a.X, a.Y))
        Xdo(String.Format("mousemove {0} {1} mouseup 1", z.X, z.Y))
        Assert.Equal("faire attention", tb.SelectedText)
        Assert.True(Popup.Visible)
        Assert.Contains("注意，当心", PopupText)
    End Sub

    <Fact> Public Sub ManualCaptureHotKeyExplainsTheWordUnderThePointer()
        ' Index 4 of "Le chat dort" is the h, inside "chat".
        Dim p = CharPoint(TextBox("Le chat dort"), 4)
        SetStatus(Caps.Manual)
        Rest(p)
        Assert.False(Popup.Visible)
        ' In Manual mode only this hotkey captures the word under the pointer.
        Xdo("key ctrl+alt+c")
        Assert.True(Popup.Visible)
        Assert.Contains("猫", PopupText)
    End Sub

    <Fact> Public Sub OnOffHotKeyChangesTheTrayTextAndTheMenuCheck()
        Cursor.Position = f.PointToScreen(New Point(400, 300))
        ' Each press toggles the capture: the first turns it off (Manual) and the second turns it
        ' back on.
        Xdo("key ctrl+alt+m")
        Assert.Equal(Caps.Manual, f.myStatus.config.Mouse_CapStatus)
        Assert.Contains("屏幕取词已关闭，按 Ctrl + Alt + M 开启", f.myNotifyIcon.Text)
        Assert.False(f.btnMouseAuto1.Checked)
        Xdo("key ctrl+alt+m")
        Assert.Contains("屏幕取词已开启", f.myNotifyIcon.Text)
        Assert.True(f.btnMouseAuto1.Checked)
    End Sub

    <Fact> Public Sub TransparencyAndDelayFollowTheOptions()
        f.myStatus.config.Mouse_Tansparent = True
        f.myStatus.config.Mouse_CapDelay = 1500
        ' Runs the private UpdateConfig through reflection so the window applies the new
        ' transparency and delay.
        GetType(FormMain).GetMethod("UpdateConfig", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, Nothing)
        ' Resting 900 ms is below the 1500 ms delay, so no pop-up yet; after another 1000 ms
        ' (about 1900 in all) it shows.
        Rest(CharPoint(TextBox("Le chat dort"), 4), 900)
        Assert.False(Popup.Visible)
        Pump(1000)
        Assert.True(Popup.Visible)
        Assert.Equal(0.8, Popup.Opacity, 2)
    End Sub
End Class
