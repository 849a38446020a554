' The rows of the main window's left panel (LbLeft): the row model, its icon and its tooltip.
Imports Aga.Controls.Tree
Imports Aga.Controls.Tree.NodeControls
Imports Peldatia.FrDataBase

''' <summary>One row of the left panel: its entry (dbIdx), its kind (Category) and its tooltip.</summary>
Public Class LbLeftNode
    Inherits Node

    Public Category As TreeNodeCategories
    Public dbIdx As DBIndex
    Public TooTipText As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal text As String)
        Me.Text = text
    End Sub

    Public Sub New(ByVal idx As DBIndex, ByVal category As TreeNodeCategories)
        Me.Text = idx.Word
        dbIdx = idx
        Me.Category = category
    End Sub

    ''' <summary>A conjugation-category row; its tooltip is the category's long description.</summary>
    Public Sub New(ByVal text As String, ByVal cgCategory As Object)
        Me.Text = text
        Category = TreeNodeCategories.CgCategory
        TooTipText = cgCategory.ToString
    End Sub
End Class

''' <summary>
''' The reference-tree icon of a row: a closed or open book for a folder, a page for a leaf, or the
''' image index of a TreeNodeData placeholder. Rows of the other panels have no icon.
''' </summary>
Public Class LbLeftNodeIcon
    Inherits NodeControl

    Private images As New List(Of Image)

    Public Sub InitReferenceTreeImage()
        images.Clear()
        For Each name As String In {"book.png", "bookopen.png", "detail2.png", "btnRefresh.png"}
            images.Add(FrResource.GetImage(name))
        Next
    End Sub

    Private Function GetImage(ByVal node As TreeNodeAdv) As Image
        Dim n As Node = TryCast(node.Tag, Node)
        If n Is Nothing OrElse images.Count = 0 Then Return Nothing
        If TypeOf n.Tag Is TreeSerialization.TreeNodeData Then Return images(CType(n.Tag, TreeSerialization.TreeNodeData).ImageIndex)
        If Not TypeOf n.Tag Is TreeTagInfo Then Return Nothing
        If n.Nodes.Count > 0 OrElse CType(n.Tag, TreeTagInfo).TYPE = TreeTagInfo.Types.FolderUpdate Then
            Return images(If(n.IsExpanded, 1, 0))
        End If
        Return images(2)
    End Function

    Public Overrides Function MeasureSize(ByVal node As TreeNodeAdv, ByVal context As DrawContext) As Size
        If GetImage(node) Is Nothing Then Return Size.Empty
        Return New Size(18, 16)
    End Function

    Public Overrides Sub Draw(ByVal node As TreeNodeAdv, ByVal context As DrawContext)
        Dim img As Image = GetImage(node)
        If img Is Nothing Then Return
        context.Graphics.DrawImage(img, context.Bounds.X, context.Bounds.Y + (context.Bounds.Height - 16) \ 2, 16, 16)
    End Sub
End Class

''' <summary>The tooltip of a row is its TooTipText.</summary>
Public Class LbLeftTooTip
    Implements IToolTipProvider

    Public Function GetToolTip(ByVal node As TreeNodeAdv, ByVal nodeControl As NodeControl) As String Implements IToolTipProvider.GetToolTip
        Dim n As LbLeftNode = TryCast(node.Tag, LbLeftNode)
        If n Is Nothing Then Return Nothing
        Return n.TooTipText
    End Function
End Class
