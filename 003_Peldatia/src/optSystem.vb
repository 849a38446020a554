''' <summary>
''' Edits five system and startup flags of the Configuration passed to the constructor. The Load
''' handler copies them into checkboxes, and UnloadMe writes the checkbox states back.
''' </summary>
Public Class optSystem
    Private Config As Configuration

    Public Sub New(ByVal _config As Configuration)
        MyBase.New()
        InitializeComponent()
        Config = _config
    End Sub

    Private Sub optSystem_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        With Config
            cbShowToolTip.Checked = .System_ShowToolTip
            cbCloseIsMinimize.Checked = .System_CloseIsMinimize
            cbRunMin.Checked = .System_RunMin
            cbShowNews.Checked = .System_Startup_ShowNews
            cbShowCusQod.Checked = .System_Startup_ShowCusQod
        End With
    End Sub
    ''' <summary>
    ''' Until this runs, toggled checkboxes leave Config unchanged. It writes back exactly the
    ''' fields that Load read.
    ''' </summary>
    Public Sub UnloadMe()
        With Config
            .System_ShowToolTip = cbShowToolTip.Checked
            .System_CloseIsMinimize = cbCloseIsMinimize.Checked
            .System_RunMin = cbRunMin.Checked
            .System_Startup_ShowNews = cbShowNews.Checked
            .System_Startup_ShowCusQod = cbShowCusQod.Checked
        End With
    End Sub
End Class
