''' <summary>
''' Intelli-input of the screen keyboard. While the keyboard is hooked, the letters typed make up
''' a word; the words of the intelli-input list (dic\IntelliInput.bin) that begin with them are
''' offered in a small list under the text, Up and Down choose one, and Enter or Space (InputType
''' 0 or 1) puts it in place of the letters typed; Escape closes the list. The keys typed in this
''' program's own windows are heard as messages; those typed in other programs' windows are heard
''' from the X server (stubs/X11), which also holds back the keys the list takes while it shows.
''' </summary>
Public Class frmIntelliInput
    Inherits Form
    Implements IMessageFilter

    ''' <summary>0: Enter puts the chosen word in; 1: Space does.</summary>
    Public InputType As Integer
    Private lbWords As New ListBox
    Private fetch As FrDataBase.IntellisenseDataFetch
    Private typed As String = ""
    Private target As Control
    ''' <summary>The other program's window typed in, when target is Nothing.</summary>
    Private targetWnd As Integer
    Private hooked As Boolean

    Public Sub New()
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
        Size = New Size(160, 130)
        lbWords.Dock = DockStyle.Fill
        Controls.Add(lbWords)
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>While the list shows for another program's window, the keys it takes are held back from that window.</summary>
    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        For Each k As Keys In {Keys.Up, Keys.Down, Keys.Escape, If(InputType = 0, Keys.Enter, Keys.Space)}
            If Visible AndAlso target Is Nothing Then X11.Desktop.GrabKey(k, Nothing) Else X11.Desktop.UngrabKey(k)
        Next
    End Sub

    Public Sub HookKeyboard()
        If hooked Then Return
        If fetch Is Nothing Then fetch = New FrDataBase.IntellisenseDataFetch
        Application.AddMessageFilter(Me)
        X11.Desktop.HookKeys(AddressOf OtherProgramsKey)
        hooked = True
    End Sub

    Public Sub UnhookKeyboard()
        Application.RemoveMessageFilter(Me)
        X11.Desktop.UnhookKeys()
        hooked = False
        typed = ""
        Hide()
    End Sub

    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        Const WM_KEYDOWN As Integer = &H100
        If m.Msg <> WM_KEYDOWN Then Return False
        Return KeyDown(CType(m.WParam.ToInt32, Keys) Or Control.ModifierKeys, Control.FromHandle(m.HWnd), 0)
    End Function

    ''' <summary>A key typed in another program's window (the one with the focus); those typed in this program's come as messages.</summary>
    Private Sub OtherProgramsKey(ByVal keyData As Keys)
        Dim w As Integer = SystemCtrl.OtherProgramsFocus()
        If w <> 0 Then KeyDown(keyData, Nothing, w)
    End Sub

    ''' <summary>A key pressed in a control of this program (ctl) or in another program's window (wnd); True when the list takes it.</summary>
    Private Function KeyDown(ByVal keyData As Keys, ByVal ctl As Control, ByVal wnd As Integer) As Boolean
        Dim k As Keys = keyData And Keys.KeyCode
        If Visible Then
            If k = Keys.Up OrElse k = Keys.Down Then
                lbWords.SelectedIndex = Math.Max(0, Math.Min(lbWords.Items.Count - 1, lbWords.SelectedIndex + If(k = Keys.Up, -1, 1)))
                Return True
            ElseIf (k = Keys.Enter AndAlso InputType = 0) OrElse (k = Keys.Space AndAlso InputType = 1) Then
                PutWord(CStr(lbWords.SelectedItem))
                Return True
            ElseIf k = Keys.Escape Then
                typed = ""
                Hide()
                Return True
            End If
        End If
        If k = Keys.ShiftKey OrElse k = Keys.ControlKey OrElse k = Keys.Menu Then Return False
        If k >= Keys.A AndAlso k <= Keys.Z AndAlso (keyData And (Keys.Control Or Keys.Alt)) = 0 Then
            If ctl IsNot target OrElse wnd <> targetWnd Then typed = ""
            target = ctl
            targetWnd = wnd
            Dim c As String = k.ToString().ToLower()
            typed &= If((keyData And Keys.Shift) = Keys.Shift, c.ToUpper(), c)
        ElseIf k = Keys.Back AndAlso typed <> "" AndAlso ctl Is target AndAlso wnd = targetWnd Then
            typed = typed.Substring(0, typed.Length - 1)
        Else
            typed = ""
        End If
        ShowWords()
        Return False
    End Function

    ''' <summary>Offers the words that begin with the letters typed, accents aside, under the caret of the text box typed in (in another program's window, under the pointer).</summary>
    Private Sub ShowWords()
        Dim prefix As String = typed.ToLower()
        Dim list As Array = If(prefix = "", Nothing, fetch.GetList(prefix))
        Dim found As String() = If(list Is Nothing, New String() {}, list.Cast(Of String).Where(Function(w) w <> "" AndAlso FrDataBase.IndexOprt.RemoveAccentForIdx(w).StartsWith(prefix)).ToArray())
        If found.Length = 0 OrElse (target Is Nothing AndAlso targetWnd = 0) Then
            Hide()
            Return
        End If
        lbWords.Items.Clear()
        lbWords.Items.AddRange(found)
        lbWords.SelectedIndex = 0
        If target Is Nothing Then
            Location = Cursor.Position + New Size(0, 20)
            If Not Visible Then Show()
            ' The focus stays with the window typed in, wherever the pointer goes.
            SystemCtrl.SetForegroundWindow(targetWnd)
            Return
        End If
        Dim p As New Point(0, target.Height)
        If TypeOf target Is TextBoxBase Then
            Dim tb As TextBoxBase = CType(target, TextBoxBase)
            p = tb.GetPositionFromCharIndex(Math.Max(0, tb.SelectionStart - 1))
            p.Y += tb.Font.Height + 2
        End If
        Location = target.PointToScreen(p)
        If Visible Then Return
        Show()
        ' Mono activates a form it shows: the text box typed in gets the focus back.
        target.FindForm().Activate()
        target.Focus()
    End Sub

    ''' <summary>The word replaces the letters typed: they are selected (in another program's window, taken out with Backspace), and the word is pasted over them in the window typed in.</summary>
    Private Sub PutWord(ByVal word As String)
        If Char.IsUpper(typed(0)) Then word = Char.ToUpper(word(0)) & word.Substring(1)
        Dim tb As TextBoxBase = TryCast(target, TextBoxBase), n As Integer = typed.Length
        If tb IsNot Nothing AndAlso tb.SelectionStart >= typed.Length Then
            tb.Select(tb.SelectionStart - typed.Length, typed.Length)
        End If
        typed = ""
        Hide()
        SystemCtrl.SetForegroundWindow(If(target Is Nothing, targetWnd, target.FindForm().Handle.ToInt32))
        For i As Integer = 1 To If(target Is Nothing, n, 0)
            SystemCtrl.keybd_event(Keys.Back, 0, 0, 0)
        Next
        Clipboard.SetDataObject(word)
        SystemCtrl.SendPasteKey()
    End Sub
End Class
