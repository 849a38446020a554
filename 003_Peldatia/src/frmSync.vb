' Runs a login-then-sync exchange through a SyncManager and reports the outcome as the form's
' DialogResult. The Start button writes the typed name and the password choice into the shared
' Configuration. StartSync then logs in when the stored token, user id or name does not match;
' otherwise it syncs directly. A successful login saves the configuration and calls StartSync
' again, so a sync follows the login. Each completion handler shows a message unless
' supressAlertDialog is set.
Imports Peldatia.SpeechCore

Public Class frmSync
    Inherits System.Windows.Forms.Form

    Private IsRegUser As Boolean
    Private mCustomizeClass As CustomizeSQL
    Private _config As Configuration
    ''' <summary>
    ''' Close sets this, so completions that arrive after the user has closed the form stay silent.
    ''' </summary>
    Public supressAlertDialog As Boolean = False
    ''' <summary>
    ''' The result stays Cancel until SyncCompleted reports success.
    ''' </summary>
    Sub New(ByVal sender As CustomizeSQL, ByVal config As Configuration, ByVal isReg As Boolean)
        mCustomizeClass = sender
        _config = config
        IsRegUser = isReg
        ' 此调用是 Windows 窗体设计器所必需的。
        Me.DialogResult = DialogResult.Cancel
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub
    ''' <summary>
    ''' StartSync creates this on first use and reuses it afterwards.
    ''' </summary>
    Private syncMng As SyncManager

    Private Sub frmSync_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        tbUser.Text = _config.Sync_UserName
        tbPass.Text = _config.Sync_Pass
        ' Setting Checked raises CheckStateChanged, which writes the same value back for
        ' registered users.
        cbSavePass.Checked = _config.Sync_SavePass
    End Sub

    Private Sub StartSync()
        If syncMng Is Nothing Then
            syncMng = New SyncManager(mCustomizeClass, _config)
            AddHandler syncMng.LoginCompleted, AddressOf AsyncLoginCompleted
            AddHandler syncMng.SyncCompleted, AddressOf SyncCompleted
        End If

        ' Reuses one SyncManager per form (its handlers attached once) and drops any pending
        ' request before a new login or sync starts.
        syncMng.CancelAllRequest()

        ' The name check trims the box, so " bob " typed against a stored "bob" counts as the same
        ' account and goes straight to DoSync.
        If String.IsNullOrEmpty(_config.Sync_Token) OrElse _
                String.IsNullOrEmpty(_config.Sync_UserId) OrElse _
                _config.Sync_UserName <> tbUser.Text.Trim() Then
            syncMng.DoLogin(tbUser.Text, tbPass.Text)
        Else
            syncMng.DoSync()
        End If
    End Sub

    Private Sub AsyncLoginCompleted(ByVal success As Boolean, ByVal err As String)
        If success Then
            _config.Sync_UserName = tbUser.Text
            If _config.Sync_SavePass Then
                _config.Sync_Pass = tbPass.Text
            Else
                _config.Sync_Pass = String.Empty
            End If
            Configuration.SaveConfiguration(_config)

            ' This second call cancels leftover requests; once the token and user id are filled,
            ' it takes the sync branch.
            StartSync()
        Else
            If Not supressAlertDialog Then
                ' Invoke runs the message box on the form's UI thread, since these handlers may be
                ' raised from another thread.
                Invoke(New MessageBoxShow(AddressOf MessageBoxShow_F), "登录失败，密码错误。")
            End If
            Me.DialogResult = DialogResult.Cancel

        End If
    End Sub

    Private Delegate Sub MessageBoxShow(ByVal msg As String)
    Private Sub MessageBoxShow_F(ByVal msg As String)
        MessageBox.Show(msg, "提示信息", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub SyncCompleted(ByVal success As Boolean, ByVal err As String)
        If success Then
            If Not supressAlertDialog Then
                Invoke(New MessageBoxShow(AddressOf MessageBoxShow_F), FrResource.GetText("frmSync.MsgSuccess"))
            End If
            ' When the form is shown with ShowDialog, assigning DialogResult closes it.
            Me.DialogResult = DialogResult.OK
        Else
            If Not supressAlertDialog Then
                Invoke(New MessageBoxShow(AddressOf MessageBoxShow_F), FrResource.GetText("frmSync.ErrGeneral"))
            End If
            Me.DialogResult = DialogResult.Cancel
        End If
    End Sub


    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        ' A changed name clears the token and resets the customization's last sync time to a fixed
        ' value, so the next run starts over for the new account.
        If tbUser.Text.Trim() <> _config.Sync_UserName Then
            _config.Sync_UserName = tbUser.Text.Trim()
            ' The old account's token goes, so StartSync logs the new name in.
            _config.Sync_Token = String.Empty
            mCustomizeClass.Sync_LastSyncTime = 125911296000000000L
        End If
        If _config.Sync_SavePass Then
            _config.Sync_Pass = tbPass.Text.Trim()
        Else
            _config.Sync_Pass = String.Empty
        End If


        ' The name and password changes above are already applied here, but an unregistered user
        ' only gets registration help and the button stays enabled.
        If Not IsRegUser Then

            MsgBox(FrResource.GetText("reg9"), MsgBoxStyle.Information, "法语助手 ")
            SystemCtrl.showRegHelp(Me.Handle.ToInt32)
            Return
        End If

        btnStart.Text = "正在同步..."
        lbProgress.Visible = True
        progressBar.Visible = True
        LinkRegNew.Visible = False
        ' Disabling the button stops a second click from starting overlapping runs; nothing in
        ' this form enables it again.
        btnStart.Enabled = False

        StartSync()

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        supressAlertDialog = True
        Me.DialogResult = DialogResult.Cancel
    End Sub
    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkRegNew.LinkClicked
        SystemCtrl.ShellStart("http://www.dictionary.example/NewAccount.aspx")
    End Sub

    Private Sub cbSave_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbSavePass.CheckStateChanged
        ' Only registered users can change whether the password is saved.
        If IsRegUser Then
            _config.Sync_SavePass = cbSavePass.Checked
        End If
    End Sub
End Class
