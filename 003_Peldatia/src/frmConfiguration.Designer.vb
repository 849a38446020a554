Imports DevComponents.DotNetBar

Partial Class frmConfiguration
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If OptSystem IsNot Nothing Then
                OptSystem.Dispose()
            End If
            If OptDicLibs IsNot Nothing Then
                OptDicLibs.Dispose()
            End If
            If OptSpeaker IsNot Nothing Then
                OptSpeaker.Dispose()
            End If
            If OptReg IsNot Nothing Then
                OptReg.Dispose()
            End If
            If OptShortCuts IsNot Nothing Then
                OptShortCuts.Dispose()
            End If
            If OptScreenKey IsNot Nothing Then
                OptScreenKey.Dispose()
            End If
            If OptMouse IsNot Nothing Then
                OptMouse.Dispose()
            End If
            If OptAutoUpdate IsNot Nothing Then
                OptAutoUpdate.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    '注意:  以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    Private Sub InitializeComponent()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.CtrlPanel = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'frmConfiguration
        '
        Me.BackColor = System.Drawing.Color.White
        '
        'Button1
        '
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Button1.Location = New System.Drawing.Point(415, 375)
        Me.Button1.Size = New System.Drawing.Size(96, 24)
        Me.Button1.Text = FrResource.GetText("BtnOk")
        Me.Button1.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.OK
        '
        'Button2
        '
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.Location = New System.Drawing.Point(520, 375)
        Me.Button2.Size = New System.Drawing.Size(96, 24)
        Me.Button2.Text = FrResource.GetText("BtnCancel")
        Me.Button2.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
        '
        'CtrlPanel
        '
        Me.CtrlPanel.Location = New System.Drawing.Point(150, 20)
        Me.CtrlPanel.Size = New System.Drawing.Size(480, 352)
        Me.CtrlPanel.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Top
        '
        'SideBar
        '
        Me.SideBar = New DevComponents.DotNetBar.SuperTabControl()
        Me.SideBar.Width = 220
        Me.SideBar.Dock = DockStyle.Left
        Me.SideBar.TabFont = SystemFonts.MessageBoxFont
        Me.SideBar.TabHorizontalSpacing = 20
        Me.SideBar.TabVerticalSpacing = 12
        Me.SideBar.SelectedTabFont = Me.SideBar.TabFont
        Me.SideBar.TabAlignment = eTabStripAlignment.Left
        Me.SideBar.ItemPadding = New DevComponents.DotNetBar.Padding(0, 6, 4, 4)
        Me.SideBar.ReorderTabsEnabled = False
        Me.SideBar.ControlBox.MenuBox.Visible = False
        Me.SideBar.TabStyle = eSuperTabStyle.Office2010BackstageBlue
        '
        'frmConfiguration
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(630, 415)
        Me.MinimumSize = Me.Size
        Me.Controls.Add(Me.CtrlPanel)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.SideBar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.Icon = FrResource.GetIcon("btnAbout.ico")
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = FrResource.GetText("Config.MainTitle")
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend Button2 As System.Windows.Forms.Button
    Friend WithEvents SideBar As DevComponents.DotNetBar.SuperTabControl
    Friend CtrlPanel As System.Windows.Forms.Panel
End Class
