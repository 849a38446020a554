Partial Class HZSearch
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents myTree As System.Windows.Forms.TreeView
    Friend WithEvents tbExp As System.Windows.Forms.TextBox

    Private Sub InitializeComponent()
        Me.myTree = New System.Windows.Forms.TreeView
        Me.tbExp = New System.Windows.Forms.TextBox
        Me.Splitter1 = New System.Windows.Forms.Splitter
        Me.SuspendLayout()
        '
        'myTree
        '
        Me.myTree.BackColor = System.Drawing.Color.LavenderBlush
        Me.myTree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.myTree.HideSelection = False
        Me.myTree.ImageIndex = -1
        Me.myTree.Location = New System.Drawing.Point(0, 0)
        Me.myTree.Name = "myTree"
        Me.myTree.SelectedImageIndex = -1
        Me.myTree.Size = New System.Drawing.Size(172, 232)
        Me.myTree.TabIndex = 0
        '
        'tbExp
        '
        Me.tbExp.Dock = System.Windows.Forms.DockStyle.Right
        Me.tbExp.Font = New System.Drawing.Font("SimSun", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.tbExp.Location = New System.Drawing.Point(176, 0)
        Me.tbExp.Multiline = True
        Me.tbExp.Name = "tbExp"
        Me.tbExp.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbExp.Size = New System.Drawing.Size(232, 232)
        Me.tbExp.TabIndex = 1
        Me.tbExp.Text = ""
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Splitter1.Location = New System.Drawing.Point(172, 0)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(4, 232)
        Me.Splitter1.TabIndex = 2
        Me.Splitter1.TabStop = False
        '
        'ChSearch
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(408, 232)
        Me.Controls.Add(Me.myTree)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.tbExp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ChSearch"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Liste des Caracteres Chinoises (Double-clique un caractère pour voir les définit" & _
            "ions)"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

#End Region

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        myConfig.FrmHz_Location = Me.Location
        myConfig.FrmHz_Size = Me.Size
        myConfig.FrmHz_ExpWidth = tbExp.Width
        MyBase.Dispose(disposing)
    End Sub

End Class
