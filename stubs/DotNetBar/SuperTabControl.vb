' Stand-in for DevComponents.DotNetBar's SuperTabControl: a strip of tabs listed down the side;
' a click selects a tab and raises SelectedTabChanged.
Namespace DevComponents.DotNetBar

    Public Class SuperTabItem
        Inherits BaseItem
    End Class

    Public Class SuperTabStripSelectedTabChangedEventArgs
        Inherits EventArgs

        Public Sub New(ByVal oldValue As SuperTabItem, ByVal newValue As SuperTabItem)
            Me.OldValue = oldValue
            Me.NewValue = newValue
        End Sub

        Public ReadOnly Property OldValue As SuperTabItem
        Public ReadOnly Property NewValue As SuperTabItem
    End Class

    Public Class Padding
        Public Sub New(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer)
            Me.Left = left
            Me.Top = top
            Me.Right = right
            Me.Bottom = bottom
        End Sub

        Public ReadOnly Property Left As Integer
        Public ReadOnly Property Top As Integer
        Public ReadOnly Property Right As Integer
        Public ReadOnly Property Bottom As Integer
    End Class

    Public Class SuperTabControlBox
        Public ReadOnly Property MenuBox As New SuperTabControlBoxItem
    End Class

    Public Class SuperTabControlBoxItem
        Public Property Visible As Boolean = True
    End Class

    Public Class SuperTabControl
        Inherits Control
        Implements IItemHost

        Private _selected As SuperTabItem
        Private _font As Font

        Public Event SelectedTabChanged(ByVal sender As Object, ByVal e As SuperTabStripSelectedTabChangedEventArgs)

        Public Sub New()
            Tabs = New SubItemsCollection(Nothing, Me)
            DoubleBuffered = True
            BackColor = SystemColors.Window
        End Sub

        Public ReadOnly Property Tabs As SubItemsCollection
        Public ReadOnly Property ControlBox As New SuperTabControlBox
        Public Property TabFont As Font
            Get
                Return If(_font, Font)
            End Get
            Set(ByVal value As Font)
                _font = value
                Invalidate()
            End Set
        End Property
        Public Property SelectedTabFont As Font
        Public Property TabHorizontalSpacing As Integer = 8
        Public Property TabVerticalSpacing As Integer = 8
        ''' <summary>
        ''' TabAlignment is only stored: tabs are always laid out as rows from the top of the
        ''' control, unlike DotNetBar, which puts the tab strip on the side this names.
        ''' </summary>
        Public Property TabAlignment As eTabStripAlignment = eTabStripAlignment.Left
        Public Property ItemPadding As Padding
        ''' <summary>
        ''' ReorderTabsEnabled is only stored, so tabs cannot be dragged into a new order here,
        ''' unlike DotNetBar when it is set.
        ''' </summary>
        Public Property ReorderTabsEnabled As Boolean
        Public Property TabStyle As eSuperTabStyle

        Private ReadOnly Property RowHeight As Integer
            Get
                Return TabFont.Height + 2 * TabVerticalSpacing
            End Get
        End Property

        Private Sub Rebuild() Implements IItemHost.Rebuild
            Invalidate()
        End Sub

        ' A tab clicked (by the user or by RaiseClick) becomes the selected one.
        Private Sub OnItemClick(ByVal item As BaseItem) Implements IItemHost.OnItemClick
            Dim tab = TryCast(item, SuperTabItem)
            If tab Is Nothing OrElse tab Is _selected Then Return
            Dim old = _selected
            _selected = tab
            Invalidate()
            RaiseEvent SelectedTabChanged(Me, New SuperTabStripSelectedTabChangedEventArgs(old, tab))
        End Sub

        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            Dim i As Integer = e.Y \ RowHeight
            If i >= 0 AndAlso i < Tabs.Count Then Tabs(i).RaiseClick()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            For i As Integer = 0 To Tabs.Count - 1
                Dim r As New Rectangle(0, i * RowHeight, Width, RowHeight)
                Dim sel As Boolean = Tabs(i) Is _selected
                If sel Then e.Graphics.FillRectangle(SystemBrushes.Highlight, r)
                r.X += TabHorizontalSpacing
                TextRenderer.DrawText(e.Graphics, Tabs(i).Text, If(sel AndAlso SelectedTabFont IsNot Nothing, SelectedTabFont, TabFont), r, _
                    If(sel, SystemColors.HighlightText, ForeColor), TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
            Next
        End Sub
    End Class

End Namespace
