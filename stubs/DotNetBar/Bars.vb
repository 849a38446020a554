' Stand-in for DevComponents.DotNetBar's Bar, RibbonControl, RibbonForm and StyleManager: bars
' show their items on WinForms tool strips and raise ItemClick for any item clicked in them.
Namespace DevComponents.DotNetBar

    Public Class Bar
        Inherits Control
        Implements IItemHost

        Private ReadOnly strip As New ToolStrip With {.Dock = DockStyle.Fill, .GripStyle = ToolStripGripStyle.Hidden, .RenderMode = ToolStripRenderMode.System}

        Public Event ItemClick As EventHandler

        Public Sub New()
            Items = New SubItemsCollection(Nothing, Me)
            Controls.Add(strip)
            Height = strip.PreferredSize.Height
        End Sub

        Public ReadOnly Property Items As SubItemsCollection
        Public Property SingleLineColor As Color
        ''' <summary>
        ''' Both values are only stored and no docked border is drawn from them, whereas DotNetBar's
        ''' Bar draws its border with them.
        ''' </summary>
        Public Property DockedBorderStyle As eBorderType

        Public Property ShowToolTips As Boolean
            Get
                Return strip.ShowItemToolTips
            End Get
            Set(ByVal value As Boolean)
                strip.ShowItemToolTips = value
            End Set
        End Property

        Protected Overrides Sub OnBackColorChanged(ByVal e As EventArgs)
            MyBase.OnBackColorChanged(e)
            strip.BackColor = BackColor
        End Sub

        Protected Overrides Sub OnForeColorChanged(ByVal e As EventArgs)
            MyBase.OnForeColorChanged(e)
            strip.ForeColor = ForeColor
        End Sub

        Private Sub Rebuild() Implements IItemHost.Rebuild
            Items.ShowOn(strip)
            If Dock = DockStyle.Top Then Height = strip.PreferredSize.Height
        End Sub

        Private Sub OnItemClick(ByVal item As BaseItem) Implements IItemHost.OnItemClick
            RaiseEvent ItemClick(item, EventArgs.Empty)
        End Sub
    End Class

    Public Class ElementStyle
        Public Property CornerType As eCornerType
    End Class

    ' Two rows: the quick tool bar (caption row) above the tabs and buttons.
    Public Class RibbonControl
        Inherits Control
        Implements IItemHost

        Private ReadOnly quick As New ToolStrip With {.Dock = DockStyle.Top, .GripStyle = ToolStripGripStyle.Hidden, .RenderMode = ToolStripRenderMode.System}
        Private ReadOnly tabs As New ToolStrip With {.Dock = DockStyle.Fill, .GripStyle = ToolStripGripStyle.Hidden, .RenderMode = ToolStripRenderMode.System}

        Public Event ItemClick As EventHandler

        Public Sub New()
            Items = New SubItemsCollection(Nothing, Me)
            QuickToolbarItems = New SubItemsCollection(Nothing, Me)
            Controls.Add(tabs)
            Controls.Add(quick)
        End Sub

        Public ReadOnly Property Items As SubItemsCollection
        Public ReadOnly Property QuickToolbarItems As SubItemsCollection
        Public ReadOnly Property BackgroundStyle As New ElementStyle
        Public Property CaptionVisible As Boolean
        Public Property CanCustomize As Boolean
        Public Property AutoExpand As Boolean
        Public Property AutoKeyboardExpand As Boolean
        Public Property TitleText As String

        Private Sub Rebuild() Implements IItemHost.Rebuild
            QuickToolbarItems.ShowOn(quick)
            Items.ShowOn(tabs)
        End Sub

        Private Sub OnItemClick(ByVal item As BaseItem) Implements IItemHost.OnItemClick
            RaiseEvent ItemClick(item, EventArgs.Empty)
        End Sub
    End Class

    Public Class RibbonForm
        Inherits Form

        Protected m_DisplayRectangleReductionHorizontal As Integer
    End Class

    Public Class StyleManager
        ''' <summary>
        ''' These values are only stored and restyle nothing, whereas DotNetBar's StyleManager
        ''' applies its style and colours to the application's DotNetBar controls.
        ''' </summary>
        Public Property ManagerStyle As eStyle
        Public Property MetroColorParameters As Metro.ColorTables.MetroColorGeneratorParameters
    End Class

End Namespace

Namespace DevComponents.DotNetBar.Metro.ColorTables

    Public Structure MetroColorGeneratorParameters
        Public Sub New(ByVal canvasColor As Color, ByVal baseColor As Color)
            Me.CanvasColor = canvasColor
            Me.BaseColor = baseColor
        End Sub

        Public ReadOnly Property CanvasColor As Color
        Public ReadOnly Property BaseColor As Color
    End Structure

End Namespace
