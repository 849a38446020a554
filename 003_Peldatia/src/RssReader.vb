Imports System.Net
Imports System.Xml.Linq

''' <summary>Reads an RSS 2.0 feed and renders it into a page.</summary>
Public Class RssReader
    ''' <summary>Downloads and parses the feed; on any failure the feed has no items.</summary>
    Public Function Retrieve(ByVal url As String) As RssFeed
        Dim feed As New RssFeed
        Try
            Using wc As New WebClient()
                wc.Encoding = System.Text.Encoding.UTF8
                Dim ch = XDocument.Parse(wc.DownloadString(url)).Root.Element("channel")
                feed.Title = CStr(ch.Element("title"))
                feed.Link = CStr(ch.Element("link"))
                For Each it In ch.Elements("item")
                    feed.Items.Add(New RssItem With {.Title = CStr(it.Element("title")), .Link = CStr(it.Element("link")), .Description = CStr(it.Element("description"))})
                Next
            End Using
        Catch ex As Exception
            feed.Items.Clear()
        End Try
        Return feed
    End Function

    ''' <summary>
    ''' The page template's &lt;!--Title--&gt; gets the feed title and &lt;!--Items--&gt; the prefix,
    ''' one linked entry per item, then extra.
    ''' </summary>
    Public Shared Function CreateHtml(ByVal feed As RssFeed, ByVal pageTemplate As String, ByVal prefix As String, ByVal extra As String) As String
        Dim enc = Function(s As String) If(s, "").Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
        Dim items As New System.Text.StringBuilder(prefix)
        For Each it In feed.Items
            items.Append("<div class=""rssitem""><a href=""" & enc(it.Link) & """>" & enc(it.Title) & "</a>")
            If it.Description <> "" Then items.Append("<p>" & it.Description & "</p>")
            items.Append("</div>")
        Next
        Return pageTemplate.Replace("<!--Title-->", enc(feed.Title)).Replace("<!--Items-->", items.Append(extra).ToString())
    End Function
End Class

Public Class RssFeed
    Public Title As String
    Public Link As String
    Public ReadOnly Items As New List(Of RssItem)
End Class

Public Class RssItem
    Public Title As String
    Public Link As String
    Public Description As String
End Class
