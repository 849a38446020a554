' Machine translation over the web. There is no translation engine here: the site's stand-in
' (stubs/WebServer) answers with the text marked with its language pair.
Imports System.Net
Imports System.Text
Imports Peldatia.FrDataBase

Public Class Translation
    ''' <summary>In the order of the reader's language list (Parler.Trans1..5); Auto picks by the text.</summary>
    Public Enum TranslateLanguages
        Auto = 0
        FrToZh = 1
        ZhToFr = 2
        EnToZh = 3
        ZhToEn = 4
    End Enum

    Public Const TransUrl As String = "http://www.dictionary-site.example/trans.aspx"

    ''' <summary>Raised on a worker thread; HasExplain is False when the translation failed.</summary>
    Public Event OnGotExplainAsync(ByVal data As OnlineDicData)

    Public Sub StartTranslate(ByVal data As OnlineDicData, ByVal lang As TranslateLanguages)
        Dim pair As String() = {"auto", "auto", "fr", "zh", "zh", "fr", "en", "zh", "zh", "en"}
        Start(data, pair(lang * 2), pair(lang * 2 + 1))
    End Sub

    Public Sub StartTranslate(ByVal text As String, ByVal lang As TranslateLanguages)
        StartTranslate(New OnlineDicData(UNKNOWN_DICID, "文章翻译", text, False), lang)
    End Sub

    ''' <summary>fromLang and toLang are language codes (fr, zh, en) or "auto".</summary>
    Public Sub StartTranslate(ByVal text As String, ByVal fromLang As String, ByVal toLang As String)
        Start(New OnlineDicData(UNKNOWN_DICID, "文章翻译", text, False), fromLang, toLang)
    End Sub

    Private Sub Start(ByVal data As OnlineDicData, ByVal fromLang As String, ByVal toLang As String)
        ' Auto: Chinese text goes to French, anything else to Chinese.
        Dim isZh As Boolean = (If(data.Word, "")).Any(Function(c) c >= ChrW(&H4E00) AndAlso c <= ChrW(&H9FFF))
        If fromLang = "" OrElse fromLang = "auto" Then fromLang = If(isZh, "zh", "fr")
        If toLang = "" OrElse toLang = "auto" Then toLang = If(fromLang = "zh", "fr", "zh")
        Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    Using wc As New WebClient()
                        wc.Encoding = Encoding.UTF8
                        Dim form As New Specialized.NameValueCollection From {{"from", fromLang}, {"to", toLang}, {"text", data.Word}}
                        data.Explain = Encoding.UTF8.GetString(wc.UploadValues(TransUrl, form))
                        data.HasExplain = True
                    End Using
                Catch ex As Exception
                    data.Explain = ex.Message
                    data.HasExplain = False
                End Try
                RaiseEvent OnGotExplainAsync(data)
            End Sub)
    End Sub
End Class
