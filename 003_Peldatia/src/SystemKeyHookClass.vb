''' <summary>
''' Hot keys of a window. There are no system-wide hot keys under Mono, so a key pressed while a
''' window of this program has focus is matched here and sent to the window as WM_HOTKEY
''' (&amp;H312) with the key's id in WParam. SuspendHotKey turns them off for a while.
''' </summary>
Public Class SystemKeyHookClass
    Implements IMessageFilter

    Private hwnd As Integer
    Private keys As New List(Of Keys)
    ''' <summary>The ids of the added keys, in the order they were added.</summary>
    Public HotKeyList As New List(Of Integer)
    Public SuspendHotKey As Boolean

    Public Sub New(ByVal windowHandle As Integer)
        hwnd = windowHandle
        Application.AddMessageFilter(Me)
    End Sub

    Public Sub AddHotkey(ByVal key As Keys, ByVal name As String)
        keys.Add(key)
        HotKeyList.Add(&HC000 + HotKeyList.Count)
    End Sub

    ''' <summary>Stops matching keys.</summary>
    Public Sub UnregisterAll()
        Application.RemoveMessageFilter(Me)
        keys.Clear()
        HotKeyList.Clear()
    End Sub

    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        Const WM_KEYDOWN As Integer = &H100, WM_SYSKEYDOWN As Integer = &H104
        If SuspendHotKey OrElse (m.Msg <> WM_KEYDOWN AndAlso m.Msg <> WM_SYSKEYDOWN) Then Return False
        Dim i As Integer = keys.IndexOf(CType(m.WParam.ToInt32, Keys) Or Control.ModifierKeys)
        If i < 0 Then Return False
        SystemCtrl.SendMessage(hwnd, &H312, HotKeyList(i), 0)
        Return True
    End Function
End Class
