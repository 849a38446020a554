' FormMain's web pieces: the online-dictionary results that arrive after the page, and the word's
' thumbnail from the word-image service.
Imports System.Threading
Imports System.Web
Imports Peldatia.FrDataBase

Partial Public Class FormMain
    ''' <summary>
    ''' DicFetch.OnLibGotExplainAsync arrives on a worker thread: it waits until the page is
    ''' ready, then fills the result's placeholder on the UI thread.
    ''' </summary>
    Private Sub UpdateAsyncExplain(ByVal data As OnlineDicData)
        canPostAsyncData.WaitOne(10000)
        Me.BeginInvoke(New EventHandler(AddressOf HtmlViewer_UpdateAsyncExp), data, EventArgs.Empty)
    End Sub

    ''' <summary>Saves the word's best-weighted picture as its thumbnail, then shows it.</summary>
    Private Sub DownloadThumbnailFileSync()
        Dim word As String = myStatus.CurrentIdx.Word
        Try
            Dim list = Newtonsoft.Json.Linq.JArray.Parse(DownloadWebDataString("http://api.wordimages.example/api/v2/dicts/image/list?word=" & HttpUtility.UrlEncode(word) & "&lang=fr"))
            If list.Count = 0 Then Exit Sub
            Dim path = IO.Path.Combine(FrDBConstants.myUserAppDataPath, "thumbs\") & word
            IO.Directory.CreateDirectory(IO.Path.Combine(FrDBConstants.myUserAppDataPath, "thumbs"))
            Using wc As New Net.WebClient()
                wc.DownloadFile(CStr(list(0)("url")), path)
            End Using
            If myStatus.CurrentIdx IsNot Nothing AndAlso myStatus.CurrentIdx.Word = word Then Me.BeginInvoke(New MethodInvoker(AddressOf LoadThumbnail))
        Catch ex As Exception
        End Try
    End Sub
End Class
