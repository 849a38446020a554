' Stand-in for the Aga.Controls.Tree tree view (a customised TreeViewAdv with its TreeModel, Node,
' TreeNodeAdv and node controls): draws the model's nodes as rows with the node controls it is
' given, with expand glyphs, selection, keyboard and mouse navigation and tooltips; a double-click or
' Right/Left opens or closes a row.
Imports System.Collections.ObjectModel

Namespace Aga.Controls.Tree

    Public Class Node
        Private _text As String
        Private _expanded As Boolean
        Friend ParentNode As Node
        Friend Model As TreeModel

        Public Sub New()
            Nodes = New NodeCollection(Me)
        End Sub

        Private _color As Color

        Public ReadOnly Property Nodes As Collection(Of Node)
        Public Property Tag As Object

        ' The colour NodeDetailLabel draws the text in (Empty: the usual colour).
        Public Property FontColor As Color
            Get
                Return _color
            End Get
            Set(ByVal value As Color)
                _color = value
                Changed()
            End Set
        End Property

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                _text = value
                Changed()
            End Set
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return _expanded
            End Get
            Set(ByVal value As Boolean)
                _expanded = value
                Changed()
            End Set
        End Property

        ' Setting the parent moves the node; Nothing detaches it.
        Public Property Parent As Node
            Get
                Return ParentNode
            End Get
            Set(ByVal value As Node)
                If ParentNode IsNot Nothing Then ParentNode.Nodes.Remove(Me)
                If value IsNot Nothing Then value.Nodes.Add(Me)
            End Set
        End Property

        Friend Sub Changed()
            Dim n As Node = Me
            While n.ParentNode IsNot Nothing
                n = n.ParentNode
            End While
            If n.Model IsNot Nothing Then n.Model.OnChanged()
        End Sub
    End Class

    Friend Class NodeCollection
        Inherits Collection(Of Node)

        Private ReadOnly owner As Node

        Public Sub New(ByVal owner As Node)
            Me.owner = owner
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Node)
            If item.ParentNode IsNot Nothing Then item.ParentNode.Nodes.Remove(item)
            item.ParentNode = owner
            MyBase.InsertItem(index, item)
            owner.Changed()
        End Sub

        Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As Node)
            RemoveItem(index)
            InsertItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            Me(index).ParentNode = Nothing
            MyBase.RemoveItem(index)
            owner.Changed()
        End Sub

        Protected Overrides Sub ClearItems()
            For Each n In Me
                n.ParentNode = Nothing
            Next
            MyBase.ClearItems()
            owner.Changed()
        End Sub
    End Class

    Public Class TreeModel

        Friend Event StructureChanged As EventHandler

        Public Sub New()
            Root = New Node With {.Model = Me}
        End Sub

        Public ReadOnly Property Root As Node

        Public ReadOnly Property Nodes As Collection(Of Node)
            Get
                Return Root.Nodes
            End Get
        End Property

        Friend Sub OnChanged()
            RaiseEvent StructureChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    ' A row of the tree view: Tag is the model node.
    Public Class TreeNodeAdv
        Private ReadOnly tree As TreeViewAdv

        ''' <summary>
        ''' Each access to Root, SelectedNode, Nodes, Parent or NextNode builds a new TreeNodeAdv
        ''' here. Aga's TreeViewAdv keeps one TreeNodeAdv per row instead. Compare rows by Tag, not
        ''' by reference.
        ''' </summary>
        Friend Sub New(ByVal tree As TreeViewAdv, ByVal node As Node)
            Me.tree = tree
            Tag = node
        End Sub

        Public ReadOnly Property Tag As Node

        Public ReadOnly Property Nodes As ReadOnlyCollection(Of TreeNodeAdv)
            Get
                Return New ReadOnlyCollection(Of TreeNodeAdv)(Tag.Nodes.Select(Function(n) New TreeNodeAdv(tree, n)).ToList())
            End Get
        End Property

        Public ReadOnly Property Parent As TreeNodeAdv
            Get
                Return If(Tag.ParentNode Is Nothing, Nothing, New TreeNodeAdv(tree, Tag.ParentNode))
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return If(Tag.ParentNode Is Nothing, -1, Tag.ParentNode.Nodes.IndexOf(Tag))
            End Get
        End Property

        Public ReadOnly Property NextNode As TreeNodeAdv
            Get
                Dim i As Integer = Index
                If i < 0 OrElse i + 1 >= Tag.ParentNode.Nodes.Count Then Return Nothing
                Return New TreeNodeAdv(tree, Tag.ParentNode.Nodes(i + 1))
            End Get
        End Property

        Public Property IsSelected As Boolean
            Get
                Return tree.Selected Is Tag
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    tree.SelectNode(Tag)
                ElseIf IsSelected Then
                    tree.SelectNode(Nothing)
                End If
            End Set
        End Property

        Public Sub Expand()
            Tag.IsExpanded = True
        End Sub
    End Class

    Public Interface IToolTipProvider
        Function GetToolTip(ByVal node As TreeNodeAdv, ByVal nodeControl As NodeControls.NodeControl) As String
    End Interface

    ' What a node control draws on: the row's cell, the tree's font, whether the row is selected.
    Public Class DrawContext
        Public Property Graphics As Graphics
        Public Property Bounds As Rectangle
        Public Property Font As Font
        Public Property Selected As Boolean
    End Class

    Public Class TreeViewAdv
        Inherits Control

        Private Const Indent As Integer = 16
        Private _model As TreeModel
        Private _offsetX As Integer
        Private _scroll As Integer
        Private updating As Integer
        Private rows As List(Of Node)
        Private levels As New List(Of Integer)
        Private tops As New List(Of Integer)
        Private plus, minus As Image
        Private ReadOnly tip As New ToolTip
        Private WithEvents bar As New VScrollBar With {.Dock = DockStyle.Right, .Visible = False}
        Private tipRow As Integer = -1
        Friend Selected As Node

        Public Event SelectionChanged As EventHandler

        Public Sub New()
            SetStyle(ControlStyles.Selectable Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            BackColor = SystemColors.Window
            NodeControls = New Collection(Of NodeControls.NodeControl)
            SelectedRowBackColor = SystemColors.Highlight
            Controls.Add(bar)
        End Sub

        Public ReadOnly Property NodeControls As Collection(Of NodeControls.NodeControl)
        Public Property SelectedRowBackColor As Color
        Public Property FullRowSelect As Boolean
        Public Property AutoRowHeight As Boolean

        Public Property Model As TreeModel
            Get
                Return _model
            End Get
            Set(ByVal value As TreeModel)
                If value Is _model Then Return
                If _model IsNot Nothing Then RemoveHandler _model.StructureChanged, AddressOf ModelChanged
                _model = value
                If _model IsNot Nothing Then AddHandler _model.StructureChanged, AddressOf ModelChanged
                Selected = Nothing
                _scroll = 0
                ModelChanged(Nothing, Nothing)
            End Set
        End Property

        Public ReadOnly Property Root As TreeNodeAdv
            Get
                Return If(_model Is Nothing, Nothing, New TreeNodeAdv(Me, _model.Root))
            End Get
        End Property

        Public Property SelectedNode As TreeNodeAdv
            Get
                Return If(Selected Is Nothing, Nothing, New TreeNodeAdv(Me, Selected))
            End Get
            Set(ByVal value As TreeNodeAdv)
                SelectNode(If(value Is Nothing, Nothing, value.Tag))
            End Set
        End Property

        ' Shifts every row sideways (negative hides the top level's expand glyphs).
        Public Property ListOffsetX As Integer
            Get
                Return _offsetX
            End Get
            Set(ByVal value As Integer)
                _offsetX = value
                Invalidate()
            End Set
        End Property

        Public Sub setPlusMinus(ByVal plus As Image, ByVal minus As Image)
            Me.plus = plus
            Me.minus = minus
            Invalidate()
        End Sub

        Public Sub BeginUpdate()
            updating += 1
        End Sub

        Public Sub EndUpdate()
            If updating > 0 Then updating -= 1
            If updating = 0 Then ModelChanged(Nothing, Nothing)
        End Sub

        Public Sub ExpandAll()
            If _model Is Nothing Then Return
            BeginUpdate()
            Dim todo As New Stack(Of Node)(_model.Nodes)
            While todo.Count > 0
                Dim n = todo.Pop()
                n.IsExpanded = True
                For Each c In n.Nodes
                    todo.Push(c)
                Next
            End While
            EndUpdate()
        End Sub

        Public Sub NavigateForward(ByVal n As Integer)
            Navigate(n)
        End Sub

        Public Sub NavigateBackword(ByVal n As Integer)
            Navigate(-n)
        End Sub

        ' The index of the shown row at y, or -1.
        Public Function IndexFromY(ByVal y As Integer) As Integer
            Layout()
            y += _scroll
            For i As Integer = 0 To rows.Count - 1
                If y >= tops(i) AndAlso y < tops(i + 1) Then Return i
            Next
            Return -1
        End Function

        Friend Sub SelectNode(ByVal n As Node)
            If n Is Selected Then Return
            Selected = n
            Dim i As Integer = If(n Is Nothing, -1, ShownRows().IndexOf(n))
            If i >= 0 Then
                Layout()
                If tops(i) < _scroll Then _scroll = tops(i)
                If tops(i + 1) > _scroll + ClientSize.Height Then _scroll = Math.Max(0, tops(i + 1) - ClientSize.Height)
            End If
            ScrollTo(_scroll)
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub Navigate(ByVal d As Integer)
            Dim r = ShownRows()
            If r.Count = 0 Then Return
            Dim i As Integer = r.IndexOf(Selected) + d
            SelectNode(r(Math.Max(0, Math.Min(r.Count - 1, i))))
        End Sub

        Private Sub ModelChanged(ByVal sender As Object, ByVal e As EventArgs)
            rows = Nothing
            If Selected IsNot Nothing AndAlso Not Attached(Selected) Then Selected = Nothing
            If updating = 0 Then Invalidate()
        End Sub

        Private Function Attached(ByVal n As Node) As Boolean
            While n.ParentNode IsNot Nothing
                n = n.ParentNode
            End While
            Return _model IsNot Nothing AndAlso n Is _model.Root
        End Function

        ' The shown rows: the top level, and the children of expanded nodes.
        Private Function ShownRows() As List(Of Node)
            If rows Is Nothing Then
                rows = New List(Of Node)
                levels.Clear()
                If _model IsNot Nothing Then AddRows(_model.Root, 0)
                tops.Clear()
            End If
            Return rows
        End Function

        Private Sub AddRows(ByVal parent As Node, ByVal level As Integer)
            For Each n In parent.Nodes
                rows.Add(n)
                levels.Add(level)
                If n.IsExpanded Then AddRows(n, level + 1)
            Next
        End Sub

        Private Shadows Sub Layout()
            Dim r = ShownRows()
            If tops.Count = r.Count + 1 Then Return
            tops.Clear()
            tops.Add(0)
            Dim fixedH As Integer = Math.Max(16, Font.Height + 4)
            Using g As Graphics = CreateGraphics()
                For i As Integer = 0 To r.Count - 1
                    Dim h As Integer = fixedH
                    If AutoRowHeight Then
                        For Each c In NodeControls
                            h = Math.Max(h, c.MeasureSize(New TreeNodeAdv(Me, r(i)), Context(g, Rectangle.Empty, False)).Height + 4)
                        Next
                    End If
                    tops.Add(tops(i) + h)
                Next
            End Using
        End Sub

        Private Sub ScrollTo(ByVal y As Integer)
            Layout()
            Dim total As Integer = tops(tops.Count - 1)
            _scroll = Math.Max(0, Math.Min(y, total - ClientSize.Height))
            bar.Visible = total > ClientSize.Height
            bar.Maximum = total
            bar.LargeChange = Math.Max(1, ClientSize.Height)
            bar.Value = _scroll
            Invalidate()
        End Sub

        Private Sub bar_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs) Handles bar.Scroll
            _scroll = e.NewValue
            Invalidate()
        End Sub

        Private Function Context(ByVal g As Graphics, ByVal b As Rectangle, ByVal sel As Boolean) As DrawContext
            Return New DrawContext With {.Graphics = g, .Bounds = b, .Font = Font, .Selected = sel}
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Layout()
            If Visible AndAlso bar.Visible <> (tops(tops.Count - 1) > ClientSize.Height) Then BeginInvoke(New Action(Sub() ScrollTo(_scroll)))
            Dim g = e.Graphics
            For i As Integer = 0 To rows.Count - 1
                Dim y As Integer = tops(i) - _scroll
                Dim h As Integer = tops(i + 1) - tops(i)
                If y + h < 0 OrElse y > Height Then Continue For
                Dim n = rows(i)
                Dim sel As Boolean = n Is Selected
                Dim x As Integer = _offsetX + levels(i) * Indent
                If sel Then
                    Using b As New SolidBrush(SelectedRowBackColor)
                        g.FillRectangle(b, If(FullRowSelect, 0, x), y, Width, h)
                    End Using
                End If
                If n.Nodes.Count > 0 Then
                    Dim img = If(n.IsExpanded, minus, plus)
                    Dim gy As Integer = y + (h - 9) \ 2
                    If img IsNot Nothing Then
                        g.DrawImage(img, x + 4, y + (h - img.Height) \ 2)
                    Else
                        g.DrawRectangle(Pens.Gray, x + 4, gy, 8, 8)
                        g.DrawLine(Pens.Black, x + 6, gy + 4, x + 10, gy + 4)
                        If Not n.IsExpanded Then g.DrawLine(Pens.Black, x + 8, gy + 2, x + 8, gy + 6)
                    End If
                End If
                x += Indent + 2
                Dim adv As New TreeNodeAdv(Me, n)
                For Each c In NodeControls
                    Dim w As Integer = c.MeasureSize(adv, Context(g, Rectangle.Empty, sel)).Width
                    If c Is NodeControls(NodeControls.Count - 1) Then w = Math.Max(w, Width - x)
                    c.Draw(adv, Context(g, New Rectangle(x, y, w, h), sel))
                    x += w
                Next
            Next
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Focus()
            Dim i As Integer = IndexFromY(e.Y)
            If i < 0 Then Return
            Dim n = rows(i)
            Dim x As Integer = _offsetX + levels(i) * Indent
            If n.Nodes.Count > 0 AndAlso e.X >= x AndAlso e.X < x + Indent Then
                n.IsExpanded = Not n.IsExpanded
            Else
                SelectNode(n)
            End If
        End Sub

        ' A double-click on a row with children (off its expand glyph, which a click already toggles) opens or closes it.
        Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseDoubleClick(e)
            Dim i As Integer = IndexFromY(e.Y)
            If i >= 0 AndAlso rows(i).Nodes.Count > 0 AndAlso e.X >= _offsetX + (levels(i) + 1) * Indent Then rows(i).IsExpanded = Not rows(i).IsExpanded
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            ScrollTo(_scroll - e.Delta \ 4)
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim i As Integer = IndexFromY(e.Y)
            If i = tipRow Then Return
            tipRow = i
            Dim text As String = Nothing
            If i >= 0 Then
                For Each c In NodeControls
                    If c.ToolTipProvider IsNot Nothing Then text = c.ToolTipProvider.GetToolTip(New TreeNodeAdv(Me, rows(i)), c)
                Next
            End If
            If String.IsNullOrEmpty(text) Then tip.Hide(Me) Else tip.Show(text, Me, e.X + 10, e.Y + 20, 5000)
        End Sub

        Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
            MyBase.OnMouseLeave(e)
            tipRow = -1
            tip.Hide(Me)
        End Sub

        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Return keyData = Keys.Up OrElse keyData = Keys.Down OrElse keyData = Keys.Left OrElse keyData = Keys.Right OrElse MyBase.IsInputKey(keyData)
        End Function

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.Handled Then Return
            If e.KeyCode = Keys.Down Then Navigate(1)
            If e.KeyCode = Keys.Up Then Navigate(-1)
            ' Right opens the selected row, Left closes it.
            If (e.KeyCode = Keys.Right OrElse e.KeyCode = Keys.Left) AndAlso Selected IsNot Nothing AndAlso Selected.Nodes.Count > 0 Then Selected.IsExpanded = e.KeyCode = Keys.Right
        End Sub
    End Class

End Namespace

Namespace Aga.Controls.Tree.NodeControls

    ' Draws one part of a row; the tree view lays the controls out left to right.
    Public MustInherit Class NodeControl
        Public Property ToolTipProvider As IToolTipProvider
        Public MustOverride Function MeasureSize(ByVal node As TreeNodeAdv, ByVal context As DrawContext) As Size
        Public MustOverride Sub Draw(ByVal node As TreeNodeAdv, ByVal context As DrawContext)
    End Class

    ' The node's text, on several lines where it has line breaks, in the node's FontColor.
    Public Class NodeDetailLabel
        Inherits NodeControl

        Public Overrides Function MeasureSize(ByVal node As TreeNodeAdv, ByVal context As DrawContext) As Size
            Return TextRenderer.MeasureText(If(node.Tag.Text, ""), context.Font)
        End Function

        Public Overrides Sub Draw(ByVal node As TreeNodeAdv, ByVal context As DrawContext)
            Dim color As Color = node.Tag.FontColor
            If context.Selected Then color = SystemColors.HighlightText
            If color.IsEmpty Then color = SystemColors.WindowText
            TextRenderer.DrawText(context.Graphics, node.Tag.Text, context.Font, context.Bounds, color, _
                TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
        End Sub
    End Class

End Namespace
