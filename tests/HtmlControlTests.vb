Imports Xunit
Imports Browser
Imports Peldatia.Html

Public Class HtmlControlTests
    ''' <summary>
    ''' CreateControl creates the handle and child controls, so the PageView exists at Controls(0)
    ''' before any page is loaded.
    ''' </summary>
    Private Shared Function NewView() As HtmlControl
        Dim h As New HtmlControl With {.Size = New Size(400, 300)}
        h.CreateControl()
        Return h
    End Function

    Private Shared Function Engine(ByVal h As HtmlControl) As PageView
        ' The first child of HtmlControl is the PageView that lays out and draws the page; the
        ' tests read its members directly.
        Return CType(h.Controls(0), PageView)
    End Function

    ' A mouse click on the engine's view at a point of the page.
    Private Shared Sub Click(ByVal h As HtmlControl, ByVal x As Integer, ByVal y As Integer)
        ' OnMouseDown and OnMouseUp are protected, so they are invoked through reflection, in the
        ' order a real click delivers them.
        For Each m In {"OnMouseDown", "OnMouseUp"}
            GetType(PageView).GetMethod(m, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Engine(h), {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
        Next
    End Sub

    <Fact> Public Sub LoadedPageShowsItsText()
        Dim h = NewView(), ready = 0
        ' ready counts ReadyStateComplete, which must be raised once for the single LoadHtml.
        AddHandler h.ReadyStateComplete, Sub() ready += 1
        h.LoadHtml("<html><head><title>t</title><script>var a;</script></head><body><h1>Chat</h1><p>le  chat &amp;<br>la souris</p></body></html>")
        h.SelectAll()
        ' The title and script are not shown, two spaces collapse to one, "&amp;" is decoded, and
        ' each block and each <br> ends in a line feed.
        Assert.Equal("Chat" & vbLf & "le chat &" & vbLf & "la souris" & vbLf, h.SelectedText)
        Assert.Equal(1, ready)
    End Sub

    <Fact> Public Sub LinkClickRaisesBeforeNavigateAndCancelledGoesNowhere()
        ' cancel starts True, so the first click is refused. It is then set False so that the same
        ' link navigates.
        Dim h = NewView(), target As String = Nothing, cancel = True
        Dim file = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "<p>autre page</p>")
        AddHandler h.BeforeNavigate, Sub(s, e)
                                         target = e.Target
                                         e.Cancel = cancel
                                     End Sub
        h.LoadHtml("<a href=""" & New Uri(file).AbsoluteUri & """>lien</a> fin")
        ' Point 12,12 falls on the link text at the top left of the page.
        Click(h, 12, 12)
        Assert.Equal(New Uri(file).AbsoluteUri, target)
        h.SelectAll()
        ' After the cancelled click the old page is still shown.
        Assert.Equal("lien fin", h.SelectedText)
        cancel = False
        Click(h, 12, 12)
        h.SelectAll()
        ' The allowed navigation replaces the page with the file's content.
        Assert.Equal("autre page" & vbLf, h.SelectedText)
    End Sub

    <Fact> Public Sub SetInnerHTMLChangesWhatIsShown()
        Dim h = NewView()
        h.LoadHtml("<div id=""res"">ancien</div><p>reste</p>")
        ' Only the element with the id is replaced and the paragraph after it stays; GetInnerText
        ' returns the new content without its tags.
        h.SetInnerHTML("res", "<b>nouveau</b> texte")
        h.SelectAll()
        Assert.Equal("nouveau texte" & vbLf & "reste" & vbLf, h.SelectedText)
        Assert.Equal("nouveau texte", h.GetInnerText("res"))
    End Sub

    <Fact> Public Sub GetElementValueReadsFieldsAndSelectIndex()
        Dim h = NewView()
        h.LoadHtml("<textarea id=""t"">a &amp; b</textarea><select id=""s""><option value=""fr"">Français</option><option value=""zh"" selected>中文</option></select>")
        ' The textarea's value is decoded. For a select, the value is the chosen option's value,
        ' and "selectedIndex" is read as a string.
        Assert.Equal("a & b", h.GetElementValue("t"))
        Assert.Equal("zh", h.GetElementValue("s"))
        Assert.Equal("1", h.GetElementValue("s", "selectedIndex"))
        ' What the user types and picks in the page's fields is what is read.
        Engine(h).Controls.OfType(Of TextBox).First().Text = "bonjour <toi>"
        Engine(h).Controls.OfType(Of ComboBox).First().SelectedIndex = 0
        Assert.Equal("bonjour <toi>", h.GetElementValue("t"))
        Assert.Equal("0", h.GetElementValue("s", "selectedIndex"))
        Assert.Equal("fr", h.GetElementValue("s"))
    End Sub

    <Fact> Public Sub HighlightIsThereAgainOnReload()
        Dim page = "<p>le chat noir</p><p>le <i>chat</i> blanc</p>"
        Dim h = NewView()
        h.LoadHtml(page)
        ' LastIndexOf finds the second "chat", which is inside <i>. Starting three characters
        ' earlier takes in "le ", so the seven selected characters span a plain run and an italic
        ' run.
        Dim at = Engine(h).PageText.LastIndexOf("chat")
        Engine(h).SelectRange(at - 3, 7)
        ' HighLightSelection returns the highlight in saved form. Reloading the page drops the
        ' colour, and ShowHighLights must put it back at the same place.
        Dim saved = h.HighLightSelection("Yellow")
        h.LoadHtml(page)
        Assert.Empty(Engine(h).Runs.Where(Function(r) r.BackColor = Color.Yellow))
        h.ShowHighLights(saved)
        Dim lit = Engine(h).Runs.Where(Function(r) r.BackColor = Color.Yellow).ToList()
        Assert.Equal("le chat", String.Concat(lit.Select(Function(r) r.Text)))
        ' The yellow runs, joined, must read "le chat" and must start where the selection started.
        Assert.Equal(at - 3, lit(0).Start)
    End Sub

    <Fact> Public Sub NewPageStartsWithNothingSelected()
        Dim h = NewView()
        h.LoadHtml("<p>maison demeure</p>")
        ' Start 7 skips "maison ", so the seven characters selected are "demeure".
        Engine(h).SelectRange(7, 7)
        h.HighLightSelection("Yellow")
        Assert.Equal("demeure", h.SelectedText)
        h.LoadHtml("<p>livre ouvrage</p>")
        ' Loading a new page must clear the old selection.
        Assert.Equal("", h.SelectedText)
    End Sub

    <Fact> Public Sub DoubleClickedWordRaisesOnDbClickNav()
        Dim h = NewView(), word As String = Nothing
        AddHandler h.OnDbClickNav, Sub(w) word = w
        h.LoadHtml("<p>maison bleue</p>")
        ' A double click (click count 2) at 12,12 falls on the first word of the page.
        GetType(PageView).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Engine(h), {New MouseEventArgs(MouseButtons.Left, 2, 12, 12, 0)})
        Assert.Equal("maison", word)
    End Sub

    <Fact> Public Sub PictureFromTheWebIsShownAtItsSize()
        Dim h = NewView()
        ' The picture must be shown at the image's size of 120 by 90, from a picture run of its
        ' own.
        h.LoadHtml("<p>avant <img src=""http://api.wordimages.example/api/v2/dicts/image/file?id=1&amp;word=livre""> après</p>")
        Dim pic = Engine(h).Runs.Single(Function(r) r.Picture IsNot Nothing).Picture
        Assert.Equal(New Size(120, 90), pic.Size)
    End Sub

    <Fact> Public Sub JumpToAnchorScrollsToTheSection()
        Dim h = NewView()
        ' Eighty lines push the div far below the 300-pixel view. AutoScrollPosition.Y is negative
        ' when the view is scrolled, so a value under -500 means it moved down to the section.
        h.LoadHtml("<p>" & String.Join("<br>", Enumerable.Repeat("ligne", 80)) & "</p><div id=""FC"">section</div>")
        h.JumpToAnchor("FC")
        Assert.True(Engine(h).AutoScrollPosition.Y < -500)
    End Sub
End Class
