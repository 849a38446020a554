' SystemCtrl's web members: reports, the extra-dictionary list, the online licence check and
' plain downloads. The sites are the product's own (answered here by stubs/WebServer).
Imports System.Net
Imports System.Text

Partial Public Module SystemCtrl
    Public Const WebSiteRoot As String = "http://www.dictionary-site.example/"
    Public Const LicenceServer As String = "http://www.dictionary-vendor.example/reg/getkey.aspx"

    Public Delegate Sub DownloadWebDataSyncDelegate(ByVal url As String)

    ''' <summary>Sends an error or word-fix report; mailOrTag is the user's e-mail or a tag such as "wordfix".</summary>
    Public Function SendWebReport(ByVal text As String, ByVal mailOrTag As String) As Boolean
        Try
            Using wc As New WebClient()
                Dim form As New Specialized.NameValueCollection From {{"text", text}, {"mail", mailOrTag}}
                Return Encoding.UTF8.GetString(wc.UploadValues(WebSiteRoot & "report.aspx", form)) = "OK"
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The list of extra dictionaries as &lt;dicitem&gt; records; "" when it cannot be had.</summary>
    Public Function GetExtDicList() As String
        Return DownloadWebDataString(WebSiteRoot & "extdic.aspx")
    End Function

    ''' <summary>
    ''' Asks the licence server for the key of a licence code. Returns the 23-character key, or
    ''' Nothing when the server refuses or cannot be reached. isCheck marks the check at start-up.
    ''' </summary>
    Public Function GetREGKeyOnline(ByVal code As String, ByVal isCheck As Boolean) As String
        Dim s As String = DownloadWebDataString(LicenceServer & "?code=" & Web.HttpUtility.UrlEncode(code) & "&check=" & If(isCheck, "1", "0"))
        If s.Length = 23 Then Return s
        Return Nothing
    End Function

    ''' <summary>Downloads a page as text (UTF-8); "" on any failure.</summary>
    Public Function DownloadWebDataString(ByVal url As String) As String
        Try
            Using wc As New WebClient()
                wc.Encoding = Encoding.UTF8
                Return wc.DownloadString(url)
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Module
