' Stand-in for DevComponents.DotNetBar's item model (BaseItem and its sub item collection, the
' enums): items live in Bar, RibbonControl or SuperTabControl, which show them with WinForms.
Namespace DevComponents.DotNetBar

    Public Enum eStyle
        Metro
    End Enum
    Public Enum eCornerType
        Square
    End Enum
    Public Enum eItemAlignment
        Near
        Far
    End Enum
    Public Enum eButtonStyle
        [Default]
        ImageAndText
    End Enum
    Public Enum eBorderType
        None
        SingleLine
    End Enum
    Public Enum eTabStripAlignment
        Top
        Left
    End Enum
    Public Enum eSuperTabStyle
        Office2010BackstageBlue
    End Enum

    ' What shows a collection of items: rebuilt when the items change, told of clicks.
    Friend Interface IItemHost
        Sub Rebuild()
        Sub OnItemClick(ByVal item As BaseItem)
    End Interface

    Public Class BaseItem
        Private _text As String
        Private _visible As Boolean = True
        Private _tip As String
        Private _group As Boolean
        Friend Owner As SubItemsCollection
        Friend View As ToolStripItem

        Public Event Click As EventHandler

        Public Sub New()
            SubItems = New SubItemsCollection(Me, Nothing)
        End Sub

        Public Property Name As String
        Public Property Tag As Object
        Public ReadOnly Property SubItems As SubItemsCollection

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                _text = value
                Changed()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                _visible = value
                Changed()
            End Set
        End Property

        Public Property Tooltip As String
            Get
                Return _tip
            End Get
            Set(ByVal value As String)
                _tip = value
                Changed()
            End Set
        End Property

        ' Shows a separator before the item.
        Public Property BeginGroup As Boolean
            Get
                Return _group
            End Get
            Set(ByVal value As Boolean)
                _group = value
                Restructure()
            End Set
        End Property

        ' Clicks the item from code, as the user would.
        Public Sub RaiseClick()
            OnClick()
            RaiseEvent Click(Me, EventArgs.Empty)
            Dim h = Host
            If h IsNot Nothing Then h.OnItemClick(Me)
        End Sub

        Friend Overridable Sub OnClick()
        End Sub

        Friend ReadOnly Property Host As IItemHost
            Get
                Dim c As SubItemsCollection = Owner
                While c IsNot Nothing AndAlso c.Host Is Nothing AndAlso c.Parent IsNot Nothing
                    c = c.Parent.Owner
                End While
                Return If(c Is Nothing, Nothing, c.Host)
            End Get
        End Property

        ' Brings the shown item up to date with this one and lays its bar out again, as Mono's tool
        ' strip does not when an item it left out is shown or an item is resized.
        Friend Sub Changed()
            If View Is Nothing Then Return
            ApplyTo(View)
            If View.Owner IsNot Nothing Then View.Owner.PerformLayout()
        End Sub

        Friend Sub Restructure()
            Dim h = Host
            If h IsNot Nothing Then h.Rebuild()
        End Sub

        ' The WinForms item that shows this one, on a bar or in a drop-down menu.
        Friend Overridable Function MakeView(ByVal inMenu As Boolean) As ToolStripItem
            Dim t As Type = ViewType(inMenu)
            Dim v As ToolStripItem = View
            If v Is Nothing OrElse v.GetType() IsNot t Then
                v = NewView(t)
                View = v
                If TypeOf v Is ToolStripSplitButton Then
                    AddHandler CType(v, ToolStripSplitButton).ButtonClick, Sub() RaiseClick()
                Else
                    AddHandler v.Click, Sub() RaiseClick()
                End If
                AddHandler v.MouseEnter, Sub() OnViewMouse(True)
                AddHandler v.MouseLeave, Sub() OnViewMouse(False)
            End If
            ApplyTo(v)
            Dim dd = TryCast(v, ToolStripDropDownItem)
            If dd IsNot Nothing Then
                dd.DropDownItems.Clear()
                For Each s As BaseItem In SubItems
                    If s.Visible AndAlso s.BeginGroup AndAlso dd.DropDownItems.Count > 0 Then dd.DropDownItems.Add(New ToolStripSeparator)
                    dd.DropDownItems.Add(s.MakeView(True))
                Next
            End If
            Return v
        End Function

        Friend Overridable Function ViewType(ByVal inMenu As Boolean) As Type
            Return If(inMenu, GetType(ToolStripMenuItem), GetType(ToolStripButton))
        End Function

        Friend Overridable Function NewView(ByVal t As Type) As ToolStripItem
            Return CType(Activator.CreateInstance(t), ToolStripItem)
        End Function

        Friend Overridable Sub OnViewMouse(ByVal enter As Boolean)
        End Sub

        Friend Overridable Sub ApplyTo(ByVal v As ToolStripItem)
            v.Text = _text
            v.ToolTipText = _tip
            v.Available = _visible
        End Sub

    End Class

    Public Class SubItemsCollection
        Inherits System.Collections.ObjectModel.Collection(Of BaseItem)

        Friend ReadOnly Parent As BaseItem
        Friend ReadOnly Host As IItemHost

        Friend Sub New(ByVal parent As BaseItem, ByVal host As IItemHost)
            Me.Parent = parent
            Me.Host = host
        End Sub

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As BaseItem
            Get
                Return Me.FirstOrDefault(Function(i) i.Name = name)
            End Get
        End Property

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As BaseItem)
            item.Owner = Me
            MyBase.InsertItem(index, item)
            Changed()
        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            Me(index).Owner = Nothing
            MyBase.RemoveItem(index)
            Changed()
        End Sub

        Protected Overrides Sub ClearItems()
            For Each i As BaseItem In Me
                i.Owner = Nothing
            Next
            MyBase.ClearItems()
            Changed()
        End Sub

        ' Shows these items on a bar.
        Friend Sub ShowOn(ByVal strip As ToolStrip)
            strip.SuspendLayout()
            strip.Items.Clear()
            For Each i As BaseItem In Me
                Dim v = i.MakeView(False)
                If i.BeginGroup AndAlso strip.Items.Count > 0 Then strip.Items.Add(New ToolStripSeparator With {.Alignment = v.Alignment})
                strip.Items.Add(v)
            Next
            strip.ResumeLayout()
            ' Mono counts an image in an item's width only while the strip holds the item as placed,
            ' which the Clear above undid: each item is measured again now that the strip has placed it.
            For Each v As ToolStripItem In strip.Items
                v.AutoSize = v.AutoSize
            Next
        End Sub

        Private Sub Changed()
            If Host IsNot Nothing Then Host.Rebuild() Else Parent.Restructure()
        End Sub
    End Class

End Namespace
