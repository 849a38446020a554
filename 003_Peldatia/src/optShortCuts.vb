''' <summary>
''' Edits the shortcut settings of the Configuration passed to the constructor. The Load handler
''' copies four key bindings and the screen-key flag into the controls, and UnloadMe copies the
''' control values back.
''' </summary>
Public Class optShortCuts
    Private Config As Configuration

    Public Sub New(ByVal _config As Configuration)
        MyBase.New()
        InitializeComponent()
        Config = _config
    End Sub

    Private Sub optShortCuts_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        With Config
            tbMouseCaptionOnOFF.KeyData = .ShortCut_MouseCaptionOnOFF
            tbSpeak.KeyData = .ShortCut_Speak
            tbMiniMainFrm.KeyData = .ShortCut_MiniMainFrm
            tbAddToStudyList.KeyData = .ShortCut_AddToStudyList
            cbScreenKey.Checked = .ScreenKey_EnableShortCut
        End With
    End Sub
    ''' <summary>
    ''' Edits reach Config only through this call, which writes back the same five fields that Load
    ''' read.
    ''' </summary>
    Public Sub UnloadMe()
        With Config
            .ShortCut_MouseCaptionOnOFF = tbMouseCaptionOnOFF.KeyData
            .ShortCut_Speak = tbSpeak.KeyData
            .ShortCut_MiniMainFrm = tbMiniMainFrm.KeyData
            .ShortCut_AddToStudyList = tbAddToStudyList.KeyData
            .ScreenKey_EnableShortCut = cbScreenKey.Checked
        End With
    End Sub
End Class
