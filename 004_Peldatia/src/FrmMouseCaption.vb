' The mouse-over word capture and its pop-up (the [mouse popup] issue completes it). For now it
' holds what the main window calls: the pop-up window, the hot keys, the capture state shown in
' the tray and on the buttons, and the capture delay.
Public Class FrmMouseCaption
    Inherits Form

    ''' <summary>The pop-up that shows a captured word's explanation.</summary>
    Public Class CaptureWindow
        Inherits Form

        Public Sub New()
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            TopMost = True
        End Sub

        ''' <summary>Hides the pop-up (the main window moved or resized).</summary>
        Public Sub FormHidden()
            Hide()
        End Sub
    End Class

    Private mother As FormMain
    Public captureForm As New CaptureWindow
    Public myHotKey As SystemKeyHookClass
    Private captureTimer As New Timer

    Public Sub New(ByVal _mother As FormMain)
        mother = _mother
        ShowInTaskbar = False
        FormBorderStyle = FormBorderStyle.None
        Opacity = If(mother.myStatus.config.Mouse_Tansparent, 0.8, 0.99)
        myHotKey = New SystemKeyHookClass(Handle.ToInt32)
        SetCaptureDelay()
        ChangeMouseCapStatus()
    End Sub

    ''' <summary>Shows the pop-up again when it holds an explanation.</summary>
    Public Sub ShowAllForms()
        If captureForm.Controls.Count > 0 Then captureForm.Show()
    End Sub

    ''' <summary>Stops the capture and the hot keys (before exit or lock-out).</summary>
    Public Sub UnloadCapture()
        captureTimer.Stop()
        myHotKey.UnregisterAll()
        captureForm.Hide()
    End Sub

    ''' <summary>Applies Mouse_CapStatus: the tray icon and the main window's capture buttons follow it.</summary>
    Public Sub ChangeMouseCapStatus()
        mother.ChangeNotifyIconStatus()
        mother.ChangeBtnMouseAutoStatus(mother.myStatus.config.Mouse_CapStatus <> Configuration.MouseCapStatuses.Manual)
    End Sub

    Public Sub SetCaptureDelay()
        captureTimer.Interval = Math.Max(1, mother.myStatus.config.Mouse_CapDelay)
    End Sub
End Class
