' A lookup window: a tree of entries is loaded from TreeIdxHZ.bin, and selecting a lookup node
' shows that entry's explanation from TreeDataHZ.bin as plain text. Double-clicking the
' explanation raises TxtSelected with the selected text. Size, explanation width and position come
' from config. Closing by the user only hides the form, so the same instance can be shown again.
Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms

Imports Peldatia.FrDataBase


Public Class HZSearch
    Private myTreeData As TreeDataFetchPC
    Private myConfig As Configuration
    Public Sub New(ByVal config As Configuration)
        '
        ' Required for Windows Form Designer support
        '
        myConfig = config
        InitializeComponent()
        ' A saved size of 0 by 0 means no geometry was stored, so the form is centred on its
        ' parent instead.
        If myConfig.FrmHz_Size = New Size(0, 0) Then
            Me.StartPosition = FormStartPosition.CenterParent
        Else
            Me.Size = myConfig.FrmHz_Size
            tbExp.Width = myConfig.FrmHz_ExpWidth
            Me.Location = myConfig.FrmHz_Location
        End If
        InitTree()
    End Sub

    Public Event TxtSelected(ByVal s As String)
    Private Sub InitTree()
        ' Image order matters: 0 is the closed book and 1 the open book, which the expand and
        ' collapse handlers swap, and 2 is the detail icon.
        Dim ImageIdx As New System.Windows.Forms.ImageList
        ImageIdx.ColorDepth = ColorDepth.Depth32Bit
        ImageIdx.Images.Add(GetImage("book.png"))
        ImageIdx.Images.Add(GetImage("bookopen.png"))
        ImageIdx.Images.Add(GetImage("detail2.png"))
        Me.myTree.ImageList = ImageIdx
        TreeSerialization.LoadTreeViewData(Me.myTree, FrDBConstants.ApplicationPath & "\dic\TreeIdxHZ.bin")
        myTreeData = New TreeDataFetchPC(FrDBConstants.ApplicationPath & "\dic\TreeDataHZ.bin", Me.GetType.Assembly.Location)

    End Sub

    Private Sub myTree_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles myTree.AfterSelect
        If Not e.Node.Tag Is Nothing Then
            Dim linkinfo As TreeTagInfo = e.Node.Tag
            Select Case linkinfo.TYPE
                Case TreeTagInfo.Types.DicLook
                    Dim idx As DBIndex
                    ' When the lookup fails, the previous explanation stays in the box.
                    If myTreeData.GetDicIdx(linkinfo.LinkString, False, idx) Then
                        tbExp.Text = DicData.FilteHTML(myTreeData.GetDicData(idx).Exp, False)
                    End If
            End Select
        End If
    End Sub

    Private Sub myTree_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles myTree.AfterExpand
        ' Only nodes showing the closed book change, so detail nodes keep image 2.
        If (e.Node.ImageIndex = 0) Then
            e.Node.ImageIndex = 1
            e.Node.SelectedImageIndex = 1
        End If
    End Sub

    Private Sub myTree_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles myTree.AfterCollapse
        If (e.Node.ImageIndex = 1) Then
            e.Node.ImageIndex = 0
            e.Node.SelectedImageIndex = 0
        End If
    End Sub

    Private Sub tbExp_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbExp.DoubleClick
        RaiseEvent TxtSelected(Me.tbExp.SelectedText)
    End Sub

    Private Sub HZSearch_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only a close by the user is cancelled; any other close reason lets the form close
        ' normally.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub

End Class
