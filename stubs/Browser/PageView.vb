' Stand-in for the web-browser engine (the IE WebBrowser control) behind Peldatia.Html.HtmlControl.
' Mono has no browser engine here, so this plain view shows a page as styled text runs: word-wrapped
' text, pictures, links that raise LinkClicked with their target, form fields as real controls, mouse and
' keyboard selection, scrolling, find in page (Ctrl+F). It has no script engine and no layout beyond lines.
Namespace Browser

    ''' <summary>One piece of the page: text in one style, a form control (Field) or a picture.</summary>
    Public Class PageRun
        Public Text As String = ""
        Public Href As String
        Public Bold, Italic, Underline As Boolean
        Public Scale As Single = 1
        Public ForeColor As Color = Color.Black
        Public BackColor As Color = Color.Empty
        Public Field As Control
        Public Picture As Image
        Public Start As Integer
    End Class

    Public Class PageView
        Inherits ScrollableControl

        Public Event LinkClicked(ByVal href As String)
        Public Event WordDoubleClicked(ByVal word As String)

        Private Class Frag
            Public X, W As Single
            Public Start As Integer
            Public Text As String
            Public Run As PageRun
            Public F As Font
        End Class
        Private Class LineBox
            Public Top, Height As Single
            Public Frags As New List(Of Frag)
        End Class

        Private Const Pad As Integer = 8
        Public ReadOnly Runs As New List(Of PageRun)
        Private lines As New List(Of LineBox)
        Private fonts As New Dictionary(Of String, Font)
        Private fmt As StringFormat
        Private g As Graphics = Graphics.FromImage(New Bitmap(1, 1))
        Private _text As String = ""
        Private selStart, selLen, anchor As Integer
        Private dragging As Boolean
        Private downHref As String
        Private _base As Single = 10
        Private findText As String = ""

        Public Sub New()
            DoubleBuffered = True
            ResizeRedraw = True
            AutoScroll = True
            BackColor = Color.White
            SetStyle(ControlStyles.Selectable, True)
            fmt = CType(StringFormat.GenericTypographic.Clone(), StringFormat)
            fmt.FormatFlags = fmt.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces Or StringFormatFlags.NoWrap
        End Sub

        ''' <summary>The page's text as shown (blocks end in a line feed).</summary>
        Public ReadOnly Property PageText As String
            Get
                Return _text
            End Get
        End Property

        ''' <summary>Base font size in points; headings and relative sizes scale from it.</summary>
        Public Property BaseFontSize As Single
            Get
                Return _base
            End Get
            Set(ByVal value As Single)
                _base = value
                DoLayout()
            End Set
        End Property

        ''' <summary>Shows new runs; the old form controls are disposed. A new page (keepScroll False) starts
        ''' with nothing selected; a re-render of the same page keeps its scroll and selection.</summary>
        Public Sub SetPage(ByVal newRuns As List(Of PageRun), ByVal keepScroll As Boolean)
            Dim y = -AutoScrollPosition.Y
            For Each r In Runs
                If r.Field IsNot Nothing Then Controls.Remove(r.Field) : r.Field.Dispose()
            Next
            Runs.Clear()
            Runs.AddRange(newRuns)
            Dim sb As New System.Text.StringBuilder
            For Each r In Runs
                r.Start = sb.Length
                sb.Append(r.Text)
                If r.Field IsNot Nothing Then Controls.Add(r.Field)
            Next
            _text = sb.ToString()
            If Not keepScroll OrElse selStart + selLen > _text.Length Then selStart = 0 : selLen = 0
            DoLayout()
            AutoScrollPosition = New Point(0, If(keepScroll, y, 0))
            PlaceFields()
        End Sub

        ''' <summary>No script engine: scripts are not run.</summary>
        Public Sub ExecScript(ByVal script As String)
        End Sub

        Public ReadOnly Property SelectionStart As Integer
            Get
                Return selStart
            End Get
        End Property
        Public ReadOnly Property SelectionLength As Integer
            Get
                Return selLen
            End Get
        End Property
        Public ReadOnly Property SelectedText As String
            Get
                Return _text.Substring(selStart, selLen)
            End Get
        End Property

        Public Sub SelectRange(ByVal start As Integer, ByVal length As Integer)
            selStart = Math.Max(0, Math.Min(start, _text.Length))
            selLen = Math.Max(0, Math.Min(length, _text.Length - selStart))
            Invalidate()
        End Sub

        ''' <summary>Selects the next match of the text (any case) after the selection's start, from the top
        ''' again after the last, and scrolls to it; False when the page has none.</summary>
        Private Function FindNext(ByVal what As String) As Boolean
            If what = "" Then Return False
            Dim p = _text.IndexOf(what, Math.Min(selStart + If(selLen > 0, 1, 0), _text.Length), StringComparison.OrdinalIgnoreCase)
            If p < 0 Then p = _text.IndexOf(what, StringComparison.OrdinalIgnoreCase)
            If p < 0 Then Return False
            SelectRange(p, what.Length)
            ScrollToChar(p)
            Return True
        End Function

        ' The browser's find (Ctrl+F): asks for a text; each Enter or "find next" selects the next match.
        Private Sub ShowFind()
            ' The dialog always searches forward, always ignores case and wraps to the top. The IE
            ' control's Find dialog also offers match case, whole words and a search direction.
            Using dlg As New Form With {.Text = "查找", .FormBorderStyle = FormBorderStyle.FixedToolWindow, .ShowInTaskbar = False, .StartPosition = FormStartPosition.Manual, .ClientSize = New Size(330, 64)}
                Dim box As New TextBox With {.Bounds = New Rectangle(8, 8, 220, 22), .Text = findText}
                Dim btnNext As New Button With {.Text = "查找下一个", .Bounds = New Rectangle(234, 6, 90, 25)}
                Dim btnClose As New Button With {.Text = "取消", .Bounds = New Rectangle(234, 34, 90, 25), .DialogResult = DialogResult.Cancel}
                Dim msg As New Label With {.Bounds = New Rectangle(8, 38, 220, 18)}
                AddHandler btnNext.Click, Sub()
                                              findText = box.Text
                                              msg.Text = If(FindNext(box.Text), "", "找不到：" & box.Text)
                                              box.Focus()
                                          End Sub
                dlg.Controls.AddRange({box, btnNext, btnClose, msg})
                dlg.AcceptButton = btnNext
                dlg.CancelButton = btnClose
                dlg.Location = PointToScreen(New Point(Math.Max(0, ClientSize.Width - dlg.Width - 20), Math.Max(0, ClientSize.Height - dlg.Height - 10)))
                dlg.ShowDialog(Me)
            End Using
            Focus()
        End Sub

        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
            If keyData <> (Keys.Control Or Keys.F) Then Return MyBase.ProcessCmdKey(msg, keyData)
            ShowFind()
            Return True
        End Function

        Public Sub ScrollBy(ByVal dy As Integer)
            AutoScrollPosition = New Point(0, -AutoScrollPosition.Y + dy)
            PlaceFields()
            Invalidate()
        End Sub

        ''' <summary>Scrolls so that the line holding the character at index is at the top.</summary>
        Public Sub ScrollToChar(ByVal index As Integer)
            For Each l In lines
                If l.Frags.Count > 0 AndAlso l.Frags(l.Frags.Count - 1).Start + l.Frags(l.Frags.Count - 1).Text.Length >= index Then
                    ScrollBy(CInt(l.Top) + AutoScrollPosition.Y)
                    Exit Sub
                End If
            Next
        End Sub

        Private Function GetFont(ByVal r As PageRun) As Font
            Dim st = If(r.Bold, FontStyle.Bold, FontStyle.Regular) Or If(r.Italic, FontStyle.Italic, FontStyle.Regular) Or If(r.Underline OrElse r.Href IsNot Nothing, FontStyle.Underline, FontStyle.Regular)
            Dim key = (_base * r.Scale).ToString() & "|" & CInt(st).ToString()
            If Not fonts.ContainsKey(key) Then fonts(key) = New Font(Font.FontFamily, Math.Max(4, _base * r.Scale), st)
            Return fonts(key)
        End Function

        Private Function Measure(ByVal s As String, ByVal f As Font) As Single
            If s.Length = 0 Then Return 0
            Return g.MeasureString(s, f, New PointF(0, 0), fmt).Width
        End Function

        ' Lays the runs out in lines of word-wrapped fragments.
        Private Sub DoLayout()
            lines.Clear()
            Dim width = Math.Max(50, ClientSize.Width - 2 * Pad - SystemInformation.VerticalScrollBarWidth)
            Dim line As New LineBox With {.Top = Pad}
            Dim x As Single = 0
            Dim newLine = Sub()
                              If line.Height = 0 Then line.Height = GetFont(New PageRun).GetHeight()
                              lines.Add(line)
                              line = New LineBox With {.Top = line.Top + line.Height}
                              x = 0
                          End Sub
            For Each r In Runs
                Dim f = GetFont(r)
                If r.Field IsNot Nothing OrElse r.Picture IsNot Nothing Then
                    Dim sz = If(r.Field IsNot Nothing, r.Field.Size, r.Picture.Size)
                    If x > 0 AndAlso x + sz.Width > width Then newLine()
                    line.Frags.Add(New Frag With {.X = x, .W = sz.Width, .Start = r.Start, .Text = "", .Run = r, .F = f})
                    line.Height = Math.Max(line.Height, sz.Height + 2)
                    x += sz.Width + 4
                    Continue For
                End If
                Dim i = 0
                While i < r.Text.Length
                    Dim c = r.Text(i)
                    If c = vbLf Then newLine() : i += 1 : Continue While
                    Dim j = i + 1
                    If Char.IsWhiteSpace(c) Then
                        While j < r.Text.Length AndAlso r.Text(j) = " "c : j += 1 : End While
                    ElseIf AscW(c) < &H2E80 Then
                        While j < r.Text.Length AndAlso Not Char.IsWhiteSpace(r.Text(j)) AndAlso AscW(r.Text(j)) < &H2E80 : j += 1 : End While
                    End If
                    Dim tok = r.Text.Substring(i, j - i)
                    Dim tw = Measure(tok, f)
                    If x > 0 AndAlso x + tw > width AndAlso Not Char.IsWhiteSpace(c) Then newLine()
                    If Not (x = 0 AndAlso Char.IsWhiteSpace(c)) Then
                        Dim last = If(line.Frags.Count > 0, line.Frags(line.Frags.Count - 1), Nothing)
                        If last IsNot Nothing AndAlso last.Run Is r AndAlso last.Start + last.Text.Length = r.Start + i Then
                            last.Text &= tok
                            last.W = Measure(last.Text, f)
                        Else
                            line.Frags.Add(New Frag With {.X = x, .W = tw, .Start = r.Start + i, .Text = tok, .Run = r, .F = f})
                        End If
                        x = line.Frags(line.Frags.Count - 1).X + line.Frags(line.Frags.Count - 1).W
                        line.Height = Math.Max(line.Height, f.GetHeight())
                    End If
                    i = j
                End While
            Next
            If line.Frags.Count > 0 Then newLine()
            AutoScrollMinSize = New Size(0, CInt(line.Top + Pad))
            Invalidate()
        End Sub

        Private Sub PlaceFields()
            For Each l In lines
                For Each fr In l.Frags
                    If fr.Run.Field IsNot Nothing Then fr.Run.Field.Location = New Point(CInt(Pad + fr.X), CInt(l.Top + AutoScrollPosition.Y))
                Next
            Next
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim pg = e.Graphics
            pg.TranslateTransform(Pad, AutoScrollPosition.Y)
            Dim selEnd = selStart + selLen
            Using selBrush As New SolidBrush(Color.FromArgb(110, SystemColors.Highlight))
                For Each l In lines
                    If l.Top + l.Height + AutoScrollPosition.Y < 0 OrElse l.Top + AutoScrollPosition.Y > ClientSize.Height Then Continue For
                    For Each fr In l.Frags
                        If fr.Run.Picture IsNot Nothing Then pg.DrawImage(fr.Run.Picture, fr.X, l.Top + l.Height - fr.Run.Picture.Height - 1, fr.W, fr.Run.Picture.Height)
                        If fr.Text.Length = 0 Then Continue For
                        Dim h = fr.F.GetHeight()
                        Dim top = l.Top + l.Height - h
                        If fr.Run.BackColor <> Color.Empty Then
                            Using b As New SolidBrush(fr.Run.BackColor) : pg.FillRectangle(b, fr.X, top, fr.W, h) : End Using
                        End If
                        ' A link's text is always blue, whatever its ForeColor, and a visited link
                        ' looks the same as any other. The IE control uses the page's own link
                        ' colours and marks visited links.
                        Using b As New SolidBrush(If(fr.Run.Href IsNot Nothing, Color.Blue, fr.Run.ForeColor))
                            pg.DrawString(fr.Text, fr.F, b, fr.X, top, fmt)
                        End Using
                        Dim a = Math.Max(selStart, fr.Start) - fr.Start, z = Math.Min(selEnd, fr.Start + fr.Text.Length) - fr.Start
                        If z > a Then
                            Dim x1 = Measure(fr.Text.Substring(0, a), fr.F)
                            pg.FillRectangle(selBrush, fr.X + x1, top, Measure(fr.Text.Substring(0, z), fr.F) - x1, h)
                        End If
                    Next
                Next
            End Using
        End Sub

        ' The character index nearest to a point of the client area.
        Private Function HitTest(ByVal p As Point) As Integer
            Dim y = p.Y - AutoScrollPosition.Y, x = p.X - Pad
            Dim l As LineBox = Nothing
            For Each cand In lines
                If cand.Frags.Count > 0 Then l = cand
                If y < cand.Top + cand.Height AndAlso l IsNot Nothing Then Exit For
            Next
            If l Is Nothing Then Return 0
            For Each fr In l.Frags
                If x < fr.X + fr.W OrElse fr Is l.Frags(l.Frags.Count - 1) Then
                    For k = 0 To fr.Text.Length - 1
                        If fr.X + (Measure(fr.Text.Substring(0, k), fr.F) + Measure(fr.Text.Substring(0, k + 1), fr.F)) / 2 > x Then Return fr.Start + k
                    Next
                    Return fr.Start + fr.Text.Length
                End If
            Next
            Return 0
        End Function

        ''' <summary>The index of the character under a point of the client area, or -1 off the text.</summary>
        Public Function CharIndexAt(ByVal p As Point) As Integer
            Dim y = p.Y - AutoScrollPosition.Y, x = p.X - Pad
            For Each l In lines
                If y < l.Top OrElse y >= l.Top + l.Height Then Continue For
                For Each fr In l.Frags
                    If x < fr.X OrElse x >= fr.X + fr.W Then Continue For
                    For k = 1 To fr.Text.Length
                        If fr.X + Measure(fr.Text.Substring(0, k), fr.F) > x Then Return fr.Start + k - 1
                    Next
                Next
            Next
            Return -1
        End Function

        ' The link of the text or picture under a point of the client area, or Nothing.
        Private Function HrefAt(ByVal p As Point) As String
            Dim y = p.Y - AutoScrollPosition.Y, x = p.X - Pad
            For Each l In lines
                If y < l.Top OrElse y >= l.Top + l.Height Then Continue For
                For Each fr In l.Frags
                    If x >= fr.X AndAlso x < fr.X + fr.W Then Return fr.Run.Href
                Next
            Next
            Return Nothing
        End Function

        ' On Windows a focused page makes its window the active one, to which SendKeys sends (the main
        ' window's find focuses the page, then sends Ctrl+F). With no window manager no window is
        ' active here: the page's window holds the X focus until the keys are sent.
        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            MyBase.OnGotFocus(e)
            If FindForm() Is Nothing OrElse Not X11.Desktop.FocusFollowsPointer() Then Return
            X11.Desktop.Focus(X11.Desktop.TopLevel(FindForm().Handle.ToInt32()))
            BeginInvoke(Sub() X11.Desktop.Focus(1))
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Focus()
            ' Only a single left click starts a selection. A right click opens no context menu
            ' here, unlike the IE control, which shows one by default.
            If e.Button <> MouseButtons.Left OrElse e.Clicks > 1 Then Exit Sub
            anchor = HitTest(e.Location)
            downHref = HrefAt(e.Location)
            SelectRange(anchor, 0)
            dragging = True
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim i = HitTest(e.Location)
            If dragging Then
                SelectRange(Math.Min(i, anchor), Math.Abs(i - anchor))
            Else
                Cursor = If(HrefAt(e.Location) IsNot Nothing, Cursors.Hand, Cursors.IBeam)
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If Not dragging Then Exit Sub
            dragging = False
            If selLen = 0 AndAlso downHref IsNot Nothing AndAlso HrefAt(e.Location) = downHref Then RaiseEvent LinkClicked(downHref)
        End Sub

        Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseDoubleClick(e)
            Dim i = Math.Min(HitTest(e.Location), _text.Length)
            Dim isWord = Function(k As Integer) k >= 0 AndAlso k < _text.Length AndAlso (Char.IsLetterOrDigit(_text(k)) OrElse _text(k) = "-"c)
            If Not isWord(i) Then i -= 1
            If Not isWord(i) Then Exit Sub
            Dim a = i, z = i
            While isWord(a - 1) : a -= 1 : End While
            While isWord(z + 1) : z += 1 : End While
            SelectRange(a, z - a + 1)
            RaiseEvent WordDoubleClicked(SelectedText)
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            ' Each 120 units of wheel delta scroll three lines of the base font, and the integer
            ' division drops any remainder, so a delta smaller than 120 scrolls nothing. For
            ' example, a delta of -240 scrolls down 2 × 3 line heights. The IE control instead
            ' follows the system's lines-per-notch setting.
            ScrollBy((-e.Delta \ 120) * 3 * CInt(GetFont(New PageRun).GetHeight()))
        End Sub

        Protected Overrides Sub OnScroll(ByVal se As ScrollEventArgs)
            MyBase.OnScroll(se)
            PlaceFields()
            Invalidate()
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            DoLayout()
            PlaceFields()
        End Sub

        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            ' The arrows are the page's own keys, so Ctrl+Left/Right reach the form as KeyDown
            ' instead of moving the focus.
            Return {Keys.Up, Keys.Down, Keys.Left, Keys.Right}.Contains(keyData And Keys.KeyCode) OrElse MyBase.IsInputKey(keyData)
        End Function

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.Handled Then Exit Sub
            Dim lineH = CInt(GetFont(New PageRun).GetHeight())
            ' Home, End and Space are not handled here, so they do not jump to the top, jump to
            ' the bottom or page down as they do in the IE control.
            Select Case e.KeyData
                Case Keys.Down : ScrollBy(lineH)
                Case Keys.Up : ScrollBy(-lineH)
                Case Keys.PageDown : ScrollBy(ClientSize.Height - lineH)
                Case Keys.PageUp : ScrollBy(lineH - ClientSize.Height)
                Case Keys.Control Or Keys.A : SelectRange(0, _text.Length)
                Case Keys.Control Or Keys.C : If selLen > 0 Then Clipboard.SetText(SelectedText)
            End Select
        End Sub
    End Class
End Namespace
