' Stand-in for the screen word-capture engine (the library imported as WordCapture, which reads the
' word under the mouse pointer from any window on the screen). Plain: it reads only this program's
' own windows, from the text boxes and the HTML views' pages (Browser.PageView) under the pointer.
Namespace WordCapture

    ''' <summary>The text of the control under the pointer, the index of the character under the
    ''' pointer (-1 when it is over no character) and the control's selected text.</summary>
    Public Class CapturedText
        Public Text As String = ""
        Public Index As Integer = -1
        Public SelectedText As String = ""

        ''' <summary>The word under the pointer: letters (not Chinese), with apostrophes and hyphens
        ''' inside it ("aujourd'hui", "peut-être"); "" when the pointer is over none.</summary>
        Public ReadOnly Property Word As String
            Get
                Dim letter = Function(k As Integer) k >= 0 AndAlso k < Text.Length AndAlso Char.IsLetter(Text(k)) AndAlso AscW(Text(k)) < &H2E80
                Dim inWord = Function(k As Integer) letter(k) OrElse ("'’-".IndexOf(Text(k)) >= 0 AndAlso letter(k - 1) AndAlso letter(k + 1))
                If Not letter(Index) Then Return ""
                Dim a = Index, z = Index
                While a > 0 AndAlso inWord(a - 1) : a -= 1 : End While
                While z < Text.Length - 1 AndAlso inWord(z + 1) : z += 1 : End While
                Return Text.Substring(a, z - a + 1)
            End Get
        End Property
    End Class

    Public NotInheritable Class ScreenCapture
        ''' <summary>Reads the text control under a screen point in this program's visible windows
        ''' (the window skip left out); Nothing when there is none.</summary>
        Public Shared Function CaptureAt(ByVal screenPoint As Point, ByVal skip As Form) As CapturedText
            Dim c As Control = Nothing
            For Each f As Form In Application.OpenForms
                If f IsNot skip AndAlso f.Visible AndAlso f.WindowState <> FormWindowState.Minimized AndAlso f.Bounds.Contains(screenPoint) Then
                    c = f
                    If f Is Form.ActiveForm Then Exit For
                End If
            Next
            If c Is Nothing Then Return Nothing
            Do
                Dim child = c.GetChildAtPoint(c.PointToClient(screenPoint), GetChildAtPointSkip.Invisible)
                If child Is Nothing Then Exit Do
                c = child
            Loop
            Dim p = c.PointToClient(screenPoint)
            If TypeOf c Is Browser.PageView Then
                Dim v = CType(c, Browser.PageView)
                Return New CapturedText With {.Text = v.PageText, .Index = v.CharIndexAt(p), .SelectedText = v.SelectedText}
            ElseIf TypeOf c Is TextBoxBase Then
                Dim tb = CType(c, TextBoxBase)
                ' An empty box has no word under the pointer (and no character position to ask for).
                If tb.TextLength = 0 Then Return New CapturedText
                Dim i = tb.GetCharIndexFromPosition(p)
                Dim at = tb.GetPositionFromCharIndex(i)
                If p.X < at.X AndAlso i > 0 Then i -= 1 : at = tb.GetPositionFromCharIndex(i)
                If i >= tb.TextLength OrElse p.X < at.X OrElse p.Y < at.Y OrElse p.Y >= at.Y + tb.Font.Height OrElse p.X >= at.X + TextRenderer.MeasureText(tb.Text(i).ToString(), tb.Font, Size.Empty, TextFormatFlags.NoPadding).Width Then i = -1
                Return New CapturedText With {.Text = tb.Text, .Index = i, .SelectedText = tb.SelectedText}
            End If
            Return Nothing
        End Function
    End Class
End Namespace
