''' <summary>
''' Hot keys of a window. Each key is grabbed on the X server's root window (stubs/X11), so it is
''' heard whatever window has the focus, and sent to the window as WM_HOTKEY (&amp;H312) with the
''' key's id in WParam; should the grab fail, a key pressed while a window of this program has focus
''' is matched here. SuspendHotKey turns them off for a while: the keys reach the windows again.
''' </summary>
Public Class SystemKeyHookClass
    Implements IMessageFilter

    Private hwnd As Integer
    Private keys As New List(Of Keys)
    ''' <summary>The ids of the added keys, in the order they were added.</summary>
    Public HotKeyList As New List(Of Integer)
    Private mSuspend As Boolean

    Public Sub New(ByVal windowHandle As Integer)
        hwnd = windowHandle
        Application.AddMessageFilter(Me)
    End Sub

    Public Property SuspendHotKey As Boolean
        Get
            Return mSuspend
        End Get
        Set(ByVal value As Boolean)
            mSuspend = value
            For i As Integer = 0 To keys.Count - 1
                If value Then X11.Desktop.UngrabKey(keys(i)) Else Grab(i)
            Next
        End Set
    End Property

    Public Sub AddHotkey(ByVal key As Keys, ByVal name As String)
        keys.Add(key)
        HotKeyList.Add(&HC000 + HotKeyList.Count)
        If Not mSuspend Then Grab(keys.Count - 1)
    End Sub

    Private Sub Grab(ByVal i As Integer)
        Dim id As Integer = HotKeyList(i)
        X11.Desktop.GrabKey(keys(i), Sub() SystemCtrl.SendMessage(hwnd, &H312, id, 0))
    End Sub

    ''' <summary>Stops matching keys.</summary>
    Public Sub UnregisterAll()
        Application.RemoveMessageFilter(Me)
        For Each k As Keys In keys
            X11.Desktop.UngrabKey(k)
        Next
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
