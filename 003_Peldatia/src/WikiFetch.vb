' Queries the French Wikipedia opensearch API for titles that match a word and reports them
' through an event. LibGetDicListAsync starts a non-blocking download. Its completion handler
' parses the JSON reply and raises OnLibGotDicListAsync with the list of suggestions.
Imports System.Net

Imports Newtonsoft.Json.Linq

Public Class WikiFetch
    Public AutoSelectFirst As Boolean

    Public Sub LibGetDicListAsync(word As String)
        AutoSelectFirst = False

        Dim query_str As String = "http://@langid.wikipedia.org/w/api.php?action=opensearch&search=@word&format=json"
        ' The word is percent-escaped before it is substituted, so spaces or ampersands in it
        ' cannot break the query string. The language placeholder is always replaced with fr.
        Dim uri As New Uri(query_str.Replace("@word", System.Uri.EscapeDataString(word)).Replace("@langid", "fr"))


        Dim wbc As New WebClient()
        wbc.Proxy = Nothing 'Disable Proxy 
        wbc.Headers.Add(System.Net.HttpRequestHeader.UserAgent, "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")
        AddHandler wbc.DownloadStringCompleted, AddressOf downloadWikiListCompleted
        wbc.DownloadStringAsync(uri)

    End Sub

    Public Event OnLibGotDicListAsync(ByVal lists As System.Collections.Generic.List(Of String))

    Private Sub downloadWikiListCompleted(ByVal sender As Object, ByVal e As System.Net.DownloadStringCompletedEventArgs)
        ' A failed download or an unparsable reply raises no event, so subscribers get nothing in
        ' either case.
        If e.Error Is Nothing Then
            Try
                Dim wikiR As JArray : wikiR = JArray.Parse(e.Result)
                ' The second element of an opensearch reply is the array of matching titles. For
                ' example, ["chat", ["Chat", "Chateau"], ...] yields Chat and Chateau.
                Dim word_lists As JArray = wikiR(1)

                Dim word_store As New List(Of String)
                For Each word In word_lists
                    word_store.Add(word.ToString())
                Next

                RaiseEvent OnLibGotDicListAsync(word_store)

            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
