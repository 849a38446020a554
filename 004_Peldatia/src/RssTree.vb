' Fetches the RSS feed linked from one tree node and rebuilds that node's children from it.
' ReadRss retrieves on the calling thread and passes the feed to UpdateUI through the form's
' BeginInvoke, so the tree and page change only on the form's thread. ReadRss returns without
' waiting.
Imports Aga.Controls.Tree
Imports System.Windows.Forms
Imports System.Drawing
Imports Peldatia.FrDataBase
Public Class RssTree

    Private mNode As LbLeftNode
    Private motherForm As FormMain

    Public Sub New(ByVal n As LbLeftNode, ByVal mother As FormMain)
        mNode = n
        motherForm = mother
    End Sub
    Public Sub ReadRss()
        Dim reader As New RssReader
        Dim info As TreeTagInfo = CType(mNode.Tag, TreeTagInfo)
        Dim feed As RssFeed = reader.Retrieve(info.LinkString)
        Dim d As New UpdateTreeHandler(AddressOf UpdateUI)
        Dim args(0) As Object
        args(0) = feed
        motherForm.BeginInvoke(d, args)
    End Sub
    Public Delegate Sub UpdateTreeHandler(ByVal Feed As RssFeed)
    Private Sub UpdateUI(ByVal Feed As RssFeed)
        Try
            ' Children are cleared first. An empty feed yields one placeholder node with a None
            ' tag. Otherwise each item becomes a blue RssLeaf node, and then an HTML page built
            ' from the form's templates is loaded. Any exception is swallowed, leaving the tree as
            ' far as it got.
            mNode.Nodes.Clear()
            If Feed.Items.Count = 0 Then
                Dim ln As New LbLeftNode
                ln.Text = "连接网络失败"
                ln.Category = 101
                ln.Tag = New TreeTagInfo(TreeTagInfo.Types.None, Nothing)
                mNode.Nodes.Add(ln)
            Else
                For Each aRssItem As RssItem In Feed.Items
                    Dim ln As New LbLeftNode
                    ln.Text = aRssItem.Title
                    ln.Tag = New TreeTagInfo(TreeTagInfo.Types.RssLeaf, aRssItem.Link)
                    ln.Category = 204
                    ln.FontColor = Color.Blue
                    mNode.Nodes.Add(ln)
                Next
                Dim str As String = RssReader.CreateHtml(Feed, motherForm.DicFetch.TreeDataFetch.DicHTMLTemple, motherForm.DicFetch.TreeDataFetch.DicHTMLTemple2, "")
                motherForm.LoadHtml(str)
            End If

        Catch
        End Try
    End Sub
End Class
