' Shows an error text with environment details appended, and lets the user send that text with an
' email address through SystemCtrl.SendWebReport, close only the dialog, or also close the main
' form. The constructor builds the report once, so any edits the user makes in TextBox1 are what
' gets sent.
Imports System
Imports System.Text
Public Class frmErrorReporter
    ''' <summary>
    ''' On success the dialog closes; on failure it stays open with the text intact, so the user can
    ''' retry.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        If SystemCtrl.SendWebReport(Me.TextBox1.Text, TbEmail.Text) Then
            MsgBox("消息发送成功，我们会尽快分析解决，必要时我们会通过E-mail询问出错的详细情况。", MsgBoxStyle.Information, Text)
            Me.Close()
        Else
            MsgBox(FrResource.GetText("Update_DownloadFail"), MsgBoxStyle.Critical, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Closes this dialog first, then has SystemCtrl close the main form.
    ''' </summary>
    Private Sub ButtonExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonExit.Click
        Me.Close()
        SystemCtrl.CloseMainForm()
    End Sub

    Private Sub ButtonIgnor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonIgnor.Click
        Me.Close()
    End Sub

    Public Sub New(ByVal ex As String)
        ' Set before InitializeComponent, so the designer-built controls start from the system
        ' message-box font.
        Me.Font = SystemFonts.MessageBoxFont

        InitializeComponent()

        Me.Label1.Text = FrResource.GetText("ErrReport_0")

        ' Example: ex "Null ref" gives "ERROR_DETAIL:", a line break, "Null ref", a line break,
        ' then the environment block.
        TextBox1.Text = "ERROR_DETAIL:" + vbCrLf + ex + vbCrLf + GetEnvirementDetail()
    End Sub

    ''' <summary>
    ''' Each field is read in its own Try, so a failing source only adds an exception line and the
    ''' rest are still gathered; the outer Try catches anything else, so whatever was appended is
    ''' returned.
    ''' </summary>
    Private Function GetEnvirementDetail() As String
        Dim strb As New StringBuilder
        Try

            Try
                strb.AppendLine("------------------------------------------------------------------------------")
                strb.AppendLine("Software Version: " + System.Windows.Forms.Application.ProductVersion)
            Catch ex As Exception
                strb.AppendLine(" --- Exception while get AppVersion--" + ex.Message)
            End Try
            Try
                strb.AppendLine("TimeOfCrash: " + DateTime.Now.ToString())
            Catch ex As Exception
                strb.AppendLine("--- Exception while populating timeOfCrash: " + ex.ToString())
            End Try
            Try
                strb.AppendLine("osVersion: " + Environment.OSVersion.VersionString)
            Catch ex As Exception
                strb.AppendLine("--- Exception while populating osVersion: " + ex.ToString())
            End Try
            Try
                strb.AppendLine("MachineCode: " + SystemCtrl.getMachineCode)
            Catch ex As Exception
                strb.AppendLine("--- Exception while populating MachineCode: " + ex.ToString())
            End Try
            Try
                ' Missing values fall back to the given defaults; serial and date share one
                ' RegCode entry, joined by a line break.
                Dim strtemp As String = CStr(SystemCtrl.RegReadData_User("Software\Francophonie\Peldatia\Customer Info", "SerialCode", "未注册"))
                strtemp = strtemp + vbCrLf + CStr(SystemCtrl.RegReadData_User("Software\Francophonie\Peldatia\Customer Info", "regDate", ""))
                strb.AppendLine("RegCode: " + strtemp)
            Catch ex As Exception
                strb.AppendLine("--- Exception while populating RegCode: " + ex.ToString())
            End Try
            Try
                strb.AppendLine("Net Fx Version: " + Environment.Version.ToString())
            Catch ex As Exception
                strb.AppendLine("--- Exception while populating Net Fx Version: " + ex.ToString())
                strb.AppendLine("------------------------------------------------------------------------------")
            End Try

        Catch ex As Exception
            strb.AppendLine("Exception while gathering app and system info: " + ex.ToString())
        End Try

        Return strb.ToString
    End Function

    Private Sub cbHideError_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbHideError.CheckedChanged
        If Me.cbHideError.Checked Then
            ' Stores 1 when checked and 0 when unchecked, on every toggle.
            SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Miscellaneous", "ShowErrorDlg", 1)
        Else
            SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Miscellaneous", "ShowErrorDlg", 0)
        End If
    End Sub
End Class
