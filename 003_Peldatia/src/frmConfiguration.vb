' Builds the settings dialog, with a side bar of eight tabs where each tab shows its own options
' panel in CtrlPanel. Each panel is created the first time its tab is chosen, kept in a field, and
' reused on later visits. All panels are handed configtmp, so their edits build up in one working
' configuration. On confirm, every panel that was created is unloaded, configtmp is copied into
' Config, and the dialog result is set to OK.
Imports DevComponents.DotNetBar

Public Class frmConfiguration
    Inherits Form

    ''' <summary>
    ''' Used by the speech panel. It stays Nothing unless a caller passes one in or the speech tab
    ''' is opened.
    ''' </summary>
    Private TTS As SpeechClass
    ''' <summary>
    ''' When this is Nothing, choosing the dictionary tab leaves the panel area empty.
    ''' </summary>
    Dim DicLibFetch As FrDataBase.DicLibsWindows
    ''' <summary>
    ''' Only set when a start tab is chosen in CreateSidear; it holds the panel placed in CtrlPanel
    ''' there.
    ''' </summary>
    Dim CurrentPanel As UserControl

    Dim Config As Configuration
    ''' <summary>
    ''' The working configuration that every options panel reads and edits; Button1_Click copies it
    ''' into Config.
    ''' </summary>
    Dim configtmp As Configuration

#Region " 初始化 "
    ''' <summary>
    ''' 创建窗体
    ''' </summary>
    ''' <param name="_config">包含配置信息的对象引用</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal _config As Configuration, ByVal _DicLibFetch As FrDataBase.DicLibsWindows)
        ' Passes Nothing for the voice object and the start tab, so no start tab matches and the
        ' dialog opens without a preset panel.
        Me.New(_config, _DicLibFetch, Nothing, Nothing)
    End Sub
    Public Sub New(ByVal _config As Configuration, _
                   ByVal _DicLibFetch As FrDataBase.DicLibsWindows, _
                   ByVal _tts As SpeechClass, _
                   ByVal LoadTab As String)
        Config = _config
        configtmp = New Configuration
        ' This replaces the object made on the line above, so configtmp starts out as the caller's
        ' _config.
        configtmp = _config
        DicLibFetch = _DicLibFetch
        If (_tts IsNot Nothing) Then
            TTS = _tts
        End If
        InitializeComponent()
        CreateSidear(LoadTab)
    End Sub
#End Region

#Region " Controls define "
    Private OptSystem As optSystem
    Private OptDicLibs As optDicLibs
    Private OptSpeaker As optSpeaker
    Private OptReg As optReg
    Private OptShortCuts As optShortCuts
    Private OptScreenKey As optScreenKey
    Private OptMouse As optMouse
    Private OptAutoUpdate As optAutoUpdate
#End Region

#Region " Tab control "
    ''' <summary>
    ''' Fields still Nothing belong to tabs that were never opened, so only panels that were built
    ''' get unloaded.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' 解雇 user control
        If OptSystem IsNot Nothing Then
            OptSystem.UnloadMe()
        End If
        If OptDicLibs IsNot Nothing Then
            OptDicLibs.UnLoadMe()
        End If
        If OptSpeaker IsNot Nothing Then
            OptSpeaker.UnloadMe()
        End If
        If OptShortCuts IsNot Nothing Then
            OptShortCuts.UnloadMe()
        End If
        If OptScreenKey IsNot Nothing Then
            OptScreenKey.UnloadMe()
        End If
        If OptMouse IsNot Nothing Then
            OptMouse.UnloadMe()
        End If
        If OptAutoUpdate IsNot Nothing Then
            OptAutoUpdate.UnloadMe()
        End If

        ' Disposing CtrlPanel also disposes the panel it holds at that moment.
        CtrlPanel.Dispose()

        Me.Config = Me.configtmp
        ' Setting DialogResult closes a form shown with ShowDialog and returns OK to the caller.
        Me.DialogResult = DialogResult.OK
    End Sub
    Private Sub CreateSidear(ByVal LoadTab As String)
        ' The Name given to each tab is the key that SideBar_SelectedTabChanged matches. The order
        ' of Tabs.Add sets the order shown in the side bar.
        Dim osystem, oDicLibs, oSpeaker, oReg, oshortcuts, oscreenkey, oMouse, oAutoUpt As SuperTabItem
        osystem = New SuperTabItem
        osystem.Name = "btnSystem"
        osystem.Text = FrResource.GetText("Config.System.Name")
        SideBar.Tabs.Add(osystem)

        oDicLibs = New SuperTabItem
        oDicLibs.Name = "btnDicLibs"
        oDicLibs.Text = FrResource.GetText("Config.DicLib.Name")
        SideBar.Tabs.Add(oDicLibs)

        oSpeaker = New SuperTabItem
        oSpeaker.Name = "btnSpeak"
        oSpeaker.Text = FrResource.GetText("Config.Speech.Name")
        SideBar.Tabs.Add(oSpeaker)

        oMouse = New SuperTabItem
        oMouse.Name = "btnMouse"
        oMouse.Text = FrResource.GetText("Config.Mouse.Name")
        SideBar.Tabs.Add(oMouse)

        oAutoUpt = New SuperTabItem
        oAutoUpt.Name = "btnUpdate"
        oAutoUpt.Text = FrResource.GetText("Config.AutoUpt.Name")
        SideBar.Tabs.Add(oAutoUpt)

        oshortcuts = New SuperTabItem
        oshortcuts.Name = "btnShortCuts"
        oshortcuts.Text = FrResource.GetText("Config.ShortCut.Name")
        SideBar.Tabs.Add(oshortcuts)

        oscreenkey = New SuperTabItem
        oscreenkey.Name = "btnScreenKey"
        oscreenkey.Text = FrResource.GetText("Config.FrKey.Name")
        SideBar.Tabs.Add(oscreenkey)

        oReg = New SuperTabItem
        oReg.Name = "btnReg"
        oReg.Text = FrResource.GetText("Config.Cus.Name")
        SideBar.Tabs.Add(oReg)

        ' Only "btnUpdate", "btnMouse" and "btnDicLibs" preselect a tab; any other value leaves
        ' the side bar's default selection.
        If LoadTab = "btnUpdate" Then
            ' The panel is stored in its field before RaiseClick, so if the selection handler runs
            ' it finds the field set and reuses this same instance.
            OptAutoUpdate = New optAutoUpdate(configtmp)
            CurrentPanel = OptAutoUpdate
            oAutoUpt.RaiseClick()
            ' The area is cleared and filled again here, so it shows CurrentPanel whatever the
            ' selection handler did.
            CtrlPanel.Controls.Clear()
            CtrlPanel.Controls.Add(CurrentPanel)
            Exit Sub
        End If
        If LoadTab = "btnMouse" Then
            OptMouse = New optMouse(configtmp)
            CurrentPanel = OptMouse
            oMouse.RaiseClick()
            CtrlPanel.Controls.Clear()
            CtrlPanel.Controls.Add(CurrentPanel)
            Exit Sub
        End If
        If LoadTab = "btnDicLibs" Then
            OptDicLibs = New optDicLibs(configtmp, DicLibFetch, Me)
            CurrentPanel = OptDicLibs
            oDicLibs.RaiseClick()
            ' Opens the third inner tab of the dictionary panel; SelectedIndex counts from zero.
            OptDicLibs.Tabs.SelectedIndex = 2
            CtrlPanel.Controls.Clear()
            CtrlPanel.Controls.Add(CurrentPanel)
            Exit Sub
        End If
    End Sub
    Private Sub SideBar_SelectedTabChanged(ByVal sender As Object, ByVal e As SuperTabStripSelectedTabChangedEventArgs) Handles SideBar.SelectedTabChanged
        ' Clearing first means only the newly chosen panel is shown. Panels kept in fields are not
        ' disposed by this step, so their edits survive tab switches.
        CtrlPanel.Controls.Clear()
        Select Case e.NewValue.Name
            Case "btnSystem"
                If OptSystem Is Nothing Then
                    OptSystem = New optSystem(configtmp)
                End If
                CtrlPanel.Controls.Add(OptSystem)
            Case "btnDicLibs"
                If DicLibFetch IsNot Nothing Then
                    If OptDicLibs Is Nothing Then
                        OptDicLibs = New optDicLibs(configtmp, DicLibFetch, Me)
                    End If
                    CtrlPanel.Controls.Add(OptDicLibs)
                End If

            Case "btnSpeak"
                If TTS Is Nothing Then
                    ' Made only when no voice object was passed to the constructor. Speed and
                    ' volume come from configtmp, so they follow any values already edited in it.
                    TTS = New SpeechClass("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\Voices\Tokens\FRTTS", configtmp.Speak_SpeechSpeed, configtmp.Speak_Volume)
                End If
                If OptSpeaker Is Nothing Then
                    OptSpeaker = New optSpeaker(configtmp, TTS)

                End If
                CtrlPanel.Controls.Add(OptSpeaker)

            Case "btnReg"
                If OptReg Is Nothing Then
                    OptReg = New optReg(configtmp)
                End If
                CtrlPanel.Controls.Add(OptReg)

            Case "btnShortCuts"
                If OptShortCuts Is Nothing Then
                    OptShortCuts = New optShortCuts(configtmp)
                End If
                CtrlPanel.Controls.Add(OptShortCuts)
            Case "btnScreenKey"
                If OptScreenKey Is Nothing Then
                    OptScreenKey = New optScreenKey(configtmp)
                End If
                CtrlPanel.Controls.Add(OptScreenKey)
            Case "btnMouse"
                If OptMouse Is Nothing Then
                    OptMouse = New optMouse(configtmp)
                End If
                CtrlPanel.Controls.Add(OptMouse)
            ' A tab name not listed here leaves the panel area empty after the clear above.
            Case "btnUpdate"
                If OptAutoUpdate Is Nothing Then
                    OptAutoUpdate = New optAutoUpdate(configtmp)
                End If
                CtrlPanel.Controls.Add(OptAutoUpdate)
        End Select
    End Sub
#End Region

End Class
