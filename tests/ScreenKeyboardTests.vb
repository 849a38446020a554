Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Peldatia
Imports Xunit

''' <summary>
''' The screen keyboard used as a user would: the mouse and the keys go through xdotool to the
''' display the tests run on, into a window of this program that has a text box, or, as it runs,
''' as Peldatia.FrKey.exe beside the main window of another process. The user's settings file is
''' put back afterwards.
''' </summary>
Public Class ScreenKeyboardTests
    Implements IDisposable

    Private ReadOnly cfgFile As String = FrDataBase.FrDBConstants.myUserAppDataPath & "\Configuration.xml"
    Private ReadOnly saved As Byte() = If(File.Exists(cfgFile), File.ReadAllBytes(cfgFile), Nothing)
    Private ReadOnly editor As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(50, 200)}
    Private ReadOnly box As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True}
    Private kb As FrmFrkey
    Private main As FormMain, keyboard As Process

    ''' <summary>
    ''' A first start with these settings; then the user clicks in the text box of another window
    ''' (the pointer is off the bar while it shows: Mono gives the focus to a form it shows).
    ''' </summary>
    Private Sub Start(Optional ByVal setup As Action(Of Configuration) = Nothing)
        FrDataBase.FrDBConstants.ApplicationPath = Path.GetDirectoryName(New Uri(GetType(FrmFrkey).Assembly.CodeBase).LocalPath)
        Dim c As Configuration = Nothing
        Configuration.LoadConfiguration(c)
        c.ScreenKey_Position = New Point(300, 20)
        c.ScreenKey_IntelliInput = False
        If setup IsNot Nothing Then setup(c)
        Configuration.SaveConfiguration(c)
        editor.Controls.Add(box)
        editor.Show()
        Click(box)
        kb = New FrmFrkey
        kb.Show()
        Wait(500)
        Click(box)
    End Sub

    Private ReadOnly Property Bar As ToolStrip
        Get
            Return CType(kb.Controls(1).Controls(0), ToolStrip)
        End Get
    End Property

    Private Shared Sub Wait(ByVal ms As Integer)
        Dim t As Date = Date.Now.AddMilliseconds(ms)
        While Date.Now < t
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    Private Shared Sub Xdo(ByVal args As String)
        Dim p As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False})
        While Not p.HasExited
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Wait(300)
    End Sub

    Private Sub Click(ByVal c As Control)
        Dim p As Point = c.PointToScreen(New Point(c.Width \ 2, c.Height \ 2))
        Xdo("mousemove " & p.X & " " & p.Y & " click 1")
    End Sub

    ''' <summary>The pointer goes over the bar first, as on the way to a button, and the button is clicked.</summary>
    Private Sub ClickKey(ByVal name As String)
        Dim r As Rectangle = Bar.Items(name).Bounds
        Dim p As Point = Bar.PointToScreen(New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
        Xdo("mousemove " & p.X & " " & p.Y + 30 & " mousemove " & p.X & " " & p.Y & " sleep 0.3 click 1")
    End Sub

    Private Function Field(ByVal name As String) As Object
        Return GetType(FrmFrkey).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(kb)
    End Function

    ''' <summary>The tray icon's menu, opened where the tray would be (the test display has none), and one of its items clicked.</summary>
    Private Function TrayItem(ByVal name As String, Optional ByVal click As Boolean = True) As ToolStripMenuItem
        Dim menu As ContextMenuStrip = CType(Field("myContextMenu"), ContextMenuStrip)
        If click Then
            menu.Show(600, 300)
            Wait(300)
            Dim r As Rectangle = menu.Items(name).Bounds
            Dim p As Point = menu.PointToScreen(New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
            Xdo("mousemove " & p.X & " " & p.Y & " click 1")
        End If
        Return CType(menu.Items(name), ToolStripMenuItem)
    End Function

    Private Function Suggestions() As String()
        Dim popup As frmIntelliInput = Application.OpenForms.OfType(Of frmIntelliInput).FirstOrDefault()
        If popup Is Nothing OrElse Not popup.Visible Then Return New String() {}
        Return CType(popup.Controls(0), ListBox).Items.Cast(Of String).ToArray()
    End Function

    ''' <summary>
    ''' The two programs as a user starts them: the main window (FormMain, here in the test's
    ''' process) and Peldatia.FrKey.exe, a process of its own, with these settings; then the user
    ''' clicks in the main window's search box. Gives the screen points of the keyboard's buttons,
    ''' as a keyboard shown here first with the same settings lays them out.
    ''' </summary>
    Private Function StartTwoPrograms(ByVal setup As Action(Of Configuration)) As Dictionary(Of String, Point)
        Dim outDir As String = Path.GetDirectoryName(New Uri(GetType(FrmFrkey).Assembly.CodeBase).LocalPath), c As Configuration = Nothing
        FrDataBase.FrDBConstants.ApplicationPath = outDir
        Configuration.LoadConfiguration(c)
        c.ScreenKey_Position = New Point(300, 20)
        c.ScreenKey_EnableShortCut = False
        Configuration.SaveConfiguration(c)
        Dim twin As New FrmFrkey, bar As ToolStrip = CType(twin.Controls(1).Controls(0), ToolStrip), keys As New Dictionary(Of String, Point)
        twin.Show()
        Wait(500)
        For Each item As ToolStripItem In bar.Items
            keys(item.Name) = bar.PointToScreen(New Point(item.Bounds.X + item.Bounds.Width \ 2, item.Bounds.Y + item.Bounds.Height \ 2))
        Next
        twin.Close()
        c.ScreenKey_EnableShortCut = True
        setup(c)
        Configuration.SaveConfiguration(c)
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Francophonie\Peldatia\Customer Info").DeleteValue("TimesLeft3", False)
        main = New FormMain
        main.Show()
        keyboard = Process.Start(New ProcessStartInfo("mono", "Peldatia.FrKey.exe") With {.WorkingDirectory = outDir, .UseShellExecute = False})
        Dim t As Date = Date.Now.AddSeconds(60)
        While X11.Desktop.Windows().Length < 2 AndAlso Date.Now < t
            Wait(200)
        End While
        Wait(1000)
        Click(SearchBox)
        Return keys
    End Function

    Private ReadOnly Property SearchBox As ComboBox
        Get
            Return CType(GetType(FormMain).GetField("cbSearch", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(main), DevComponents.DotNetBar.ComboBoxItem).ComboBoxEx
        End Get
    End Property

    ''' <summary>The text of the main window's search box, once it is the one expected or a few seconds on.</summary>
    Private Function SearchText(ByVal expected As String) As String
        Dim t As Date = Date.Now.AddSeconds(5)
        While SearchBox.Text <> expected AndAlso Date.Now < t
            Wait(100)
        End While
        Return SearchBox.Text
    End Function

    Private Sub ClickKey(ByVal p As Point)
        Xdo("mousemove " & p.X & " " & p.Y + 30 & " mousemove " & p.X & " " & p.Y & " sleep 0.3 click 1")
    End Sub

    <Fact> Public Sub LettersAndCtrlDigitStringsGoIntoTheMainWindowOfAnotherProcess()
        Dim keys = StartTwoPrograms(Sub(c)
                                        c.Screenkey_ShortCutStr1 = "Ça va ? "
                                        c.Screenkey_ShortCutStr4 = "Très bien."
                                    End Sub)
        Xdo("type caf")
        Xdo("key Home")
        ClickKey(keys("224"))
        Assert.Equal("àcaf", SearchText("àcaf"))
        Xdo("key End")
        ClickKey(keys("233"))
        Assert.Equal("àcafé", SearchText("àcafé"))
        ClickKey(keys("btnCap"))
        ClickKey(keys("231"))
        Assert.Equal("àcaféÇ", SearchText("àcaféÇ"))
        ClickKey(keys("btnCap"))
        Xdo("key ctrl+1")
        Assert.Equal("àcaféÇÇa va ? ", SearchText("àcaféÇÇa va ? "))
        Xdo("key ctrl+4")
        Assert.Equal("àcaféÇÇa va ? Très bien.", SearchText("àcaféÇÇa va ? Très bien."))
        ' Ctrl+1 in a third program's window, one the pointer never left for the bar, types there.
        Dim parler = Process.Start(New ProcessStartInfo("mono", "Parler.exe") With {.WorkingDirectory = Path.GetDirectoryName(New Uri(GetType(FrmFrkey).Assembly.CodeBase).LocalPath), .UseShellExecute = False})
        Dim t As Date = Date.Now.AddSeconds(60)
        While X11.Desktop.Windows().Length < 3 AndAlso Date.Now < t
            Wait(200)
        End While
        Wait(1000)
        ' Clicked, it takes the keyboard, as a window manager would give it (the test display has none).
        X11.Desktop.Focus(X11.Desktop.Windows()(0))
        Xdo("mousemove 640 400 click 1 type x")
        Xdo("key ctrl+1")
        Xdo("key ctrl+a ctrl+c")
        Dim copied = Clipboard.GetText()
        parler.Kill()
        Assert.Equal("xÇa va ? ", copied)
        Assert.Equal("àcaféÇÇa va ? Très bien.", SearchBox.Text)
    End Sub

    <Fact> Public Sub IntelliInputFollowsWhatIsTypedInTheMainWindowOfAnotherProcess()
        Dim keys = StartTwoPrograms(Sub(c) c.Screenkey_InputType = 0)
        Xdo("key ctrl+alt+i")
        Xdo("type fen")
        Xdo("key Down Return")
        Assert.Equal("fenêtre", SearchText("fenêtre"))
        ClickKey(keys("btnIntel"))
        Click(SearchBox)
        Xdo("key End")
        Xdo("type ' fen'")
        Xdo("key Escape")
        Assert.Equal("fenêtre fen", SearchText("fenêtre fen"))
        ' No list took Escape: it reached the main window, which leaves the search box for the page.
        Assert.False(SearchBox.ContainsFocus)
    End Sub

    <Fact> Public Sub IntelliInputOffersMatchingWordsAndIsTurnedOnAndOff()
        Start()
        ClickKey("btnIntel")
        Click(box)
        Xdo("type fen")
        Assert.Equal({"fenêtre"}, Suggestions())
        Xdo("key Return")
        Assert.Equal("fenêtre", box.Text)
        TrayItem("btnIntel")
        Assert.False(TrayItem("btnIntel", False).Checked)
        Assert.False(CType(Bar.Items("btnIntel"), ToolStripButton).Checked)
        Click(box)
        Xdo("type ' ec'")
        Assert.Empty(Suggestions())
        TrayItem("btnIntel")
        Click(box)
        Xdo("type ' ec'")
        Assert.Equal({"école"}, Suggestions())
    End Sub

    ''' <summary>The main program here is a script under its name, in a program folder of its own, that notes it ran.</summary>
    <Fact> Public Sub RunInTheTrayMenuStartsTheMainProgram()
        Start()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "frkey-run-" & Process.GetCurrentProcess().Id)).FullName
        Dim exe As String = Path.Combine(dir, "Peldatia.exe")
        File.WriteAllText(exe, "#!/bin/sh" & vbLf & "touch ""$0.ran""" & vbLf)
        Process.Start("chmod", "+x " & exe).WaitForExit()
        FrDataBase.FrDBConstants.ApplicationPath = dir
        TrayItem("btnRunPeldatia")
        Wait(1000)
        Assert.True(File.Exists(exe & ".ran"))
        Directory.Delete(dir, True)
    End Sub

    <Fact> Public Sub ExitSavesThePositionAndTheNextStartRestoresIt()
        Start()
        Dim grip As Point = kb.Controls(0).PointToScreen(New Point(4, 12))
        Xdo("mousemove " & grip.X & " " & grip.Y & " mousedown 1 sleep 0.3 mousemove " & grip.X + 150 & " " & grip.Y + 100 & " sleep 0.3 mouseup 1")
        Assert.Equal(New Point(450, 120), kb.Location)
        ClickKey("btnClose")
        Assert.True(kb.IsDisposed)
        kb = New FrmFrkey
        kb.Show()
        Assert.Equal(New Point(450, 120), kb.Location)
    End Sub

    ''' <summary>The program would end here: the keys it listens to are let go, its windows closed.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If keyboard IsNot Nothing Then
            keyboard.Kill()
            keyboard.WaitForExit()
            main.myStatus.AppExiting = True
            main.Close()
            main.Dispose()
        Else
            CType(Field("MyHotkey"), SystemKeyHookClass)?.UnregisterAll()
            CType(Field("myIntelliInput"), frmIntelliInput)?.UnhookKeyboard()
            CType(Field("myIntelliInput"), frmIntelliInput)?.Close()
            If Not kb.IsDisposed Then kb.Close()
        End If
        editor.Close()
        If saved Is Nothing Then File.Delete(cfgFile) Else File.WriteAllBytes(cfgFile, saved)
    End Sub
End Class
