' Options page that loads the auto-update switch from the per-user registry and proxy credentials
' from the shared Configuration, then writes both back when UnloadMe is called.
Option Strict On
Option Explicit On 
Public Class optAutoUpdate
    Private Config As Configuration
    Public Sub New(ByVal _config As Configuration)
        InitializeComponent()
        Config = _config
    End Sub

    Private Sub optAutoUpdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any stored value other than exactly "True", including the "False" default, selects
        ' Disable.
        If (CStr(SystemCtrl.RegReadData_User("Software\Francophonie\Peldatia\Update", "EnableAutoUpdte", "False")) = "True") Then
            rbEnable.Checked = True
        Else
            rbDisable.Checked = True

        End If
        tbUser.Text = Config.NET_Proxy_UserName
        tbPass.Text = Config.NET_Proxy_Password
    End Sub
    Public Sub UnloadMe()
        SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Update", "EnableAutoUpdte", rbEnable.Checked.ToString())
        ' The default web proxy gets new credentials only when the trimmed user name or the
        ' password changed.
        If (tbUser.Text.Trim() <> Config.NET_Proxy_UserName) OrElse (tbPass.Text <> Config.NET_Proxy_Password) Then
            Config.NET_Proxy_UserName = tbUser.Text.Trim()
            Config.NET_Proxy_Password = tbPass.Text
            System.Net.WebRequest.DefaultWebProxy.Credentials = New System.Net.NetworkCredential(Config.NET_Proxy_UserName, Config.NET_Proxy_Password)
        End If
    End Sub

End Class
