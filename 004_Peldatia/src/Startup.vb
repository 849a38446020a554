' Entry point that installs exception handlers, handles command-line arguments and starts the main
' form only when no running instance is found. Mouse-capture arguments send a custom message to
' the window returned by CheckRunOnce, and other arguments go to the dictionary-file check. Both
' exception handlers work the same way: they show a reporter dialog unless a user registry flag
' says not to. If that fails, they write a desktop log and exit.
Imports System
Imports System.Threading
Imports System.IO
Imports System.Windows.Forms

Module Startup
    Public Const START_ARGS_ENABLEMOUSE As String = "EnableMouseCap"
    Public Const START_ARGS_DISABLEMOUSE As String = "DisableMouseCap"

    <STAThread()> _
    Public Sub Main(ByVal Args() As String)
        AddHandler Application.ThreadException, AddressOf OnThreadException
        ' SetUnhandledExceptionMode throws if called after any control exists, so it runs here
        ' before any window is created.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
        Windows.Forms.Application.EnableVisualStyles()
        Dim hwnd As Integer = 0

        '二次启动部分
        For i As Integer = 0 To Args.Length - 1
            If Args(i) = START_ARGS_DISABLEMOUSE Then
                hwnd = SystemCtrl.CheckRunOnce(Nothing, "法语助手 ")
                ' 1024 is WM_USER, so the running instance receives WM_USER + 5 to disable and
                ' WM_USER + 4 to enable mouse capture.
                Const WM_MC_DISABLEMOUSE As Integer = 1024 + 5
                SystemCtrl.SendMessage(hwnd, WM_MC_DISABLEMOUSE, 0, 0)
            ElseIf Args(i) = START_ARGS_ENABLEMOUSE Then
                hwnd = SystemCtrl.CheckRunOnce(Nothing, "法语助手 ")
                Const WM_MC_ENABLEMOUSE As Integer = 1024 + 4
                SystemCtrl.SendMessage(hwnd, WM_MC_ENABLEMOUSE, 0, 0)
            Else
                ' Paths are compared in lower case; the file is opened by the path as given. A
                ' .quavefen file from outside both the dic folder and the user data folder opens
                ' the install dialog, and the process then ends without a main window.
                Dim szFile As String = Args(0).Trim(""""c)
                Dim arg1 As String = szFile.ToLower
                If arg1.EndsWith(".quavefen") Then
                    Dim szPath As String = IO.Path.GetDirectoryName(arg1)
                    If IO.File.Exists(szFile) AndAlso Not szPath = Peldatia.FrDataBase.FrDBConstants.ApplicationPath.ToLower & "\dic" AndAlso _
                        Not szPath = Peldatia.FrDataBase.FrDBConstants.myUserAppDataPath.ToLower Then
                        Dim frmA As New frmAddDict(szFile, Application.ExecutablePath, Nothing)
                        frmA.ShowDialog()
                        Return
                    End If
                End If
            End If
        Next

        ' hwnd is still 0 only when no mouse-capture argument was seen. Only a lookup result of -1
        ' starts FormMain, so any other value ends the process without a window.
        If hwnd = 0 Then
            hwnd = SystemCtrl.CheckRunOnce(Nothing, "法语助手 ")
        End If

        If hwnd = -1 Then
            Windows.Forms.Application.Run(New FormMain)
        End If
    End Sub

    Private Sub OnThreadException(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)
        Try
            ' ShowErrorDlg defaults to 0 when absent, and 0 shows the reporter. Any other value
            ' suppresses the dialog and the exception is otherwise ignored.
            Dim lShowErrroDlg As Integer = CType(SystemCtrl.RegReadData_User("Software\Francophonie\Peldatia\Miscellaneous", "ShowErrorDlg", 0), Integer)
            If lShowErrroDlg = 0 Then
                Dim fe As New frmErrorReporter(e.Exception.Message & vbCrLf & "StactTrace:" & vbCrLf & e.Exception.StackTrace)
                fe.ShowDialog()
            End If
        Catch ex As Exception
            ' Reached only if reading the flag or showing the dialog fails. The desktop log is
            ' overwritten on each run of this path, then the application exits. Failures here are
            ' swallowed.
            Try
                Dim str As StreamWriter = New StreamWriter(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "quavefen_error.log"))
                str.AutoFlush = True
                str.WriteLine(Date.Now.ToLongDateString)
                str.WriteLine(ex.Message & vbCrLf & ex.StackTrace)

                str.WriteLine(e.Exception.Message & vbCrLf & "StactTrace:" & vbCrLf & e.Exception.StackTrace)
                str.Close()
                MessageBox.Show("软件运行时遇到了一个兼容性问题，需要重新运行。已经将相关信息记录到桌面上的eudic_error文件中", "Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Application.Exit()
            Catch

            End Try
        Finally

        End Try
    End Sub


    Private Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Try
            Dim lShowErrroDlg As Integer = CType(SystemCtrl.RegReadData_User("Software\Francophonie\Peldatia\Miscellaneous", "ShowErrorDlg", 0), Integer)
            If lShowErrroDlg = 0 Then
                ' ExceptionObject is typed Object, so it is cast to Exception before its message
                ' and stack trace are read.
                Dim ex As Exception = CType(e.ExceptionObject, Exception)
                Dim fe As New frmErrorReporter(ex.Message & vbCrLf & "StactTrace:" & vbCrLf & ex.StackTrace)
                fe.ShowDialog()
            End If
        Catch ex As Exception
            Try
                Dim str As StreamWriter = New StreamWriter(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "quavefen_error.log"))
                str.AutoFlush = True
                str.WriteLine(Date.Now.ToLongDateString)
                str.WriteLine(ex.Message & vbCrLf & ex.StackTrace)
                Dim ex2 As Exception = CType(e.ExceptionObject, Exception)
                str.WriteLine(ex2.Message & vbCrLf & "StactTrace:" & vbCrLf & ex2.StackTrace)
                str.Close()
                MessageBox.Show("软件运行时遇到了一个兼容性问题，，需要重新运行。已经将相关信息记录到桌面上的eudic_error文件中", "Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Application.Exit()
            Catch

            End Try
        Finally

        End Try
    End Sub
End Module
