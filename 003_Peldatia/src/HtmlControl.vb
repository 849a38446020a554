Imports HtmlAgilityPack
Imports Browser

' The program's HTML view. The page is kept as a real DOM (HtmlAgilityPack); ids, values, inner
' HTML and text, highlights and anchors act on it, and each change is shown again through the
' browser engine's view (stubs/Browser: text with clickable links, no script engine).
'
' Highlights: HighLightSelection wraps the selection in <span class="hl" style="background-color:C">
' and returns ALL highlights now on the page as one string, entries joined by ";", each entry
'   color|n|text     (text escaped with Uri.EscapeDataString; n = how many times text occurs in
'                     the page's shown text before the highlighted place, so 0 = first occurrence)
' e.g. "Yellow|1|chat;white|0|le%20chien". CustomizeSQL stores that string for the entry and, after
' the page is loaded again, passes it to ShowHighLights, which puts exactly those highlights back
' (Nothing or "" clears them).
'
' SetStudyRating shows the rating in the page's links cmd://studyflag1 … cmd://studyflag5: the
' first <rating> of them read ★, the others ☆.
Namespace Html

    ''' <summary>
    ''' Carries the target of a clicked link. A BeforeNavigate handler that sets Cancel stops
    ''' view_LinkClicked from jumping to an anchor or navigating.
    ''' </summary>
    Public Class BeforeNavigateEventArgs
        Inherits System.ComponentModel.CancelEventArgs
        Private _target As String
        Public Sub New(ByVal target As String)
            _target = target
        End Sub
        Public ReadOnly Property Target As String
            Get
                Return _target
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Every change edits doc and then calls Render, which rebuilds runs, segs, ranges and sb from
    ''' the DOM and hands the runs to the view. The offsets in segs and ranges are positions in sb,
    ''' the page text as shown. After any DOM edit they point at old nodes until BuildRuns runs
    ''' again.
    ''' </summary>
    Public Class HtmlControl
        Inherits UserControl

        Public Event BeforeNavigate(ByVal sender As Object, ByVal e As BeforeNavigateEventArgs)
        Public Event ReadyStateComplete(ByVal sender As Object, ByVal e As EventArgs)
        ''' <summary>
        ''' Raised with the word the view reports under a double click.
        ''' </summary>
        Public Event OnDbClickNav(ByVal word As String)

        ''' <summary>
        ''' Draws the runs. Its PageText is the text sb held at the last Render, so offsets taken
        ''' from ranges and segs index it.
        ''' </summary>
        Private WithEvents view As New PageView With {.Dock = DockStyle.Fill}
        Private doc As New HtmlDocument
        Private baseUrl As String
        ''' <summary>
        ''' The "color|n|text" entries for the highlights now on the page, in the order they were
        ''' added. HighLightSelection joins them with ";". Show and ShowHighLights empty the list.
        ''' </summary>
        Private hls As New List(Of String)
        ''' <summary>
        ''' Pictures for the current page, keyed by resolved src. A Nothing value marks a source
        ''' that failed, so it is not tried again until Show clears the cache.
        ''' </summary>
        Private pictures As New Dictionary(Of String, Image)

        ' A text node as shown: where its text starts in the page text, and for each shown
        ' character its index in the node's decoded text (whitespace is collapsed when shown).
        Private Class Seg
            Public Node As HtmlNode
            Public Decoded As String
            Public Start As Integer
            ''' <summary>
            ''' Shown character k came from Decoded(Map(k)). For example, decoded "a  b" shows as "a
            ''' b" with Map {0,1,3}, because the second space is dropped.
            ''' </summary>
            Public Map As New List(Of Integer)
        End Class
        ''' <summary>
        ''' One Seg for each text node that shows at least one character, in document order.
        ''' </summary>
        Private segs As New List(Of Seg)
        ''' <summary>
        ''' Maps an element's id (or name) to {start, end} of its shown text in sb, with end
        ''' exclusive. A later element with the same key overwrites an earlier one.
        ''' </summary>
        Private ranges As New Dictionary(Of String, Integer())
        Private runs As List(Of PageRun)
        Private sb As New System.Text.StringBuilder

        ''' <summary>
        ''' Removing the parser's special flags for option and form makes both parse as ordinary
        ''' containers. An option's text then becomes its InnerText, and a form's fields become its
        ''' descendants.
        ''' </summary>
        Shared Sub New()
            HtmlNode.ElementsFlags.Remove("option")
            HtmlNode.ElementsFlags.Remove("form")
        End Sub

        Public Sub New()
            Controls.Add(view)
        End Sub

        Public Sub LoadHtml(ByVal html As String)
            Show(html, Nothing)
        End Sub

        ''' <summary>
        ''' A new page resets the DOM, the base address Resolve uses, the highlight list and the
        ''' picture cache, then renders without keeping the scroll position. ReadyStateComplete is
        ''' raised only after the view holds the page, so handlers can query or edit it.
        ''' </summary>
        Private Sub Show(ByVal html As String, ByVal url As String)
            doc = New HtmlDocument
            doc.LoadHtml(html)
            baseUrl = url
            hls.Clear()
            pictures.Clear()
            Render(False)
            RaiseEvent ReadyStateComplete(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Fetches the page over HTTP (or from a file URL) and shows it.</summary>
        Public Sub Navigate(ByVal url As String)
            Dim html As String
            Try
                Using wc As New System.Net.WebClient With {.Encoding = System.Text.Encoding.UTF8}
                    html = wc.DownloadString(url)
                End Using
            Catch ex As Exception
                ' On failure the page shows the address and the error message, HTML-encoded. Show
                ' still runs with the address as base.
                html = "<h3>" & System.Net.WebUtility.HtmlEncode(url) & "</h3><p>" & System.Net.WebUtility.HtmlEncode(ex.Message) & "</p>"
            End Try
            Show(html, url)
        End Sub

        Private Function FindElement(ByVal id As String) As HtmlNode
            ' Returns the first element in document order whose id attribute matches, or Nothing.
            Return doc.DocumentNode.SelectSingleNode("//*[@id='" & id & "']")
        End Function

        Public Sub SetInnerHTML(ByVal id As String, ByVal html As String)
            Dim n = FindElement(id)
            If n Is Nothing Then Exit Sub
            n.InnerHtml = html
            ' Rebuilds ranges too, so GetInnerText and JumpToAnchor see the new content.
            Render(True)
        End Sub

        Public Function GetInnerText(ByVal id As String) As String
            If Not ranges.ContainsKey(id) Then Return Nothing
            ' Works on the shown text: whitespace is collapsed, and script, style and display:none
            ' content is absent. With a range {10,25}, PageText characters 10 through 24 are
            ' returned, trimmed. An element that was never walked has no range and gives Nothing.
            Return view.PageText.Substring(ranges(id)(0), ranges(id)(1) - ranges(id)(0)).Trim()
        End Function

        ''' <summary>The value of an input, textarea or select (its selected option's value).</summary>
        Public Function GetElementValue(ByVal id As String) As String
            Dim n = FindElement(id)
            If n Is Nothing Then Return Nothing
            Select Case n.Name
                ' AddField's handler keeps the textarea's content in step with what the user
                ' types.
                Case "textarea" : Return HtmlEntity.DeEntitize(n.InnerText)
                Case "select"
                    Dim opts = n.Descendants("option").ToList()
                    Dim i = SelectedIndex(n)
                    If i < 0 OrElse i >= opts.Count Then Return ""
                    ' An option without a value attribute falls back to its text.
                    Return HtmlEntity.DeEntitize(opts(i).GetAttributeValue("value", opts(i).InnerText))
                Case Else : Return HtmlEntity.DeEntitize(n.GetAttributeValue("value", ""))
            End Select
        End Function

        ''' <summary>An attribute of an element; "selectedIndex" gives a select's selected index.</summary>
        Public Function GetElementValue(ByVal id As String, ByVal attributeName As String) As String
            Dim n = FindElement(id)
            If n Is Nothing Then Return Nothing
            ' Only "selectedindex" is matched without regard to case; other attribute names are
            ' passed as given.
            If attributeName.ToLower() = "selectedindex" AndAlso n.Name = "select" Then Return SelectedIndex(n).ToString()
            Return HtmlEntity.DeEntitize(n.GetAttributeValue(attributeName, ""))
        End Function

        ' The option marked selected, else the index a selectedIndex attribute names (a template
        ' cannot set it by script here), else the first.
        Private Function SelectedIndex(ByVal sel As HtmlNode) As Integer
            Dim opts = sel.Descendants("option").ToList()
            For i = 0 To opts.Count - 1
                ' The first option carrying a selected attribute wins. AddField's handler leaves
                ' exactly one option marked.
                If opts(i).Attributes.Contains("selected") Then Return i
            Next
            ' Val gives 0 for non-numeric text. The result may lie outside the options, so callers
            ' check the range.
            Return Val(sel.GetAttributeValue("selectedindex", "0"))
        End Function

        ''' <summary>No script engine here: the engine's view ignores the script.</summary>
        Public Sub ExecScript(ByVal script As String)
            view.ExecScript(script)
        End Sub

        Public ReadOnly Property SelectedText As String
            Get
                Return view.SelectedText
            End Get
        End Property

        Public Sub Copy()
            ' With nothing selected, the clipboard is left as it was.
            If view.SelectionLength > 0 Then Clipboard.SetText(view.SelectedText)
        End Sub

        ''' <summary>Pastes into the page's text field that has the focus.</summary>
        Public Sub Paste()
            For Each c As Control In view.Controls
                If c.Focused AndAlso TypeOf c Is TextBox Then CType(c, TextBox).Paste()
            Next
        End Sub

        Public Sub SelectAll()
            view.SelectRange(0, view.PageText.Length)
        End Sub

        ''' <summary>Asks where to save the page and writes it there as HTML.</summary>
        Public Sub SaveAs(ByVal docName As String, ByVal initialDir As String)
            Using dlg As New SaveFileDialog With {.FileName = docName & ".htm", .InitialDirectory = initialDir, .Filter = "HTML (*.htm;*.html)|*.htm;*.html|*.*|*.*"}
                ' Writes the current DOM, so highlights, rating stars and values typed into fields
                ' are saved as well.
                If dlg.ShowDialog() = DialogResult.OK Then IO.File.WriteAllText(dlg.FileName, doc.DocumentNode.OuterHtml, System.Text.Encoding.UTF8)
            End Using
        End Sub

        ''' <summary>Scrolls to the element with this id (or the a with this name).</summary>
        Public Sub JumpToAnchor(ByVal anchorId As Object)
            Dim id = CStr(anchorId)
            ' Ranges hold elements with an id or a name attribute, so both kinds of anchor scroll
            ' to the start of their shown text.
            If id IsNot Nothing AndAlso ranges.ContainsKey(id) Then view.ScrollToChar(ranges(id)(0))
        End Sub

        Public Sub ScrollPageDown()
            ' Short scrolls move half the view height. The long ones move a full height less 20
            ' pixels, so some lines stay in sight.
            view.ScrollBy(view.ClientSize.Height \ 2)
        End Sub
        Public Sub ScrollPageUp()
            view.ScrollBy(-view.ClientSize.Height \ 2)
        End Sub
        Public Sub ScrollPageDownLong()
            view.ScrollBy(view.ClientSize.Height - 20)
        End Sub
        Public Sub ScrollPageUpLong()
            view.ScrollBy(20 - view.ClientSize.Height)
        End Sub

        ''' <summary>Sets the page's base font size in points.</summary>
        Public Sub changeFontSize(ByVal size As Integer)
            view.BaseFontSize = size
        End Sub

        Public Sub SetStudyRating(ByVal rating As Integer)
            For i = 1 To 5
                For Each a In doc.DocumentNode.Descendants("a")
                    If a.GetAttributeValue("href", "").ToLower() = "cmd://studyflag" & i Then a.InnerHtml = If(i <= rating, "★", "☆")
                Next
            Next
            Render(True)
        End Sub

        ''' <summary>Highlights the selection; returns all highlights of the page (see the top).</summary>
        Public Function HighLightSelection(ByVal color As String) As String
            Dim s = view.SelectionStart, l = view.SelectionLength
            If l > 0 Then
                ' Counts occurrences of the selected text that start before the selection,
                ' stepping one character at a time so overlapping matches count. In "chat chat
                ' chat" with the third one selected at 10, matches at 0 and 5 give n=2.
                Dim text = view.SelectedText, n = 0, p = view.PageText.IndexOf(text, StringComparison.Ordinal)
                While p >= 0 AndAlso p < s
                    n += 1
                    p = view.PageText.IndexOf(text, p + 1, StringComparison.Ordinal)
                End While
                ' Mark must run before Render, because it relies on segs from the last render and
                ' Render rebuilds them.
                Mark(s, l, "hl", color)
                hls.Add(color & "|" & n & "|" & Uri.EscapeDataString(text))
                Render(True)
                ' Render replaced the view's page, so the selection is restored over the same
                ' characters.
                view.SelectRange(s, l)
            End If
            ' Also returns the current list when nothing is selected.
            Return String.Join(";", hls)
        End Function

        ''' <summary>Puts back the highlights HighLightSelection returned; Nothing clears them.</summary>
        Public Sub ShowHighLights(ByVal highlights As String)
            ' Removes only "hl" spans and keeps their children, so the text stays in place. Spans
            ' FindWordAndHighLight added ("hlf") remain.
            For Each sp In doc.DocumentNode.Descendants("span").Where(Function(x) x.GetAttributeValue("class", "") = "hl").ToList()
                sp.ParentNode.RemoveChild(sp, True)
            Next
            hls.Clear()
            ' Refreshes segs and sb for the DOM without highlights, without showing it yet.
            BuildRuns()
            For Each entry In If(highlights, "").Split(";"c)
                Dim f = entry.Split("|"c)
                If f.Length <> 3 Then Continue For
                Dim text = Uri.UnescapeDataString(f(2)), p = -1
                ' Runs n+1 searches to reach the occurrence with zero-based number n, stepping
                ' from p+1 so overlaps count as in HighLightSelection. For "Yellow|2|chat" on
                ' "chat chat chat", p ends at 10.
                For k = 0 To CInt(f(1))
                    p = sb.ToString().IndexOf(text, p + 1, StringComparison.Ordinal)
                    If p < 0 Then Exit For
                Next
                ' An entry whose text is empty, or no longer occurs that often, is dropped from
                ' hls too.
                If p < 0 OrElse text.Length = 0 Then Continue For
                Mark(p, text.Length, "hl", f(0))
                hls.Add(entry)
                ' Mark replaced text nodes that segs still refer to, so they are rebuilt before
                ' the next entry.
                BuildRuns()
            Next
            Render(True)
        End Sub

        ''' <summary>Highlights every occurrence of the word and scrolls to the first.</summary>
        Public Sub FindWordAndHighLight(ByVal word As String)
            If String.IsNullOrEmpty(word) Then Exit Sub
            BuildRuns()
            ' Matches ignore case and do not overlap, because each search resumes after the
            ' previous match.
            Dim first = sb.ToString().IndexOf(word, StringComparison.OrdinalIgnoreCase), p = first
            While p >= 0
                Mark(p, word.Length, "hlf", "Yellow")
                ' Marking changes the nodes but not the shown text, so p stays valid once segs is
                ' rebuilt.
                BuildRuns()
                p = sb.ToString().IndexOf(word, p + word.Length, StringComparison.OrdinalIgnoreCase)
            End While
            Render(True)
            If first >= 0 Then view.ScrollToChar(first)
        End Sub

        ' Wraps the shown characters [start, start+length) of each text node in a coloured span.
        Private Sub Mark(ByVal start As Integer, ByVal length As Integer, ByVal cls As String, ByVal color As String)
            For Each sg In segs.ToList()
                ' a and z are the overlap of the range with this segment, in the segment's shown
                ' positions. With Start 100, 20 shown characters, start 110 and length 30, they
                ' give a=10 and z=20; no overlap skips the node.
                Dim a = Math.Max(start, sg.Start) - sg.Start, z = Math.Min(start + length, sg.Start + sg.Map.Count) - sg.Start
                If z <= a Then Continue For
                ' Maps back to decoded positions, so whitespace collapsed inside the range goes
                ' into the span. d2 is one past the last mapped character.
                Dim d1 = sg.Map(a), d2 = sg.Map(z - 1) + 1
                Dim parent = sg.Node.ParentNode
                ' The node is replaced by up to three nodes: the text before the range, the span,
                ' and the text after it. Each is re-escaped with Enc.
                If d1 > 0 Then parent.InsertBefore(doc.CreateTextNode(Enc(sg.Decoded.Substring(0, d1))), sg.Node)
                Dim span = doc.CreateElement("span")
                span.SetAttributeValue("class", cls)
                span.SetAttributeValue("style", "background-color:" & color)
                span.AppendChild(doc.CreateTextNode(Enc(sg.Decoded.Substring(d1, d2 - d1))))
                parent.InsertBefore(span, sg.Node)
                If d2 < sg.Decoded.Length Then parent.InsertBefore(doc.CreateTextNode(Enc(sg.Decoded.Substring(d2))), sg.Node)
                ' Removed last, because the inserts are placed relative to it.
                parent.RemoveChild(sg.Node)
            Next
        End Sub

        Private Shared Function Enc(ByVal s As String) As String
            ' & is replaced first so the entities added by the later replacements are not escaped
            ' again.
            Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
        End Function

        Private Sub Render(ByVal keepScroll As Boolean)
            ' Edits keep the scroll position; only Show passes False.
            view.SetPage(BuildRuns(), keepScroll)
        End Sub

        ' Walks the DOM into the view's runs, the text segments and the id ranges.
        Private Function BuildRuns() As List(Of PageRun)
            ' All four are reset together because they share sb's offsets.
            runs = New List(Of PageRun)
            segs.Clear()
            ranges.Clear()
            sb.Clear()
            Walk(doc.DocumentNode, New PageRun, False)
            Return runs
        End Function

        Private Sub Break()
            ' Adds a newline unless the text already ends in one or is empty. A picture adds
            ' nothing to sb, so one that ends the runs always gets a break after it.
            If (sb.Length > 0 AndAlso sb(sb.Length - 1) <> vbLf) OrElse (runs.Count > 0 AndAlso runs(runs.Count - 1).Picture IsNot Nothing) Then Add(vbLf, New PageRun)
        End Sub

        Private Sub Add(ByVal text As String, ByVal st As PageRun)
            ' Copies the style so later changes to st in Walk do not alter runs already added.
            runs.Add(New PageRun With {.Text = text, .Href = st.Href, .Bold = st.Bold, .Italic = st.Italic, .Underline = st.Underline, .Scale = st.Scale, .ForeColor = st.ForeColor, .BackColor = st.BackColor})
            sb.Append(text)
        End Sub

        ''' <summary>
        ''' Tries HTML colour names and #hex first, then a bare hex number read as an ARGB value,
        ''' else Color.Empty.
        ''' </summary>
        Private Shared Function ToColor(ByVal s As String) As Color
            Try
                Return ColorTranslator.FromHtml(s.Trim())
            Catch
                Try
                    Return Color.FromArgb(Convert.ToInt32(s.Trim(), 16))
                Catch
                    Return Color.Empty
                End Try
            End Try
        End Function

        Private Sub Walk(ByVal n As HtmlNode, ByVal st As PageRun, ByVal pre As Boolean)
            If n.NodeType = HtmlNodeType.Text Then
                Dim sg As New Seg With {.Node = n, .Decoded = HtmlEntity.DeEntitize(CType(n, HtmlTextNode).Text), .Start = sb.Length}
                Dim shown As New System.Text.StringBuilder
                For i = 0 To sg.Decoded.Length - 1
                    Dim c = sg.Decoded(i)
                    ' Outside pre, whitespace other than a non-breaking space collapses. A run of
                    ' it becomes one space, and it is dropped after a space, after a newline or at
                    ' the page start.
                    If Not pre AndAlso Char.IsWhiteSpace(c) AndAlso c <> ChrW(160) Then
                        Dim prev = If(shown.Length > 0, shown(shown.Length - 1), If(sb.Length > 0, sb(sb.Length - 1), vbLf(0)))
                        If prev = " "c OrElse prev = vbLf(0) Then Continue For
                        c = " "c
                    End If
                    ' A non-breaking space shows as a plain space but is never collapsed.
                    If c = ChrW(160) Then c = " "c
                    shown.Append(c)
                    sg.Map.Add(i)
                Next
                ' A node that shows nothing gets no segment, so Mark never splits it.
                If shown.Length = 0 Then Exit Sub
                segs.Add(sg)
                Add(shown.ToString(), st)
                Exit Sub
            End If
            ' Comments and other node kinds show nothing.
            If n.NodeType <> HtmlNodeType.Element AndAlso n.NodeType <> HtmlNodeType.Document Then Exit Sub
            Dim name = n.Name.ToLower()
            Dim style = n.GetAttributeValue("style", "").ToLower().Replace(" ", "")
            ' The style is lowercased and stripped of spaces, so "display: none" matches. A hidden
            ' element adds no text and no range.
            If style.Contains("display:none") Then Exit Sub
            ' Gives the children their own copy, so style changes here do not leak to siblings.
            st = New PageRun With {.Href = st.Href, .Bold = st.Bold, .Italic = st.Italic, .Underline = st.Underline, .Scale = st.Scale, .ForeColor = st.ForeColor, .BackColor = st.BackColor}
            Dim block = False
            Select Case name
                Case "script", "style", "head", "title", "noscript", "option" : Exit Sub
                Case "br" : Add(vbLf, st) : Exit Sub
                Case "input", "textarea", "select" : AddField(n) : Exit Sub
                Case "img" : AddPicture(Resolve(n.GetAttributeValue("src", "")), st.Href) : Exit Sub
                Case "b", "strong", "th" : st.Bold = True
                Case "i", "em", "cite" : st.Italic = True
                Case "u" : st.Underline = True
                Case "small" : st.Scale *= 0.85F
                ' h1 to h4 scale by 1.6, 1.4, 1.2 and 1.0, chosen by the digit; for example, h2
                ' uses index 1, giving 1.4.
                Case "h1", "h2", "h3", "h4" : st.Bold = True : st.Scale *= {1.6F, 1.4F, 1.2F, 1.0F}(Val(name.Substring(1)) - 1) : block = True
                ' An a without href keeps any link inherited from an enclosing element.
                Case "a" : If n.Attributes.Contains("href") Then st.Href = Resolve(n.GetAttributeValue("href", ""))
                Case "font" : If n.Attributes.Contains("color") Then st.ForeColor = ToColor(n.GetAttributeValue("color", ""))
                Case "p", "div", "ul", "ol", "li", "table", "tr", "dl", "dt", "dd", "blockquote", "pre", "hr", "center", "h5", "h6", "form", "body"
                    block = True
                ' Table cells are separated by a space unless the text is at a line start.
                Case "td" : If sb.Length > 0 AndAlso sb(sb.Length - 1) <> vbLf Then Add(" ", st)
            End Select
            ' Inline declarations are applied after the tag's defaults, so they override them. A
            ' declaration with more than one colon is skipped.
            For Each decl In style.Split(";"c)
                Dim kv = decl.Split(":"c)
                If kv.Length <> 2 Then Continue For
                Select Case kv(0)
                    Case "color" : st.ForeColor = ToColor(kv(1))
                    ' Applied only when the value parses to a colour.
                    Case "background-color", "background" : If ToColor(kv(1)) <> Color.Empty Then st.BackColor = ToColor(kv(1))
                    Case "font-weight" : st.Bold = kv(1) = "bold" OrElse Val(kv(1)) >= 600
                    Case "font-style" : st.Italic = kv(1) = "italic"
                    Case "font-size"
                        ' em and % multiply the inherited scale, while pt and px set it outright.
                        ' For example, 150% gives ×1.5, and 12pt and 16px both give 1.2.
                        If kv(1).EndsWith("em") Then st.Scale *= CSng(Val(kv(1)))
                        If kv(1).EndsWith("%") Then st.Scale *= CSng(Val(kv(1)) / 100)
                        If kv(1).EndsWith("pt") Then st.Scale = CSng(Val(kv(1)) / 10)
                        If kv(1).EndsWith("px") Then st.Scale = CSng(Val(kv(1)) * 0.075)
                End Select
            Next
            If block Then Break()
            ' id comes first; name is the fallback, so <a name> anchors also get ranges.
            Dim id = n.GetAttributeValue("id", n.GetAttributeValue("name", ""))
            Dim startAt = sb.Length
            For Each c In n.ChildNodes
                Walk(c, st, pre OrElse name = "pre")
            Next
            ' The range starts after the leading break and covers all nested text, with end
            ' exclusive.
            If id <> "" Then ranges(id) = {startAt, sb.Length}
            If block Then Break()
        End Sub

        ' A link's target as the browser reports it: absolute, against the fetched page's address.
        Private Function Resolve(ByVal href As String) As String
            Dim u As Uri = Nothing
            ' Only pages loaded by Navigate have a base, so LoadHtml pages keep relative links as
            ' written. Anything containing "://" is left as is.
            If baseUrl IsNot Nothing AndAlso Not href.Contains("://") AndAlso Uri.TryCreate(New Uri(baseUrl), href, u) Then Return u.ToString()
            Return href
        End Function

        ' An img element's picture at its size: a file address (its query ignored) is read from the
        ' disk, an http one fetched from the web, once a page; one that cannot be had is left out.
        Private Sub AddPicture(ByVal src As String, ByVal href As String)
            If Not pictures.ContainsKey(src) Then
                ' Set before trying, so a failed source stays cached as Nothing.
                pictures(src) = Nothing
                Try
                    If src.StartsWith("file://", StringComparison.OrdinalIgnoreCase) Then
                        pictures(src) = New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes(Uri.UnescapeDataString(src.Substring(7).Split("?"c)(0)))))
                    ElseIf src.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
                        Using wc As New System.Net.WebClient
                            pictures(src) = New Bitmap(New IO.MemoryStream(wc.DownloadData(src)))
                        End Using
                    End If
                Catch ex As Exception
                End Try
            End If
            ' A picture run has no text, so shown-text offsets ignore pictures.
            If pictures(src) IsNot Nothing Then runs.Add(New PageRun With {.Picture = pictures(src), .Href = href})
        End Sub

        ' A form field is shown as a real control; what the user enters goes into the DOM.
        Private Sub AddField(ByVal n As HtmlNode)
            ' An input with no type counts as text.
            Dim name = n.Name.ToLower(), type = n.GetAttributeValue("type", "text").ToLower()
            Dim c As Control
            If name = "select" Then
                Dim cb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 150}
                Dim opts = n.Descendants("option").ToList()
                For Each o In opts
                    cb.Items.Add(HtmlEntity.DeEntitize(o.InnerText).Trim())
                Next
                If SelectedIndex(n) < opts.Count Then cb.SelectedIndex = SelectedIndex(n)
                AddHandler cb.SelectedIndexChanged, Sub()
                                                        For i = 0 To opts.Count - 1
                                                            ' Marks exactly the chosen option selected, so
                                                            ' GetElementValue and SaveAs see the user's choice.
                                                            If i = cb.SelectedIndex Then opts(i).SetAttributeValue("selected", "selected") Else opts(i).Attributes.Remove("selected")
                                                        Next
                                                    End Sub
                c = cb
            ElseIf name = "textarea" Then
                Dim tb As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Width = 420, .Height = 90, .Text = HtmlEntity.DeEntitize(n.InnerText)}
                ' Stores the typed text escaped; GetElementValue de-entitizes it back.
                AddHandler tb.TextChanged, Sub() n.InnerHtml = Enc(tb.Text)
                c = tb
            ElseIf type = "text" OrElse type = "search" Then
                Dim tb As New TextBox With {.Width = 200, .Text = HtmlEntity.DeEntitize(n.GetAttributeValue("value", ""))}
                ' The value attribute is kept escaped, and GetElementValue decodes it.
                AddHandler tb.TextChanged, Sub() n.SetAttributeValue("value", Enc(tb.Text))
                c = tb
            ElseIf type = "button" OrElse type = "submit" Then
                ' Buttons are shown disabled, and no click handler is attached.
                c = New Button With {.Text = HtmlEntity.DeEntitize(n.GetAttributeValue("value", "")), .AutoSize = True, .Enabled = False}
            Else
                ' Other input types, such as checkbox or hidden, show nothing.
                Exit Sub
            End If
            ' Key presses in a field reach this control's OnKeyDown, as the view's own keys do.
            AddHandler c.KeyDown, Sub(s, e) OnKeyDown(e)
            ' A field run carries no text, so sb and the offsets are unaffected.
            runs.Add(New PageRun With {.Field = c})
        End Sub

        Private Sub view_LinkClicked(ByVal href As String) Handles view.LinkClicked
            Dim e As New BeforeNavigateEventArgs(href)
            RaiseEvent BeforeNavigate(Me, e)
            If e.Cancel Then Exit Sub
            ' "#id" scrolls within the page. Only http, https and file links are fetched; other
            ' schemes are only reported through BeforeNavigate.
            If href.StartsWith("#") Then
                JumpToAnchor(href.Substring(1))
            ElseIf href.StartsWith("http:", StringComparison.OrdinalIgnoreCase) OrElse href.StartsWith("https:", StringComparison.OrdinalIgnoreCase) OrElse href.StartsWith("file:", StringComparison.OrdinalIgnoreCase) Then
                Navigate(href)
            End If
        End Sub

        Private Sub view_WordDoubleClicked(ByVal word As String) Handles view.WordDoubleClicked
            RaiseEvent OnDbClickNav(word)
        End Sub

        Private Sub view_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles view.KeyDown
            OnKeyDown(e)
        End Sub

        Protected Overrides Sub OnContextMenuStripChanged(ByVal e As EventArgs)
            MyBase.OnContextMenuStripChanged(e)
            ' The view fills the control, so the menu has to be set on the view to appear.
            view.ContextMenuStrip = ContextMenuStrip
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            MyBase.OnGotFocus(e)
            ' Passes focus on so keys and selection work in the view.
            view.Focus()
        End Sub
    End Class
End Namespace
