Imports Aga.Controls.Tree
Imports Peldatia.FrDataBase

Namespace FrDataBase
    ''' <summary>
    ''' The kinds of left-panel rows. A row kind that is written under one name and read under
    ''' another shares its value: ListWord/ExampleItem, Tense/CgItem, WikiText/WikiGroup. The
    ''' list rows that can be deleted come up to Whole. RssTree gives 101 and 204 to feed rows.
    ''' </summary>
    Public Enum TreeNodeCategories
        ExampleItem = 0
        ListWord = 0
        StudyContentItem = 1
        CgItem = 2
        Tense = 2
        Search = 3
        Message = 4
        FR_Field = 5
        WikiGroup = 6
        WikiText = 6
        OnlineDic_txt = 7
        OnlineDicList = 8
        Whole = 10
        DicItemExplainSection = 11
        CgCategory = 12
        GrammaireCategory = 20
        ConjuGrange = 21
        VerbDetail = 22
        ConjuDiscription = 23
        Online = 30
        ChildNotSorted = 31
    End Enum
End Namespace

''' <summary>
''' What a reference-tree row does: open an RSS folder (LinkString = the feed), a URL, or the
''' entry LinkString of dic\TreeData.bin (DicLook).
''' </summary>
Public Class TreeTagInfo
    Public Enum Types
        None = 0
        DicLook = 1
        URL = 2
        FolderUpdate = 3
        RssLeaf = 4
        Blank = 5
    End Enum

    Public TYPE As Types
    Public LinkString As String

    Public Sub New(ByVal _type As Types, ByVal link As String)
        TYPE = _type
        LinkString = link
    End Sub
End Class

''' <summary>
''' Reads a reference-tree file (dic\TreeIdx.bin, dic\TreeIdxHZ.bin): UTF-8 text, one row a line,
''' indented by one tab more than its parent, "text|type|link" with type a TreeTagInfo.Types
''' name; lines starting with ";" are comments.
''' </summary>
Public Class TreeSerialization
    ''' <summary>
    ''' One row as read: its depth, text, image (0 a folder, 2 a leaf) and TreeTagInfo.
    ''' </summary>
    Public Class TreeNodeData
        Public Level As Integer
        Public Text As String
        Public ImageIndex As Integer
        Public Tag As Object
    End Class

    Private Shared Function ReadRows(ByVal path As String) As List(Of TreeNodeData)
        Dim rows As New List(Of TreeNodeData)
        For Each line As String In IO.File.ReadAllLines(path, System.Text.Encoding.UTF8)
            If line.Trim = "" OrElse line.StartsWith(";") Then Continue For
            Dim p As String() = line.Trim.Split("|"c)
            Dim d As New TreeNodeData
            d.Level = line.Length - line.TrimStart(ControlChars.Tab).Length
            d.Text = p(0)
            d.Tag = New TreeTagInfo(CType([Enum].Parse(GetType(TreeTagInfo.Types), p(1)), TreeTagInfo.Types), If(p(2) = "", Nothing, p(2)))
            If rows.Count > 0 AndAlso rows(rows.Count - 1).Level < d.Level Then rows(rows.Count - 1).ImageIndex = 0
            d.ImageIndex = 2
            rows.Add(d)
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Fills the reference panel's model with LbLeftNodes (reference rows, Tag = TreeTagInfo).
    ''' </summary>
    Public Shared Sub LoadTreeViewData(ByVal model As TreeModel, ByVal path As String)
        Dim parents As New List(Of Node) From {model.Root}
        For Each d As TreeNodeData In ReadRows(path)
            Dim n As New LbLeftNode
            n.Text = d.Text
            n.Category = TreeNodeCategories.GrammaireCategory
            n.Tag = d.Tag
            parents(d.Level).Nodes.Add(n)
            parents.RemoveRange(d.Level + 1, parents.Count - d.Level - 1)
            parents.Add(n)
        Next
    End Sub

    ''' <summary>
    ''' Fills a WinForms tree (image 0 a closed folder, 2 a leaf; Tag = TreeTagInfo).
    ''' </summary>
    Public Shared Sub LoadTreeViewData(ByVal tree As TreeView, ByVal path As String)
        Dim parents As New List(Of TreeNodeCollection) From {tree.Nodes}
        tree.BeginUpdate()
        For Each d As TreeNodeData In ReadRows(path)
            Dim n As New TreeNode(d.Text, d.ImageIndex, d.ImageIndex)
            n.Tag = d.Tag
            parents(d.Level).Add(n)
            parents.RemoveRange(d.Level + 1, parents.Count - d.Level - 1)
            parents.Add(n.Nodes)
        Next
        tree.EndUpdate()
    End Sub
End Class
