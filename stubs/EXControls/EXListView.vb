' Stand-in for the EXControls list view library (EXListView and its sub items): a details
' ListView that draws image and coloured sub items itself and keeps the controls placed in
' sub items over their cells.
Namespace EXControls

    Public Class EXListView
        Inherits ListView

        Private ReadOnly placed As New Dictionary(Of EXControlListViewSubItem, Control)

        Public Sub New()
            View = View.Details
            FullRowSelect = True
            OwnerDraw = True
        End Sub

        Public Sub AddControlToSubItem(ByVal c As Control, ByVal subItem As EXControlListViewSubItem)
            placed(subItem) = c
            c.Visible = False
            Surface.Controls.Add(c)
        End Sub

        Public Shadows Sub EndUpdate()
            MyBase.EndUpdate()
            PlaceControls()
        End Sub

        ' Mono draws the rows on an inner control covering the list; controls placed there show
        ' above the rows (it shares the list's coordinates).
        Private ReadOnly Property Surface As Control
            Get
                Dim f = GetType(ListView).GetField("item_control", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Return If(If(f Is Nothing, Nothing, TryCast(f.GetValue(Me), Control)), Me)
            End Get
        End Property

        ' Puts each placed control over its cell; drops those whose row is gone.
        Private Sub PlaceControls()
            Dim live As New Dictionary(Of EXControlListViewSubItem, Rectangle)
            For Each it As ListViewItem In Items
                For j As Integer = 1 To it.SubItems.Count - 1
                    Dim s = TryCast(it.SubItems(j), EXControlListViewSubItem)
                    If s IsNot Nothing AndAlso placed.ContainsKey(s) Then live(s) = s.Bounds
                Next
            Next
            Dim top As Integer = If(TopItem Is Nothing, 0, TopItem.Bounds.Y)
            For Each kv In placed.ToList()
                Dim r As Rectangle
                If Not live.TryGetValue(kv.Key, r) Then
                    kv.Value.Parent = Nothing
                    placed.Remove(kv.Key)
                Else
                    kv.Value.Bounds = New Rectangle(r.X + 2, r.Y, Math.Max(r.Width - 2, 1), r.Height)
                    kv.Value.Visible = r.Y >= top AndAlso r.Bottom <= ClientSize.Height
                End If
            Next
        End Sub

        Protected Overrides Sub OnDrawColumnHeader(ByVal e As DrawListViewColumnHeaderEventArgs)
            e.DrawDefault = True
        End Sub

        Protected Overrides Sub OnDrawItem(ByVal e As DrawListViewItemEventArgs)
        End Sub

        Protected Overrides Sub OnDrawSubItem(ByVal e As DrawListViewSubItemEventArgs)
            Dim sel As Boolean = e.Item.Selected
            Dim g As Graphics = e.Graphics
            Using b As New SolidBrush(If(sel, SystemColors.Highlight, BackColor))
                g.FillRectangle(b, e.Bounds)
            End Using
            Dim r As Rectangle = e.Bounds
            Dim img = TryCast(e.SubItem, EXImageListViewSubItem)
            If img IsNot Nothing AndAlso img.MyImage IsNot Nothing Then
                Dim h As Integer = Math.Min(r.Height, img.MyImage.Height)
                g.DrawImage(img.MyImage, r.X + 2, r.Y + (r.Height - h) \ 2, h, h)
                r = New Rectangle(r.X + h + 4, r.Y, Math.Max(r.Width - h - 4, 0), r.Height)
            End If
            If TypeOf e.SubItem Is EXControlListViewSubItem Then
                PlaceControls()
            ElseIf e.ColumnIndex > 0 Then
                TextRenderer.DrawText(g, e.SubItem.Text, Font, r, If(sel, SystemColors.HighlightText, e.SubItem.ForeColor), _
                    TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            End If
        End Sub

        Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
            MyBase.OnSizeChanged(e)
            PlaceControls()
        End Sub
    End Class

    Public Class EXColumnHeader
        Inherits ColumnHeader

        Public Sub New(ByVal text As String, ByVal width As Integer)
            Me.Text = text
            Me.Width = width
        End Sub
    End Class

    Public Class EXListViewItem
        Inherits ListViewItem

        Public Sub New()
            UseItemStyleForSubItems = False
        End Sub
    End Class

    Public Class EXListViewSubItem
        Inherits ListViewItem.ListViewSubItem

        Public Sub New(ByVal text As String)
            Me.Text = text
        End Sub
    End Class

    Public Class EXImageListViewSubItem
        Inherits EXListViewSubItem

        Friend MyImage As Image

        Public Sub New(ByVal image As Image)
            MyBase.New("")
            MyImage = image
        End Sub
    End Class

    Public Class EXControlListViewSubItem
        Inherits EXListViewSubItem

        Public Sub New()
            MyBase.New("")
        End Sub
    End Class

End Namespace
