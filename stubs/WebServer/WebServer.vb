' Stand-in for the web services the programs call, which cannot be reached here: Wikipedia
' (opensearch and article pages), the startup feed, word images, the online dictionaries of the
' shipped online library, translation, update check and download, list sync, error and word-fix
' reports, the extra-dictionary list, an RSS feed and the licence server.
' start.sh points the host names the code uses at 127.0.0.1 and runs this server on port 80.
' It works on its own small data set in site/ (copied to webstub/ beside the exe) and keeps what
' it is sent (reports, synced lists, image weights) under webstate/ beside the exe.
' Translation has no engine here: it answers with a marked echo of the text.
' The licence server always refuses.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Public Module Server
    Public ReadOnly Hosts As String() = {"fr.wikipedia.org", "fr.m.wikipedia.org", "services.startupfeed.example",
        "api.wordimages.example", "www.dictionary-site.example", "www.dictionary.example", "www.dictionary-vendor.example"}
    Private SiteDir, StateDir As String
    Private ReadOnly Lock As New Object

    Sub Main(args As String())
        Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
        SiteDir = Path.Combine(baseDir, "webstub")
        StateDir = If(args.Length > 0, args(0), Path.Combine(baseDir, "webstate"))
        Directory.CreateDirectory(StateDir)
        Dim l As New HttpListener()
        ' Each host name resolves to 127.0.0.1 (/etc/hosts), so every prefix binds 127.0.0.1:80.
        For Each h In Hosts
            l.Prefixes.Add("http://" & h & ":80/")
        Next
        l.Prefixes.Add("http://127.0.0.1:80/")
        l.Start()
        Console.WriteLine("web stand-in listening on 127.0.0.1:80")
        Do
            Threading.ThreadPool.QueueUserWorkItem(AddressOf Handle, l.GetContext())
        Loop
    End Sub

    Private Sub Handle(o As Object)
        Dim ctx = DirectCast(o, HttpListenerContext)
        Dim res = ctx.Response
        Try
            Dim req = ctx.Request
            Dim q = Query(req.Url.Query, Encoding.UTF8)
            If req.HttpMethod = "POST" Then
                Using r As New StreamReader(req.InputStream, Encoding.UTF8)
                    q.Add(HttpUtility.ParseQueryString(r.ReadToEnd(), Encoding.UTF8))
                End Using
            End If
            Dim p = req.Url.AbsolutePath.ToLowerInvariant()
            Select Case req.Url.Host.ToLowerInvariant()
                Case "fr.wikipedia.org", "fr.m.wikipedia.org"
                    Wiki(res, p, req.Url, q)
                Case "services.startupfeed.example"
                    Send(res, StartupFeed(), "text/plain")
                Case "api.wordimages.example"
                    Images(res, p, q)
                Case "www.dictionary-vendor.example"
                    ' The licence server: every code is refused.
                    If p = "/reg/getkey.aspx" Then Send(res, "REFUSED", "text/plain") Else NotFound(res)
                Case Else
                    Site(res, p, req.Url, q)
            End Select
        Catch ex As Exception
            Try
                res.StatusCode = 500
                Send(res, ex.Message, "text/plain")
            Catch
            End Try
        End Try
    End Sub

    Private Function Query(qs As String, enc As Encoding) As NameValueCollection
        Return HttpUtility.ParseQueryString(If(qs.StartsWith("?"), qs.Substring(1), qs), enc)
    End Function

    Private Sub Send(res As HttpListenerResponse, s As String, type As String, Optional enc As Encoding = Nothing)
        enc = If(enc, Encoding.UTF8)
        Send(res, enc.GetBytes(s), type & "; charset=" & enc.WebName)
    End Sub

    Private Sub Send(res As HttpListenerResponse, b As Byte(), type As String)
        res.ContentType = type
        res.ContentLength64 = b.Length
        res.OutputStream.Write(b, 0, b.Length)
        res.Close()
    End Sub

    Private Sub NotFound(res As HttpListenerResponse)
        res.StatusCode = 404
        Send(res, "<html><body>404</body></html>", "text/html")
    End Sub

    Private Function SiteText(name As String) As String
        Return File.ReadAllText(Path.Combine(SiteDir, name), Encoding.UTF8)
    End Function

    ' Lines of "key<TAB>value" from a site file.
    Private Function Table(name As String) As List(Of String())
        Return SiteText(name).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Where(Function(x) x.Contains(vbTab)).Select(Function(x) x.TrimEnd(ChrW(13)).Split({vbTab}, 2, StringSplitOptions.None)).ToList()
    End Function

    Private Function Page(title As String, body As String) As String
        Return "<html><head><meta charset=""utf-8""><title>" & HttpUtility.HtmlEncode(title) & "</title></head><body><h1>" &
            HttpUtility.HtmlEncode(title) & "</h1>" & body & "</body></html>"
    End Function

    Private Function Js(s As String) As String
        Dim sb As New StringBuilder("""")
        For Each c In s
            Select Case c
                Case """"c, "\"c : sb.Append("\"c).Append(c)
                Case Is < " "c : sb.AppendFormat("\u{0:x4}", AscW(c))
                Case Else : sb.Append(c)
            End Select
        Next
        Return sb.Append("""").ToString()
    End Function

#Region "Wikipedia"
    ' site/wiki.txt: one article a line, "Title<TAB>HTML body".
    Private Sub Wiki(res As HttpListenerResponse, p As String, url As Uri, q As NameValueCollection)
        Dim arts = Table("wiki.txt")
        Dim link = Function(t As String) "http://" & url.Host & "/wiki/" & Uri.EscapeDataString(t.Replace(" ", "_"))
        If p = "/w/api.php" AndAlso q("action") = "opensearch" Then
            ' Prefix search over the titles, case-insensitive, as opensearch does.
            Dim s = If(q("search"), "")
            Dim hits = arts.Where(Function(a) a(0).StartsWith(s, StringComparison.CurrentCultureIgnoreCase)).Take(10).ToList()
            Send(res, "[" & Js(s) & ",[" & String.Join(",", hits.Select(Function(a) Js(a(0)))) & "],[" &
                String.Join(",", hits.Select(Function(a) Js(""))) & "],[" & String.Join(",", hits.Select(Function(a) Js(link(a(0))))) & "]]", "application/json")
            Return
        End If
        Dim title As String = Nothing
        If p.StartsWith("/wiki/") Then title = Uri.UnescapeDataString(url.AbsolutePath.Substring(6)).Replace("_", " ")
        If p = "/wiki" Then title = q("search")
        If title Is Nothing Then
            Send(res, Page("Wikipédia", "<ul>" & String.Concat(arts.Select(Function(a) "<li><a href=""" & link(a(0)) & """>" & a(0) & "</a></li>")) & "</ul>"), "text/html")
            Return
        End If
        Dim art = arts.FirstOrDefault(Function(a) String.Compare(a(0), title, True) = 0)
        If art IsNot Nothing Then
            Send(res, Page(art(0), art(1)), "text/html")
        ElseIf p = "/wiki" Then
            Dim hits = arts.Where(Function(a) a(0).IndexOf(title, StringComparison.CurrentCultureIgnoreCase) >= 0 OrElse a(1).IndexOf(title, StringComparison.CurrentCultureIgnoreCase) >= 0)
            Send(res, Page("Recherche : " & title, "<ul>" & String.Concat(hits.Select(Function(a) "<li><a href=""" & link(a(0)) & """>" & a(0) & "</a></li>")) & "</ul>"), "text/html")
        Else
            NotFound(res)
        End If
    End Sub
#End Region

#Region "Startup feed"
    ' News, downloads and the proverb of the day, each UTF-8 then base64, joined by "¿".
    Private Function StartupFeed() As String
        Dim provs = SiteText("proverbs.txt").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim parts = {SiteText("news.html"), SiteText("download.html"), provs(Now.DayOfYear Mod provs.Length).Trim()}
        Return String.Join("¿", parts.Select(Function(s) Convert.ToBase64String(Encoding.UTF8.GetBytes(s))))
    End Function
#End Region

#Region "Word images"
    ' Three generated pictures a word, listed by weight; updateweight raises one picture's weight.
    Private Sub Images(res As HttpListenerResponse, p As String, q As NameValueCollection)
        Dim word = If(q("word"), "")
        Dim wfile = Path.Combine(StateDir, "imageweights.txt")
        Select Case p
            Case "/api/v2/dicts/image/list"
                Dim w = ReadWeights(wfile)
                Dim ids = Enumerable.Range(1, 3).Select(Function(i) ImageId(word, i)).OrderByDescending(Function(id) Weight(w, word, id)).ToList()
                Send(res, "[" & String.Join(",", ids.Select(Function(id) "{""id"":" & Js(id) & ",""url"":" &
                    Js("http://api.wordimages.example/api/v2/dicts/image/file?id=" & id & "&word=" & HttpUtility.UrlEncode(word)) &
                    ",""weight"":" & Weight(w, word, id) & "}")) & "]", "application/json")
            Case "/api/v2/dicts/image/file"
                Send(res, Picture(word, If(q("id"), "")), "image/png")
            Case "/api/v2/dicts/image/updateweight"
                SyncLock Lock
                    Dim w = ReadWeights(wfile)
                    Dim key = word & vbTab & q("id")
                    w(key) = Weight(w, word, q("id")) + 1
                    File.WriteAllLines(wfile, w.Select(Function(kv) kv.Key & vbTab & kv.Value))
                    Send(res, "{""ok"":true,""weight"":" & w(key) & "}", "application/json")
                End SyncLock
            Case Else
                NotFound(res)
        End Select
    End Sub

    Private Function ImageId(word As String, i As Integer) As String
        Return ((CLng(word.Aggregate(0, Function(h, c) (h * 31 + AscW(c)) And &HFFFFF)) * 10) + i).ToString()
    End Function

    Private Function ReadWeights(f As String) As Dictionary(Of String, Integer)
        Dim d As New Dictionary(Of String, Integer)
        If File.Exists(f) Then
            For Each l In File.ReadAllLines(f)
                Dim a = l.Split(vbTab)
                If a.Length = 3 Then d(a(0) & vbTab & a(1)) = CInt(a(2))
            Next
        End If
        Return d
    End Function

    Private Function Weight(d As Dictionary(Of String, Integer), word As String, id As String) As Integer
        Dim v As Integer
        d.TryGetValue(word & vbTab & id, v)
        Return v
    End Function

    ' A small picture: a colour taken from the id, with the word written on it.
    Private Function Picture(word As String, id As String) As Byte()
        Dim n = Math.Abs(id.GetHashCode())
        Using bmp As New Drawing.Bitmap(120, 90), g = Drawing.Graphics.FromImage(bmp), ms As New MemoryStream()
            g.Clear(Drawing.Color.FromArgb(128 + n Mod 128, 128 + (n \ 128) Mod 128, 128 + (n \ 16384) Mod 128))
            g.DrawString(word, Drawing.SystemFonts.DefaultFont, Drawing.Brushes.Black, 6, 36)
            bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function
#End Region

#Region "The product's own site"
    Private Sub Site(res As HttpListenerResponse, p As String, url As Uri, q As NameValueCollection)
        Select Case p
            Case "/online/exp.aspx"
                ' An online dictionary: its own word list (site/dict.txt), answered in the encoding
                ' the library's header names (enc) and read back in it.
                Dim enc = Encoding.GetEncoding(If(q("enc"), "utf-8"))
                Dim word = Query(url.Query, enc)("word")
                Dim hit = Table("dict.txt").FirstOrDefault(Function(a) String.Compare(a(0), word, True) = 0)
                Dim body = If(hit Is Nothing, "<p class=""noresult"">未找到该词</p>", "<div id=""olexp"">" & hit(1) & "</div>")
                Send(res, "<html><head><meta charset=""" & enc.WebName & """></head><body><h2>" & HttpUtility.HtmlEncode(word) & "</h2>" & body & "</body></html>", "text/html", enc)
            Case "/trans.aspx"
                ' No translation engine here: the text comes back marked with the language pair.
                Send(res, "[" & q("from") & "→" & q("to") & "] " & q("text"), "text/plain")
            Case "/update/info.aspx"
                Send(res, SiteText("update.txt"), "text/plain")
            Case "/update/setup.exe"
                ' The installer stand-in (stubs/Setup), built into webstub/.
                Send(res, File.ReadAllBytes(Path.Combine(SiteDir, "setup.exe")), "application/octet-stream")
            Case "/extdic.aspx"
                Send(res, SiteText("extdic.xml"), "text/xml")
            Case "/rss/news.xml"
                Send(res, Rss(), "application/rss+xml")
            Case "/report.aspx"
                Report(res, q)
            Case "/newaccount.aspx", "/sync/login.aspx", "/sync/upload.aspx", "/sync/download.aspx"
                Sync(res, p, q)
            Case Else
                NotFound(res)
        End Select
    End Sub

    ' site/rss.txt: one item a line, "Title<TAB>link".
    Private Function Rss() As String
        Dim items = Table("rss.txt").Select(Function(a) "<item><title>" & HttpUtility.HtmlEncode(a(0)) & "</title><link>" &
            HttpUtility.HtmlEncode(a(1)) & "</link></item>")
        Return "<?xml version=""1.0"" encoding=""utf-8""?><rss version=""2.0""><channel><title>Actualités</title>" &
            "<link>http://www.dictionary-site.example/</link>" & String.Concat(items) & "</channel></rss>"
    End Function

    ' POST text and mail (an e-mail, or a tag such as "wordfix") to store a report; GET lists them.
    Private Sub Report(res As HttpListenerResponse, q As NameValueCollection)
        Dim f = Path.Combine(StateDir, "reports.txt")
        SyncLock Lock
            If q("text") IsNot Nothing Then
                File.AppendAllText(f, "---- " & Now.ToString("s") & " " & q("mail") & vbLf & q("text") & vbLf)
                Send(res, "OK", "text/plain")
            Else
                Send(res, If(File.Exists(f), File.ReadAllText(f), ""), "text/plain")
            End If
        End SyncLock
    End Sub

    ' Accounts are made at NewAccount.aspx (user, pass); login answers "OK<TAB>userid<TAB>token";
    ' upload stores a list (data) for the user with its time, download returns "OK<TAB>time" and
    ' the stored list on the following lines.
    Private Sub Sync(res As HttpListenerResponse, p As String, q As NameValueCollection)
        Dim users = Path.Combine(StateDir, "users.txt")
        SyncLock Lock
            Dim acc = If(File.Exists(users), File.ReadAllLines(users), {}).Select(Function(l) l.Split(vbTab)).Where(Function(a) a.Length = 3).ToList()
            Dim user = acc.FirstOrDefault(Function(a) a(0) = q("user"))
            If p = "/newaccount.aspx" Then
                If String.IsNullOrEmpty(q("user")) OrElse String.IsNullOrEmpty(q("pass")) Then
                    Send(res, Page("Nouveau compte", "<form method=""post""><input name=""user""/><input name=""pass"" type=""password""/><input type=""submit""/></form>"), "text/html")
                ElseIf user IsNot Nothing Then
                    Send(res, "ERR" & vbTab & "user exists", "text/plain")
                Else
                    File.AppendAllText(users, q("user") & vbTab & q("pass") & vbTab & Guid.NewGuid().ToString("N") & vbLf)
                    Send(res, "OK", "text/plain")
                End If
                Return
            End If
            If p = "/sync/login.aspx" Then
                If user Is Nothing OrElse user(1) <> q("pass") Then
                    Send(res, "ERR" & vbTab & "login failed", "text/plain")
                Else
                    Send(res, "OK" & vbTab & acc.IndexOf(user) + 1 & vbTab & user(2), "text/plain")
                End If
                Return
            End If
            Dim uid As Integer
            If Not Integer.TryParse(q("userid"), uid) OrElse uid < 1 OrElse uid > acc.Count OrElse acc(uid - 1)(2) <> q("token") Then
                Send(res, "ERR" & vbTab & "bad token", "text/plain")
                Return
            End If
            Dim f = Path.Combine(StateDir, "list" & uid & ".txt")
            If p = "/sync/upload.aspx" Then
                Dim t = If(q("time"), Now.ToFileTimeUtc().ToString())
                File.WriteAllText(f, t & vbLf & q("data"))
                Send(res, "OK" & vbTab & t, "text/plain")
            ElseIf File.Exists(f) Then
                Send(res, "OK" & vbTab & File.ReadAllText(f), "text/plain")
            Else
                Send(res, "OK" & vbTab & "0" & vbLf, "text/plain")
            End If
        End SyncLock
    End Sub
#End Region
End Module
