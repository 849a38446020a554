' Stand-in for the Windows 7 taskbar library (Windows7.DesktopIntegration): plain, since there is
' no Windows taskbar here. It keeps what it is given and shows nothing.
Namespace Windows7.DesktopIntegration

    Public NotInheritable Class Windows7Taskbar
        ' A registered-message number no ordinary window message uses.
        Public Shared ReadOnly TaskbarButtonCreatedMessage As UInteger = &HC000UI

        Private Shared appId As String

        Public Shared Sub SetCurrentProcessAppId(ByVal appId As String)
            Windows7Taskbar.appId = appId
        End Sub

        Public Shared Sub SetTaskbarOverlayIcon(ByVal hwnd As IntPtr, ByVal icon As Icon, ByVal description As String)
        End Sub
    End Class

    Public Interface IJumpListTask
    End Interface

    Public Class ShellLink
        Implements IJumpListTask

        Public Property Path As String
        Public Property Title As String
        Public Property WorkingDirectory As String
        Public Property IconLocation As String
        Public Property Arguments As String
    End Class

    Public Class Separator
        Implements IJumpListTask
    End Class

    Public Class UserRemovedItemsEventArgs
        Inherits EventArgs
    End Class

    Public Class JumpListManager
        Private ReadOnly tasks As New List(Of IJumpListTask)

        Public Event UserRemovedItems(ByVal sender As Object, ByVal e As UserRemovedItemsEventArgs)

        Public Sub New(ByVal appId As String)
        End Sub

        Public Sub AddUserTask(ByVal task As IJumpListTask)
            tasks.Add(task)
        End Sub

        ' There is no taskbar to publish the tasks to.
        Public Function Refresh() As Boolean
            Return False
        End Function
    End Class

End Namespace
