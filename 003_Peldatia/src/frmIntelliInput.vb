''' <summary>
''' Intelli-input of the screen keyboard. While the keyboard is hooked, the letters typed make up
''' a word; the words of the intelli-input list (dic\IntelliInput.bin) that begin with them are
''' offered in a small list under the text, Up and Down choose one, and Enter or Space (InputType
''' 0 or 1) puts it in place of the letters typed; Escape closes the list. Windows' system-wide
''' keyboard hook is not there under Mono, so the keys heard are those typed in this program's
''' own windows.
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

    Public Sub HookKeyboard()
        If hooked Then Return
        If fetch Is Nothing Then fetch = New FrDataBase.IntellisenseDataFetch
        Application.AddMessageFilter(Me)
        hooked = True
    End Sub

    Public Sub UnhookKeyboard()
        Application.RemoveMessageFilter(Me)
        hooked = False
        typed = ""
        Hide()
    End Sub

    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        Const WM_KEYDOWN As Integer = &H100
        If m.Msg <> WM_KEYDOWN Then Return False
        Dim k As Keys = CType(m.WParam.ToInt32, Keys)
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
        Dim ctl As Control = Control.FromHandle(m.HWnd)
        If k >= Keys.A AndAlso k <= Keys.Z AndAlso (Control.ModifierKeys And (Keys.Control Or Keys.Alt)) = 0 Then
            If ctl IsNot target Then typed = ""
            target = ctl
            Dim c As String = k.ToString().ToLower()
            typed &= If((Control.ModifierKeys And Keys.Shift) = Keys.Shift, c.ToUpper(), c)
        ElseIf k = Keys.Back AndAlso typed <> "" AndAlso ctl Is target Then
            typed = typed.Substring(0, typed.Length - 1)
        Else
            typed = ""
        End If
        ShowWords()
        Return False
    End Function

    ''' <summary>Offers the words that begin with the letters typed, accents aside, under the caret of the text box typed in.</summary>
    Private Sub ShowWords()
        Dim prefix As String = typed.ToLower()
        Dim list As Array = If(prefix = "", Nothing, fetch.GetList(prefix))
        Dim found As String() = If(list Is Nothing, New String() {}, list.Cast(Of String).Where(Function(w) w <> "" AndAlso FrDataBase.IndexOprt.RemoveAccentForIdx(w).StartsWith(prefix)).ToArray())
        If found.Length = 0 OrElse target Is Nothing Then
            Hide()
            Return
        End If
        lbWords.Items.Clear()
        lbWords.Items.AddRange(found)
        lbWords.SelectedIndex = 0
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

    ''' <summary>The word replaces the letters typed: they are selected, and the word is pasted over them in the window typed in.</summary>
    Private Sub PutWord(ByVal word As String)
        If Char.IsUpper(typed(0)) Then word = Char.ToUpper(word(0)) & word.Substring(1)
        Dim tb As TextBoxBase = TryCast(target, TextBoxBase)
        If tb IsNot Nothing AndAlso tb.SelectionStart >= typed.Length Then
            tb.Select(tb.SelectionStart - typed.Length, typed.Length)
        End If
        typed = ""
        Hide()
        SystemCtrl.SetForegroundWindow(target.FindForm().Handle.ToInt32)
        Clipboard.SetDataObject(word)
        SystemCtrl.SendPasteKey()
    End Sub
End Class
