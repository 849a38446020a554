' Handles product registration for the current machine. A code typed into t1 takes one of two
' paths: one starting with "0" that passes the license check is saved and exchanged online for a
' registration key, and any other code is checked directly against the machine code. Both paths
' end in WriteRegSuccessInfo, which records the key and closes the main form. myMachineCode is
' read once in the constructor and is later stored with the key.
Imports libc.FrConst
Imports libc.SystemCtrl
Imports Microsoft.Win32

Public Class frmREG
    Dim myMachineCode As String

    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        myMachineCode = SystemCtrl.getMachineCode
        ' When the machine code comes back as all zeros, the form warns, disables itself and
        ' closes.
        If myMachineCode = "00000000" Then
            MsgBox(FrResource.GetText("reg2"), MsgBoxStyle.Exclamation, "法语助手 ")
            Me.Enabled = False
            Me.Close()
        End If
        Label1.Text &= myMachineCode
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOK.Click
        Dim myRegCode As String = t1.Text
        ' A code needs both the leading "0" and a passing license check to take the online path;
        ' anything else is treated as a registration key.
        If myRegCode.StartsWith("0") AndAlso SystemCtrl.ValidLicenseCode(myRegCode) Then
            SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "LicenseCode", myRegCode)

            ' The saved license code is replaced by the key returned online, which must be exactly
            ' 23 characters long to be accepted.
            myRegCode = SystemCtrl.GetREGKeyOnline(myRegCode, False)
            If myRegCode = Nothing OrElse myRegCode.Length <> 23 Then
                MsgBox(FrResource.GetText("reg6"), MsgBoxStyle.Critical, "法语助手 ")
                Me.Close()
                Exit Sub
            End If
            WriteRegSuccessInfo(myRegCode)
        Else
            ' The key is accepted if it matches either the freshly read machine code or the code
            ' from getDiffMachineCode.
            If SystemCtrl.CheckREGKey(SystemCtrl.getMachineCode, myRegCode) OrElse SystemCtrl.CheckREGKey(SystemCtrl.getDiffMachineCode(myMachineCode), myRegCode) Then
                WriteRegSuccessInfo(myRegCode)
            Else
                MsgBox(FrResource.GetText("reg6"), MsgBoxStyle.Critical, FrResource.GetText("reg0"))
            End If
        End If

        Me.Close()
    End Sub

    Private Sub WriteRegSuccessInfo(ByVal SerialCode As String)

        Try
            Dim i As Integer
            Dim temp As String
            ' Earlier keys are kept rather than overwritten. Each new key goes into the first
            ' empty value among SerialCode, SerialCode1, SerialCode2 and so on. For example, with
            ' SerialCode and SerialCode1 already set, the key is written to SerialCode2.
            temp = CType(SystemCtrl.RegReadData_User("Software\Francophonie\Peldatia\Customer Info", "SerialCode", ""), String)
            If temp = "" Then
                SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "SerialCode", SerialCode)
            Else
                i = 1
                Do
                    temp = CType(SystemCtrl.RegReadData_User("Software\Francophonie\Peldatia\Customer Info", "SerialCode" & i.ToString, ""), String)
                    ' The loop stops right after the empty slot has been filled, so exactly one
                    ' value is written.
                    If temp = "" Then
                        SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "SerialCode" & i.ToString, SerialCode)
                    End If
                    i += 1
                Loop Until temp = ""
            End If

            SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "MachineCode", myMachineCode)
            SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "TimesLeft3", 820711)
            SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Customer Info", "regDate", Now.ToString)

            MsgBox(FrResource.GetText("reg4"), MsgBoxStyle.Information, FrResource.GetText("reg0"))
            SystemCtrl.CloseMainForm()
            Me.DialogResult = Windows.Forms.DialogResult.Yes
        Catch ex As Exception
            ' Any failure while writing the registry values ends up here, and the dialog result is
            ' left unchanged.
            MsgBox(FrResource.GetText("r"), MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub Button1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Label4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label4.Click
        SystemCtrl.showRegHelp(Me.Handle.ToInt32)

    End Sub

    Private Sub Label5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label5.Click
        SystemCtrl.showBuyCDHelp(Me.Handle.ToInt32)
    End Sub

    Private Sub frmREG_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim myRegCode As String = CType(SystemCtrl.RegReadData_User("Software\Francophonie\Peldatia\Customer Info", "LicenseCode", ""), String)
        ' A license code saved by an earlier online attempt is put back into t1, and the button
        ' text changes to the activate wording.
        If myRegCode <> Nothing Then
            t1.Text = myRegCode
            BtnOK.Text = FrResource.GetText("frmReg.Activate")
        End If
    End Sub

    Private Sub lbProxy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbProxy.Click
        Dim config As Configuration
        Configuration.LoadConfiguration(config)
        Dim fConfig As New frmConfiguration(config, Nothing, Nothing, "btnUpdate")
        If fConfig.ShowDialog = DialogResult.OK Then
            ' Proxy credentials are applied to the process-wide default web proxy only when a user
            ' name is set.
            If config.NET_Proxy_UserName <> Nothing Then
                Dim nc As New System.Net.NetworkCredential(config.NET_Proxy_UserName, config.NET_Proxy_Password)
                System.Net.WebRequest.DefaultWebProxy.Credentials = nc
            End If
            Configuration.SaveConfiguration(config)
        End If
    End Sub

    Private Sub t1_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles t1.KeyPress
        e.KeyChar = Char.ToUpper(e.KeyChar)
        ' Letters are uppercased and "O" becomes zero, so a typed letter O at the start still
        ' matches the StartsWith("0") test.
        If e.KeyChar = "O"c Then e.KeyChar = "0"c
    End Sub
End Class
