Imports System.IO
Imports System.Threading
Imports Peldatia
Imports Peldatia.FrDataBase
Imports Xunit

' The online jobs, against the web stand-in (stubs/WebServer) that build-and-test.sh starts.
Public Class WebTests
    ' The shipped libraries, in their first-start order.
    Private Shared Function Libs() As DicLibsWindows
        ' Files are found in the output folder next to the assembly; deleting libcfg.xml from the
        ' user data folder makes the libraries load in the order of a first start.
        Dim outDir = Path.GetDirectoryName(New Uri(GetType(DataOutput).Assembly.CodeBase).LocalPath)
        FrDBConstants.ApplicationPath = outDir
        File.Delete(FrDBConstants.myUserAppDataPath & "\libcfg.xml")
        Dim dl As New DicLibsWindows(Path.Combine(outDir, "Peldatia.exe"), True)
        dl.LoadLibs()
        Return dl
    End Function

    <Fact> Public Sub OnlineSectionArrivesAndLandsInItsPlaceholder()
        Dim dl = Libs()
        Dim got As OnlineDicData = Nothing, done As New ManualResetEvent(False), idx As DBIndex = Nothing
        ' The online part arrives later through OnLibGotExplainAsync, apart from the page
        ' GetHTMLExplain returns at once.
        AddHandler dl.OnLibGotExplainAsync, Sub(d)
                                                got = d
                                                done.Set()
                                            End Sub
        ' GetDicIdx fills idx by reference and returns whether the word was found.
        Assert.True(dl.GetDicIdx("maison", False, idx, False))
        Dim page = dl.GetHTMLExplain(idx, New ManualResetEvent(False))
        Assert.True(done.WaitOne(10000))
        Assert.Equal(20001, got.LibID)
        ' As FormMain.HtmlViewer_UpdateAsyncExp puts it into the shown page.
        Dim h As New Html.HtmlControl()
        h.LoadHtml(page)
        ' The returned page holds an element whose id is the section's Uuid; setting its inner
        ' HTML is how the late section lands in its place.
        h.SetInnerHTML(got.Uuid, got.Explain)
        Assert.Contains("房子，住宅", h.GetInnerText(got.Uuid))
    End Sub

    <Fact> Public Sub WikipediaTitlesArriveForAWord()
        Dim w As New WikiFetch(), got As List(Of String) = Nothing, done As New ManualResetEvent(False)
        AddHandler w.OnLibGotDicListAsync, Sub(l)
                                               got = l
                                               done.Set()
                                           End Sub
        ' The lookup works on a word prefix: "bonj" gives the titles beginning with it.
        w.LibGetDicListAsync("bonj")
        Assert.True(done.WaitOne(10000))
        Assert.Equal({"Bonjour", "Bonjour (film)"}, got)
    End Sub

    <Fact> Public Sub TranslationComesBackThroughEachForm()
        Dim t As New Translation(), got As New List(Of OnlineDicData), done As New AutoResetEvent(False)
        AddHandler t.OnGotExplainAsync, Sub(d)
                                            got.Add(d)
                                            done.Set()
                                        End Sub
        ' Three call forms are used: OnlineDicData with automatic language detection, a plain
        ' string with a fixed direction, and explicit source and target codes. The AutoResetEvent
        ' is set once per result, so each wait matches one call.
        t.StartTranslate(New OnlineDicData(-999, "文章翻译", "le chat", False), Translation.TranslateLanguages.Auto)
        Assert.True(done.WaitOne(10000))
        t.StartTranslate("你好", Translation.TranslateLanguages.ZhToFr)
        Assert.True(done.WaitOne(10000))
        t.StartTranslate("the cat", "en", "zh")
        Assert.True(done.WaitOne(10000))
        Assert.All(got, Sub(d) Assert.True(d.HasExplain))
        ' Results are checked in call order, each showing its detected or given direction before
        ' the text.
        Assert.Equal({"[fr→zh] le chat", "[zh→fr] 你好", "[en→zh] the cat"}, got.Select(Function(d) d.Explain))
    End Sub

    <Fact> Public Sub RssFeedIsReadIntoItemsAndHtml()
        Dim feed = New RssReader().Retrieve("http://www.dictionary-site.example/rss/news.xml")
        Assert.Equal(3, feed.Items.Count)
        Assert.Equal("http://fr.wikipedia.org/wiki/Paris", feed.Items(1).Link)
        ' CreateHtml fills <!--Title--> and <!--Items--> in the template and puts the prefix
        ' before the items, each item being a div of class rssitem that links to its page.
        Dim html = RssReader.CreateHtml(feed, "<h1><!--Title--></h1><!--Items-->", "<p>pre</p>", "")
        Assert.StartsWith("<h1>Actualités</h1><p>pre</p><div class=""rssitem""><a href=", html)
        Assert.Contains("<a href=""http://fr.wikipedia.org/wiki/Paris"">Paris en fête</a>", html)
    End Sub

    <Fact> Public Sub ReportIsSentAndStored()
        Dim text = "mot faux " & Guid.NewGuid().ToString()
        Assert.True(SystemCtrl.SendWebReport(text, "wordfix"))
        ' The report page lists stored reports as their kind, a line feed, then the text; the GUID
        ' singles out this run's report.
        Assert.Contains("wordfix" & vbLf & text, SystemCtrl.DownloadWebDataString(SystemCtrl.WebSiteRoot & "report.aspx"))
    End Sub

    <Fact> Public Sub ExtraDictionaryListIsParsedByTheLibraryManager()
        Dim f As New Form(), page As New optDicLibs(New Configuration(), Libs(), f)
        f.Controls.Add(page)
        f.Show()
        ' The private list onlineOrder fills in the background once the page is shown; the loop
        ' pumps messages for up to ten seconds until two entries are there.
        Dim online = CType(GetType(optDicLibs).GetField("onlineOrder", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(page), List(Of DicInfo))
        Dim until = Now.AddSeconds(10)
        While online.Count < 2 AndAlso Now < until
            Application.DoEvents()
        End While
        f.Close()
        ' The installed online library (version 2) is offered as an upgrade and comes first (product 1).
        Assert.Equal({"Dictionnaire en ligne", "Expressions"}, online.Select(Function(d) d.DicName))
        Assert.Equal({"词库升级", "扩展词库"}, online.Select(Function(d) d.DicCategory))
        Assert.Equal(3001, online(1).LibID)
    End Sub

    <Fact> Public Sub LicenceServerRefusesACode()
        ' The licence server answers REFUSED for this code, and GetREGKeyOnline then returns
        ' Nothing.
        Assert.Equal("REFUSED", SystemCtrl.DownloadWebDataString(SystemCtrl.LicenceServer & "?code=0123456789"))
        Assert.Null(SystemCtrl.GetREGKeyOnline("0123456789", False))
    End Sub
End Class
