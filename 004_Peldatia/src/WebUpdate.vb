' The update check: the product site's update/info.aspx answers "name=value" lines (version,
' dicversion, url, notes); FrmWebUpdate shows them and downloads the installer.
Imports System.Threading

Public Class WebUpdate
    Public Const InfoUrl As String = "http://www.dictionary-site.example/update/info.aspx"
    ''' <summary>Where the downloaded installer is kept until it runs.</summary>
    Public Shared LocalExeUpdateFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "PeldatiaSetup.exe")

    Public CurrentDicVer As String
    Public NewVersion As String
    Public NewDicVersion As String
    Public SetupUrl As String
    Public Notes As String

    ''' <summary>Raised on a worker thread when the check ends.</summary>
    Public Event OnGetInfoFinished(ByVal UpdateExist As Boolean)

    Public Sub StartGetInfo()
        Dim t As New Thread(Sub() RaiseEvent OnGetInfoFinished(GetInfo()))
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>Reads the site's update info and records the month of the check; True when the program or the dictionary is newer there.</summary>
    Public Function GetInfo() As Boolean
        Dim s As String = DownloadWebDataString(InfoUrl)
        If s = "" Then Return False
        For Each line As String In s.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim i As Integer = line.IndexOf("="c)
            If i < 0 Then Continue For
            Dim v As String = line.Substring(i + 1).Trim
            Select Case line.Substring(0, i).Trim
                Case "version" : NewVersion = v
                Case "dicversion" : NewDicVersion = v
                Case "url" : SetupUrl = v
                Case "notes" : Notes = v
            End Select
        Next
        RegWriteData_User("Software\Francophonie\Peldatia\Update", "LastMonth", Now.Month)
        Dim newer As Boolean = NewVersion IsNot Nothing AndAlso New Version(NewVersion) > GetType(WebUpdate).Assembly.GetName.Version
        Return newer OrElse Val(NewDicVersion) > Val(CurrentDicVer)
    End Function

    ''' <summary>Downloads the installer to LocalExeUpdateFile.</summary>
    Public Sub Download()
        Using wc As New Net.WebClient()
            wc.DownloadFile(SetupUrl, LocalExeUpdateFile)
        End Using
    End Sub
End Class

''' <summary>
''' Shows the available update. OK: the installer is downloaded and ready; Retry: open the proxy
''' settings; Cancel: nothing.
''' </summary>
Public Class FrmWebUpdate
    Inherits Form

    Private upd As New WebUpdate
    Private lbInfo As New Label
    Private WithEvents btnDownload As New Button
    Private WithEvents btnProxy As New Button
    Private btnCancel As New Button

    Public Sub New(ByVal dicVersion As String)
        upd.CurrentDicVer = dicVersion
        Text = "在线升级"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(400, 170)
        lbInfo.Bounds = New Rectangle(12, 12, 376, 110)
        btnDownload.Text = "下载并安装"
        btnDownload.Bounds = New Rectangle(12, 132, 110, 26)
        btnProxy.Text = "代理设置"
        btnProxy.Bounds = New Rectangle(188, 132, 100, 26)
        btnCancel.Text = "关闭"
        btnCancel.Bounds = New Rectangle(294, 132, 94, 26)
        btnCancel.DialogResult = DialogResult.Cancel
        CancelButton = btnCancel
        Controls.AddRange({lbInfo, btnDownload, btnProxy, btnCancel})
    End Sub

    Private Sub FrmWebUpdate_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        lbInfo.Text = "正在检查更新…"
        Refresh()
        If upd.GetInfo() Then
            lbInfo.Text = "发现新版本 " & upd.NewVersion & "（词库 " & upd.NewDicVersion & "）" & vbCrLf & vbCrLf & upd.Notes
        ElseIf upd.NewVersion Is Nothing Then
            lbInfo.Text = "无法连接升级服务器，请检查网络或代理设置。"
            btnDownload.Enabled = False
        Else
            lbInfo.Text = "您使用的已经是最新版本。"
            btnDownload.Enabled = False
        End If
    End Sub

    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        Try
            lbInfo.Text = "正在下载…"
            Refresh()
            upd.Download()
            DialogResult = DialogResult.OK
        Catch ex As Exception
            lbInfo.Text = "下载失败：" & ex.Message
        End Try
    End Sub

    Private Sub btnProxy_Click(sender As Object, e As EventArgs) Handles btnProxy.Click
        DialogResult = DialogResult.Retry
    End Sub
End Class
