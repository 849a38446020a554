Imports System.Net
Imports System.Text
Imports System.Xml.Linq

Namespace FrDataBase
    ' The settings of an online dictionary, read from its header's XML_META, and a cache of the
    ' explanations already fetched. XML_META is
    '   <online><url>…@word…</url><encoding>gb2312</encoding><begin>…</begin><end>…</end><script>…</script></online>
    ' The reply is read in the encoding (default UTF-8); the explanation is the text between the first
    ' begin marker and the next end marker; script (optional) is run once the explanation is shown.
    ' The online library answered by stubs/WebServer has:
    '   <online><url>http://www.dictionary-site.example/online/exp.aspx?lib=20001&amp;enc=gb2312&amp;word=@word</url>
    '   <encoding>gb2312</encoding><begin>&lt;div id="olexp"&gt;</begin><end>&lt;/div&gt;</end></online>
    Public Class OnlineDataOutput
        Implements IDisposable

        Public URL_GETExp As String
        Public dataEncoding As Encoding = Encoding.UTF8
        Public Avaliable As Boolean
        Public CurrentUuid_Data As String
        Public webReq As WebRequest
        Public ReadOnly data_Cache As New OnlineDataCache
        Private expBegin, expEnd, expScript As String

        Public Sub New(ByVal xmlMeta As String)
            Try
                Dim x = XElement.Parse(xmlMeta)
                URL_GETExp = x.Element("url").Value
                If x.Element("encoding") IsNot Nothing Then dataEncoding = Encoding.GetEncoding(x.Element("encoding").Value)
                expBegin = x.Element("begin").Value
                expEnd = x.Element("end").Value
                If x.Element("script") IsNot Nothing Then expScript = x.Element("script").Value
                Avaliable = URL_GETExp.Contains("@word") AndAlso expBegin <> "" AndAlso expEnd <> ""
            Catch ex As Exception
                Avaliable = False
            End Try
        End Sub

        ''' <summary>Cuts the explanation out of the reply held in d.Explain and caches it.</summary>
        Public Function ParseExplain(ByVal d As OnlineDicData) As Boolean
            Dim raw As String = If(d.Explain, "")
            Dim b As Integer = raw.IndexOf(expBegin, StringComparison.OrdinalIgnoreCase)
            Dim e As Integer = If(b < 0, -1, raw.IndexOf(expEnd, b + expBegin.Length, StringComparison.OrdinalIgnoreCase))
            d.HasExplain = e >= 0
            If Not d.HasExplain Then Return False
            d.Explain = raw.Substring(b + expBegin.Length, e - b - expBegin.Length).Trim()
            d.Script = expScript
            data_Cache.Add(d.Word, d.Explain)
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If webReq IsNot Nothing Then webReq.Abort()
            data_Cache.Clear()
        End Sub
    End Class

    ''' <summary>Explanations fetched so far, by word; shared by the lookup threads.</summary>
    Public Class OnlineDataCache
        Private ReadOnly items As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Function Search(ByVal word As String, ByRef result As String) As Boolean
            SyncLock items
                Return word IsNot Nothing AndAlso items.TryGetValue(word, result)
            End SyncLock
        End Function

        Public Sub Add(ByVal word As String, ByVal explain As String)
            SyncLock items
                items(word) = explain
            End SyncLock
        End Sub

        Public Sub Clear()
            SyncLock items
                items.Clear()
            End SyncLock
        End Sub
    End Class
End Namespace
