Partial Class optDicLibs
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

    Friend WithEvents cbDicList As EXControls.EXListView
    Friend WithEvents Tabs As System.Windows.Forms.TabControl
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip

    Private Sub InitializeComponent()
        Me.cbDicList = New EXControls.EXListView
        Me.Tabs = New System.Windows.Forms.TabControl
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.Tabs.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '_____________________________________________________
        '
        '   optDicLibs
        '_____________________________________________________
        Me.Dock = DockStyle.Fill
        '_____________________________________________________
        '
        '   Tabs
        '_____________________________________________________
        Me.Tabs.HotTrack = True
        Me.Tabs.SelectedIndex = 0
        Me.Tabs.Dock = DockStyle.Fill
        Me.Tabs.TabPages.Add(FrResource.GetText("Config.DicLib.DicList"))
        Me.Tabs.TabPages.Add(FrResource.GetText("Config.DicLib.MouseList"))
        Me.Tabs.TabPages.Add(FrResource.GetText("Config.DicLib.DownloadList"))
        '_____________________________________________________
        '
        '   cbDicList
        '_____________________________________________________
        Me.cbDicList.BorderStyle = BorderStyle.None
        Me.cbDicList.Location = New Point(1, 50)
        Me.cbDicList.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.cbDicList.HeaderStyle = ColumnHeaderStyle.Nonclickable
        Dim t As New EXControls.EXColumnHeader(FrResource.GetText("Config.DicLib.Col1"), 40)
        Dim n As New EXControls.EXColumnHeader(FrResource.GetText("Config.DicLib.Col2"), 300)
        Dim v As New EXControls.EXColumnHeader("属性", 100)
        Me.cbDicList.Columns.Add(Nothing, 0)
        Me.cbDicList.Columns.Add(t)
        Me.cbDicList.Columns.Add(n)
        Me.cbDicList.Columns.Add(v)
        Me.cbDicList.SmallImageList = New ImageList
        Me.cbDicList.SmallImageList.ImageSize = New Size(24, 24)
        Me.cbDicList.SmallImageList.Images.Add(FrResource.GetImage("optDicLib1.png"))
        Me.cbDicList.SmallImageList.Images.Add(FrResource.GetImage("optDicLib2.png"))

        Dim btnUp As ToolStripButton
        Dim btnDown As ToolStripButton
        Dim btnInfo As ToolStripButton
        Dim btnInstall As ToolStripButton
        Dim btnDel As ToolStripButton
        Dim btnDownExtraRes As ToolStripButton
        Me.ToolStrip1.BackColor = Me.BackColor
        Me.ToolStrip1.Dock = DockStyle.None
        Me.ToolStrip1.GripStyle = ToolStripGripStyle.Hidden
        Me.ToolStrip1.Location = New Point(8, 24)
        Me.ToolStrip1.Size = New Size(460, 25)
        btnUp = New ToolStripButton(FrResource.GetText("Config.DicLib.btnUp"), FrResource.GetImage("mouse_up.png"), AddressOf Me.btnUp_Click)
        Me.ToolStrip1.Items.Add(btnUp)
        btnDown = New ToolStripButton(FrResource.GetText("Config.DicLib.btnDown"), FrResource.GetImage("mouse_down.png"), AddressOf Me.btnDown_Click)
        Me.ToolStrip1.Items.Add(btnDown)
        btnInfo = New ToolStripButton(FrResource.GetText("Config.DicLib.DicInfo"), FrResource.GetImage("btnHighLight.png"), AddressOf Me.ShowDicInfo)
        Me.ToolStrip1.Items.Add(btnInfo)
        Me.ToolStrip1.Items.Add(New ToolStripSeparator)
        btnInstall = New ToolStripButton(FrResource.GetText("Config.DicLib.Install"), FrResource.GetImage("rev_AddWordList.png"), AddressOf Me.InstallDic)
        Me.ToolStrip1.Items.Add(btnInstall)
        btnDel = New ToolStripButton(FrResource.GetText("Config.DicLib.Del"), FrResource.GetImage("btnDel.png"), AddressOf Me.DeleteDic)
        Me.ToolStrip1.Items.Add(btnDel)
        btnDownExtraRes = New ToolStripButton(FrResource.GetText("Config.DicLib.Download"), FrResource.GetImage("btnAddToStudyList.png"), AddressOf Me.DownloadExtraRes)
        Me.ToolStrip1.Items.Add(btnDownExtraRes)


        '_____________________________________________________
        '
        '   optDicLibs
        '_____________________________________________________
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.cbDicList)
        Me.Controls.Add(Me.Tabs)
        Me.Tabs.ResumeLayout(False)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

End Class
