' Backs up data to a dated file in a folder the user picks, or restores it from a file the user
' picks, handing the actual work to the CustomizeSQL instance given to the constructor. The form's
' DialogResult tells the caller the outcome: OK after a successful backup, Retry once a restore
' has been started. Any exception on either path is caught and shown in a message box with the
' error text.
Imports System.IO
Public Class frmBackup
    Inherits System.Windows.Forms.Form
    Private IsRegUser As Boolean
    Private mCustomizeClass As CustomizeSQL
    Private mConfig As Configuration
    Public Sub New(ByVal sender As CustomizeSQL, ByVal config As Configuration, ByVal isreg As Boolean)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        mCustomizeClass = sender
        mConfig = config
        IsRegUser = isreg
        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub btnBackup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBackup.Click
        Dim PeldatiaBak As String
        Try

            If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                PeldatiaBak = FolderBrowserDialog1.SelectedPath
                ' Gives names like "Peldatia_Backup_yyyy_MM_dd.EuBak", so there is one file
                ' per day.
                PeldatiaBak = System.IO.Path.Combine(PeldatiaBak, "Peldatia_AutoBackup.EuBak".Replace("AutoBackup", "Backup_" & Format(Now.Date, "yyyy_MM_dd")))
                ' Deleting an existing file of the same name means a second backup on the same day
                ' replaces the earlier one.
                If File.Exists(PeldatiaBak) Then File.Delete(PeldatiaBak)
                ' If PerformBackup returns False, the form stays open with no message and its
                ' DialogResult unchanged.
                If mCustomizeClass.PerformBackup(PeldatiaBak) Then
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK
                    MsgBox(FrResource.GetText("frmBackup.MsgOk") & PeldatiaBak, MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "法语助手 ")
                    Me.Close()
                End If

            End If
        Catch ex As Exception
            MsgBox(FrResource.GetText("frmBackup.Err1") & ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "法语助手 ")
        End Try
    End Sub

    Private Sub btnRestore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRestore.Click
        Try
            ' Unregistered users see a notice and the registration help, and never reach the file
            ' dialog.
            If IsRegUser = False Then
                MsgBox(FrResource.GetText("reg9"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "法语助手 ")
                SystemCtrl.showRegHelp(Me.Handle.ToInt32)
                Exit Sub
            End If
            OpenFileDialog1.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' DialogResult is set before PerformRestore runs, so it stays Retry even if the
                ' restore throws and the error message is shown.
                Me.DialogResult = System.Windows.Forms.DialogResult.Retry
                mCustomizeClass.PerformRestore(OpenFileDialog1.FileName)
                Return
            End If
        Catch ex As Exception
            MsgBox(FrResource.GetText("frmBackup.Err2") & ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "法语助手 ")
        End Try
    End Sub

End Class
