' Stand-in for DevComponents.DotNetBar's ButtonItem, RibbonTabItem, LabelItem and ComboBoxItem
' (with DevComponents.DotNetBar.Controls.ComboBoxEx), shown as WinForms tool strip items.
Namespace DevComponents.DotNetBar

    Public Class ButtonItem
        Inherits BaseItem

        Private _image As Image
        Private _checked As Boolean
        Private _fore As Color
        Private _align As eItemAlignment
        Private _expand As Boolean

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public Sub New(ByVal name As String, ByVal text As String)
            Me.New(name)
            Me.Text = text
        End Sub

        ' Items with the same group are checked one at a time; a click checks the item.
        Public Property OptionGroup As String
        ''' <summary>
        ''' HotForeColor is only stored here and never reaches the view, unlike DotNetBar, where it
        ''' colours the text while the mouse is over the button.
        ''' </summary>
        Public Property HotForeColor As Color
        ''' <summary>
        ''' ButtonStyle is also only stored, so the tool strip item keeps its default display style,
        ''' unlike DotNetBar, where it chooses whether the image, the text or both are shown.
        ''' </summary>
        Public Property ButtonStyle As eButtonStyle

        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(ByVal value As Image)
                _image = value
                Changed()
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return _fore
            End Get
            Set(ByVal value As Color)
                _fore = value
                Changed()
            End Set
        End Property

        Public Property ItemAlignment As eItemAlignment
            Get
                Return _align
            End Get
            Set(ByVal value As eItemAlignment)
                _align = value
                Changed()
            End Set
        End Property

        ' A click opens the sub items instead of clicking the button part.
        Public Property AutoExpandOnClick As Boolean
            Get
                Return _expand
            End Get
            Set(ByVal value As Boolean)
                _expand = value
                Restructure()
            End Set
        End Property

        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(ByVal value As Boolean)
                _checked = value
                Changed()
                If value AndAlso Owner IsNot Nothing Then
                    For Each i In Owner.OfType(Of ButtonItem)()
                        If i IsNot Me AndAlso i.InGroupWith(Me) Then i.Checked = False
                    Next
                End If
            End Set
        End Property

        Friend Overridable Function InGroupWith(ByVal other As ButtonItem) As Boolean
            Return Not String.IsNullOrEmpty(OptionGroup) AndAlso OptionGroup = other.OptionGroup
        End Function

        Friend Overrides Sub OnClick()
            If Not String.IsNullOrEmpty(OptionGroup) Then Checked = True
        End Sub

        Friend Overrides Function ViewType(ByVal inMenu As Boolean) As Type
            If inMenu Then Return GetType(ToolStripMenuItem)
            If SubItems.Count = 0 Then Return GetType(ToolStripButton)
            Return If(_expand, GetType(ToolStripDropDownButton), GetType(ToolStripSplitButton))
        End Function

        Friend Overrides Sub ApplyTo(ByVal v As ToolStripItem)
            MyBase.ApplyTo(v)
            v.Image = _image
            v.ForeColor = _fore
            v.Alignment = If(_align = eItemAlignment.Far, ToolStripItemAlignment.Right, ToolStripItemAlignment.Left)
            If TypeOf v Is ToolStripButton Then CType(v, ToolStripButton).Checked = _checked
            If TypeOf v Is ToolStripMenuItem Then CType(v, ToolStripMenuItem).Checked = _checked
        End Sub
    End Class

    ' A ribbon tab: one tab of a ribbon is checked (selected) at a time.
    Public Class RibbonTabItem
        Inherits ButtonItem

        Private _bold As Boolean

        ''' <summary>
        ''' HotFontBold is only stored; the tab's text does not turn bold under the mouse here,
        ''' unlike DotNetBar.
        ''' </summary>
        Public Property HotFontBold As Boolean

        Public Property FontBold As Boolean
            Get
                Return _bold
            End Get
            Set(ByVal value As Boolean)
                _bold = value
                Changed()
            End Set
        End Property

        Public Sub [Select]()
            Checked = True
        End Sub

        Friend Overrides Function InGroupWith(ByVal other As ButtonItem) As Boolean
            Return TypeOf other Is RibbonTabItem
        End Function

        Friend Overrides Sub OnClick()
            Checked = True
        End Sub

        Friend Overrides Sub ApplyTo(ByVal v As ToolStripItem)
            MyBase.ApplyTo(v)
            v.Font = New Font(v.Font, If(_bold, FontStyle.Bold, FontStyle.Regular))
            v.BackColor = If(Checked, SystemColors.Window, Color.Empty)
        End Sub
    End Class

    Public Class LabelItem
        Inherits BaseItem

        Private _fore, _back As Color
        Private _width, _height As Integer
        Private _align As StringAlignment

        Public Event MouseEnter As EventHandler
        Public Event MouseLeave As EventHandler

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public Sub New(ByVal name As String, ByVal text As String)
            Me.New(name)
            Me.Text = text
        End Sub

        ''' <summary>
        ''' PaddingTop, PaddingLeft, BorderType and SingleLineColor are only stored and nothing
        ''' reads them, so the label draws no extra padding or border line, unlike DotNetBar, where
        ''' they set its inner spacing and its border.
        ''' </summary>
        Public Property PaddingTop As Integer
        Public Property PaddingLeft As Integer
        Public Property BorderType As eBorderType
        Public Property SingleLineColor As Color

        Public Property ForeColor As Color
            Get
                Return _fore
            End Get
            Set(ByVal value As Color)
                _fore = value
                Changed()
            End Set
        End Property

        Public Property BackColor As Color
            Get
                Return _back
            End Get
            Set(ByVal value As Color)
                _back = value
                Changed()
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return _width
            End Get
            Set(ByVal value As Integer)
                _width = value
                Changed()
            End Set
        End Property

        Public Property Height As Integer
            Get
                Return _height
            End Get
            Set(ByVal value As Integer)
                _height = value
                Changed()
            End Set
        End Property

        Public Property TextAlignment As StringAlignment
            Get
                Return _align
            End Get
            Set(ByVal value As StringAlignment)
                _align = value
                Changed()
            End Set
        End Property

        Friend Overrides Function ViewType(ByVal inMenu As Boolean) As Type
            Return If(inMenu, GetType(ToolStripMenuItem), GetType(ToolStripLabel))
        End Function

        Friend Overrides Sub ApplyTo(ByVal v As ToolStripItem)
            MyBase.ApplyTo(v)
            v.ForeColor = _fore
            v.BackColor = _back
            v.TextAlign = If(_align = StringAlignment.Center, ContentAlignment.MiddleCenter, ContentAlignment.MiddleLeft)
            If _width > 0 OrElse _height > 0 Then
                v.AutoSize = False
                v.Size = New Size(If(_width > 0, _width, v.Width), If(_height > 0, _height, v.Height))
            End If
        End Sub

        Friend Overrides Sub OnViewMouse(ByVal enter As Boolean)
            If enter Then RaiseEvent MouseEnter(Me, EventArgs.Empty) Else RaiseEvent MouseLeave(Me, EventArgs.Empty)
        End Sub
    End Class

    ' A combo box on a bar; its text changes raise ComboBoxTextChanged.
    Public Class ComboBoxItem
        Inherits BaseItem

        Private _width As Integer = 100

        Public Event ComboBoxTextChanged As EventHandler

        Public Sub New()
            ComboBoxEx = New Controls.ComboBoxEx
            AddHandler ComboBoxEx.TextChanged, Sub(s, e) RaiseEvent ComboBoxTextChanged(Me, e)
        End Sub

        Public ReadOnly Property ComboBoxEx As Controls.ComboBoxEx
        Public Property AlwaysShowCaption As Boolean

        Public Property ComboWidth As Integer
            Get
                Return _width
            End Get
            Set(ByVal value As Integer)
                _width = value
                Changed()
            End Set
        End Property

        Public ReadOnly Property Items As ComboBox.ObjectCollection
            Get
                Return ComboBoxEx.Items
            End Get
        End Property

        Public Shadows Property Text As String
            Get
                Return ComboBoxEx.Text
            End Get
            Set(ByVal value As String)
                ComboBoxEx.Text = value
            End Set
        End Property

        Public Property DropDownStyle As ComboBoxStyle
            Get
                Return ComboBoxEx.DropDownStyle
            End Get
            Set(ByVal value As ComboBoxStyle)
                ComboBoxEx.DropDownStyle = value
            End Set
        End Property

        Public Property SelectionStart As Integer
            Get
                Return ComboBoxEx.SelectionStart
            End Get
            Set(ByVal value As Integer)
                ComboBoxEx.SelectionStart = value
            End Set
        End Property

        Public Property SelectionLength As Integer
            Get
                Return ComboBoxEx.SelectionLength
            End Get
            Set(ByVal value As Integer)
                ComboBoxEx.SelectionLength = value
            End Set
        End Property

        Public ReadOnly Property Focused As Boolean
            Get
                Return ComboBoxEx.Focused
            End Get
        End Property

        Public Sub Focus()
            ComboBoxEx.Focus()
        End Sub

        Friend Overrides Function ViewType(ByVal inMenu As Boolean) As Type
            Return GetType(ToolStripControlHost)
        End Function

        Friend Overrides Function NewView(ByVal t As Type) As ToolStripItem
            Return New ToolStripControlHost(ComboBoxEx) With {.AutoSize = False}
        End Function

        Friend Overrides Sub ApplyTo(ByVal v As ToolStripItem)
            v.ToolTipText = Tooltip
            v.Available = Visible
            v.Width = _width
        End Sub
    End Class

End Namespace

Namespace DevComponents.DotNetBar.Controls

    ' The combo box of a ComboBoxItem. Wheel events reach handlers as HandledMouseEventArgs. A key
    ' reaches the form's KeyPreview once: Mono's combo box passes each key on, then hands it to its
    ' inner text box, whose preview would pass it a second time.
    Public Class ComboBoxEx
        Inherits ComboBox

        Protected Overrides Function ProcessKeyPreview(ByRef m As Message) As Boolean
            Return False
        End Function

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            If TypeOf e Is HandledMouseEventArgs Then
                MyBase.OnMouseWheel(e)
            Else
                MyBase.OnMouseWheel(New HandledMouseEventArgs(e.Button, e.Clicks, e.X, e.Y, e.Delta))
            End If
        End Sub
    End Class

End Namespace
