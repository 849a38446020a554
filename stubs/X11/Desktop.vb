' Stand-in for the Windows desktop calls that reach other programs' windows: user32's
' GetForegroundWindow and SetForegroundWindow, keybd_event, RegisterHotKey and the system-wide
' keyboard hook (SetWindowsHookEx WH_KEYBOARD_LL). Here the desktop is the X server, so they are
' served from it through libX11 and libXtst: the input focus, XTEST key events, keys grabbed on the
' root window, and the RECORD extension, which hears the keys typed in every window.
Imports System.Runtime.InteropServices

Namespace X11

    ''' <summary>
    ''' The X server's windows and keys. A window is its X id; under Mono a form's Handle is the X id
    ''' of its client window, which a top-level window holds. Keys are Windows key codes with their
    ''' modifiers (Keys.Control Or Keys.D1). Grabbed keys and the keys heard are handed on from a
    ''' timer of the calling thread's message loop.
    ''' </summary>
    Public NotInheritable Class Desktop
        Private Const LibX11 As String = "libX11.so.6", LibXtst As String = "libXtst.so.6"
        <DllImport(LibX11)> Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
        End Function
        <DllImport(LibX11)> Private Shared Function XCloseDisplay(ByVal d As IntPtr) As Integer
        End Function
        <DllImport(LibX11)> Private Shared Function XDefaultRootWindow(ByVal d As IntPtr) As IntPtr
        End Function
        <DllImport(LibX11)> Private Shared Function XGetInputFocus(ByVal d As IntPtr, ByRef w As IntPtr, ByRef revertTo As Integer) As Integer
        End Function
        <DllImport(LibX11)> Private Shared Function XSetInputFocus(ByVal d As IntPtr, ByVal w As IntPtr, ByVal revertTo As Integer, ByVal time As IntPtr) As Integer
        End Function
        <DllImport(LibX11)> Private Shared Function XQueryPointer(ByVal d As IntPtr, ByVal w As IntPtr, ByRef root As IntPtr, ByRef child As IntPtr, ByRef rootX As Integer, ByRef rootY As Integer, ByRef x As Integer, ByRef y As Integer, ByRef mask As Integer) As Boolean
        End Function
        <DllImport(LibX11)> Private Shared Function XQueryTree(ByVal d As IntPtr, ByVal w As IntPtr, ByRef root As IntPtr, ByRef parent As IntPtr, ByRef children As IntPtr, ByRef n As Integer) As Integer
        End Function
        <DllImport(LibX11)> Private Shared Function XGetWindowAttributes(ByVal d As IntPtr, ByVal w As IntPtr, ByRef a As WindowAttributes) As Integer
        End Function
        <DllImport(LibX11)> Private Shared Function XFree(ByVal p As IntPtr) As Integer
        End Function
        <DllImport(LibX11)> Private Shared Function XKeysymToKeycode(ByVal d As IntPtr, ByVal keysym As IntPtr) As Byte
        End Function
        <DllImport(LibX11)> Private Shared Function XKeycodeToKeysym(ByVal d As IntPtr, ByVal keycode As Byte, ByVal index As Integer) As IntPtr
        End Function
        <DllImport(LibX11)> Private Shared Function XGrabKey(ByVal d As IntPtr, ByVal keycode As Integer, ByVal modifiers As Integer, ByVal w As IntPtr, ByVal ownerEvents As Boolean, ByVal pointerMode As Integer, ByVal keyboardMode As Integer) As Integer
        End Function
        <DllImport(LibX11)> Private Shared Function XUngrabKey(ByVal d As IntPtr, ByVal keycode As Integer, ByVal modifiers As Integer, ByVal w As IntPtr) As Integer
        End Function
        <DllImport(LibX11)> Private Shared Function XUngrabKeyboard(ByVal d As IntPtr, ByVal time As IntPtr) As Integer
        End Function
        <DllImport(LibX11)> Private Shared Function XPending(ByVal d As IntPtr) As Integer
        End Function
        <DllImport(LibX11)> Private Shared Function XNextEvent(ByVal d As IntPtr, ByVal ev As IntPtr) As Integer
        End Function
        <DllImport(LibX11)> Private Shared Function XSync(ByVal d As IntPtr, ByVal discard As Boolean) As Integer
        End Function
        <DllImport(LibXtst)> Private Shared Function XTestFakeKeyEvent(ByVal d As IntPtr, ByVal keycode As Integer, ByVal press As Boolean, ByVal delay As IntPtr) As Integer
        End Function
        <DllImport(LibXtst)> Private Shared Function XRecordAllocRange() As IntPtr
        End Function
        <DllImport(LibXtst)> Private Shared Function XRecordCreateContext(ByVal d As IntPtr, ByVal flags As Integer, ByVal clients As IntPtr(), ByVal nClients As Integer, ByVal ranges As IntPtr(), ByVal nRanges As Integer) As IntPtr
        End Function
        <DllImport(LibXtst)> Private Shared Function XRecordEnableContextAsync(ByVal d As IntPtr, ByVal context As IntPtr, ByVal callback As RecordCallback, ByVal closure As IntPtr) As Integer
        End Function
        <DllImport(LibXtst)> Private Shared Function XRecordProcessReplies(ByVal d As IntPtr) As Integer
        End Function
        <DllImport(LibXtst)> Private Shared Function XRecordDisableContext(ByVal d As IntPtr, ByVal context As IntPtr) As Integer
        End Function
        <DllImport(LibXtst)> Private Shared Function XRecordFreeContext(ByVal d As IntPtr, ByVal context As IntPtr) As Integer
        End Function
        <DllImport(LibXtst)> Private Shared Sub XRecordFreeData(ByVal data As IntPtr)
        End Sub

        Private Delegate Sub RecordCallback(ByVal closure As IntPtr, ByVal data As IntPtr)

        <StructLayout(LayoutKind.Sequential)> Private Structure WindowAttributes
            Public X, Y, Width, Height, BorderWidth, Depth As Integer
            Public Visual, Root As IntPtr
            Public [Class], BitGravity, WinGravity, BackingStore As Integer
            Public BackingPlanes, BackingPixel As IntPtr
            Public SaveUnder As Integer
            Public Colormap As IntPtr
            Public MapInstalled, MapState As Integer
            Public AllEventMasks, YourEventMask, DoNotPropagateMask As IntPtr
            Public OverrideRedirect As Integer
            Public Screen As IntPtr
        End Structure

        <StructLayout(LayoutKind.Sequential)> Private Structure RecordData
            Public IdBase, ServerTime, ClientSeq As IntPtr
            Public Category, ClientSwapped As Integer
            Public Data, DataLength As IntPtr
        End Structure

        ' The Windows keys that have an X key, with their keysyms (the unshifted ones of a US keyboard).
        Private Shared ReadOnly KeyTable As New Dictionary(Of Keys, Integer)
        Private Shared dpy, recordDpy, recordContext As IntPtr
        Private Shared ReadOnly grabbed As New Dictionary(Of Keys, Action)
        Private Shared hook As Action(Of Keys), recordCallbackKept As RecordCallback
        Private Shared ReadOnly heard As New List(Of Keys)
        Private Shared held As Keys
        Private Shared WithEvents poll As Timer
        Private Const ShiftMask As Integer = 1, LockMask As Integer = 2, ControlMask As Integer = 4, Mod1Mask As Integer = 8, Mod2Mask As Integer = 16

        Private Sub New()
        End Sub

        ''' <summary>The connection to the X server named by DISPLAY; Zero when there is none.</summary>
        Private Shared Function Display() As IntPtr
            If dpy = IntPtr.Zero Then
                dpy = XOpenDisplay(IntPtr.Zero)
                For c As Integer = 0 To 25
                    KeyTable(Keys.A + c) = &H61 + c
                Next
                For c As Integer = 0 To 9
                    KeyTable(Keys.D0 + c) = &H30 + c
                    KeyTable(Keys.NumPad0 + c) = &H30 + c
                Next
                For c As Integer = 0 To 11
                    KeyTable(Keys.F1 + c) = &HFFBE + c
                Next
                Dim named As Keys() = {Keys.Space, Keys.Enter, Keys.Escape, Keys.Back, Keys.Tab, Keys.Delete, Keys.Left, Keys.Up, Keys.Right, Keys.Down,
                    Keys.Home, Keys.End, Keys.ShiftKey, Keys.ControlKey, Keys.Menu, Keys.Multiply, Keys.Add, Keys.Subtract, Keys.Decimal, Keys.Divide}
                Dim syms As Integer() = {&H20, &HFF0D, &HFF1B, &HFF08, &HFF09, &HFFFF, &HFF51, &HFF52, &HFF53, &HFF54,
                    &HFF50, &HFF57, &HFFE1, &HFFE3, &HFFE9, &HFFAA, &HFFAB, &HFFAD, &H2E, &HFFAF}
                For i As Integer = 0 To named.Length - 1
                    KeyTable(named(i)) = syms(i)
                Next
                Dim oem As Keys() = {Keys.OemSemicolon, Keys.Oemplus, Keys.Oemcomma, Keys.OemMinus, Keys.OemPeriod, Keys.OemQuestion,
                    Keys.Oemtilde, Keys.OemOpenBrackets, Keys.OemPipe, Keys.OemCloseBrackets, Keys.OemQuotes}
                For i As Integer = 0 To oem.Length - 1
                    KeyTable(oem(i)) = AscW(";=,-./`[\]'"(i))
                Next
            End If
            Return dpy
        End Function

        Private Shared Function KeyCode(ByVal key As Keys) As Byte
            Dim sym As Integer
            If Display() = IntPtr.Zero OrElse Not KeyTable.TryGetValue(key And Keys.KeyCode, sym) Then Return 0
            Return XKeysymToKeycode(dpy, New IntPtr(sym))
        End Function

        ''' <summary>The top-level window (a child of the root window) that holds a window; 0 for none.</summary>
        Public Shared Function TopLevel(ByVal window As Integer) As Integer
            If Display() = IntPtr.Zero Then Return 0
            Dim rootW As IntPtr = XDefaultRootWindow(dpy), w As New IntPtr(window), root, parent, children As IntPtr, n As Integer
            While w <> IntPtr.Zero AndAlso w <> rootW
                If XQueryTree(dpy, w, root, parent, children, n) = 0 Then Return 0
                If children <> IntPtr.Zero Then XFree(children)
                If parent = rootW Then Return w.ToInt32()
                w = parent
            End While
            Return 0
        End Function

        ''' <summary>
        ''' The top-level window that has the keyboard focus. With no window manager to set one the
        ''' focus follows the pointer, and it is the one under the pointer; 0 when there is none.
        ''' </summary>
        Public Shared Function FocusWindow() As Integer
            If Display() = IntPtr.Zero Then Return 0
            Dim w, root, child As IntPtr, revert, x, y, wx, wy, mask As Integer
            XGetInputFocus(dpy, w, revert)
            If FollowsPointer(w) Then
                XQueryPointer(dpy, XDefaultRootWindow(dpy), root, child, x, y, wx, wy, mask)
                Return child.ToInt32()
            End If
            Return TopLevel(w.ToInt32())
        End Function

        ''' <summary>Whether no window holds the keyboard focus, which then follows the pointer: no window manager gives it.</summary>
        Public Shared Function FocusFollowsPointer() As Boolean
            If Display() = IntPtr.Zero Then Return False
            Dim w As IntPtr, revert As Integer
            XGetInputFocus(dpy, w, revert)
            Return FollowsPointer(w)
        End Function

        ' A focus of none, the pointer root or the root window goes to the window under the pointer.
        Private Shared Function FollowsPointer(ByVal focus As IntPtr) As Boolean
            Return focus.ToInt64() <= 1 OrElse focus = XDefaultRootWindow(dpy)
        End Function

        ''' <summary>The top-level windows on view (menus and tips left out), the highest first.</summary>
        Public Shared Function Windows() As Integer()
            If Display() = IntPtr.Zero Then Return New Integer() {}
            Dim root, parent, children As IntPtr, n As Integer, found As New List(Of Integer)
            XQueryTree(dpy, XDefaultRootWindow(dpy), root, parent, children, n)
            For i As Integer = n - 1 To 0 Step -1
                Dim w As IntPtr = Marshal.ReadIntPtr(children, i * IntPtr.Size), a As New WindowAttributes
                If XGetWindowAttributes(dpy, w, a) <> 0 AndAlso a.MapState = 2 AndAlso a.OverrideRedirect = 0 Then found.Add(w.ToInt32())
            Next
            If children <> IntPtr.Zero Then XFree(children)
            Return found.ToArray()
        End Function

        ''' <summary>Gives the keyboard focus to a window; should it go, the focus follows the pointer again.</summary>
        Public Shared Sub Focus(ByVal window As Integer)
            If Display() = IntPtr.Zero Then Return
            XSetInputFocus(dpy, New IntPtr(window), 1, IntPtr.Zero)
            XSync(dpy, False)
        End Sub

        ''' <summary>Presses the keys in turn and lets them go in the other order (XTEST), as typed on the keyboard: to the window with the focus.</summary>
        Public Shared Sub PressKeys(ParamArray ByVal keys As Keys())
            If Display() = IntPtr.Zero Then Return
            ' A grabbed key still down holds the keyboard for this program: it is let go first.
            XUngrabKeyboard(dpy, IntPtr.Zero)
            Dim codes As Byte() = keys.Select(Function(k) KeyCode(k)).Where(Function(c) c <> 0).ToArray()
            For Each c As Byte In codes
                XTestFakeKeyEvent(dpy, c, True, IntPtr.Zero)
            Next
            For Each c As Byte In codes.Reverse()
                XTestFakeKeyEvent(dpy, c, False, IntPtr.Zero)
            Next
            XSync(dpy, False)
        End Sub

        ''' <summary>
        ''' Takes a key with its modifiers from every window (grabbed on the root window, whatever
        ''' Caps Lock and Num Lock are): pressed, it runs the action (if any) and reaches no window.
        ''' </summary>
        Public Shared Sub GrabKey(ByVal key As Keys, ByVal pressed As Action)
            Dim code As Byte = KeyCode(key)
            If code = 0 Then Return
            grabbed(key) = pressed
            ' The keyboard stops at the grabbed key (GrabModeSync) until it is let go here, so the keys
            ' that follow, as the modifiers let go, still reach the window with the focus.
            For Each lockMods As Integer In {0, LockMask, Mod2Mask, LockMask Or Mod2Mask}
                XGrabKey(dpy, code, Modifiers(key) Or lockMods, XDefaultRootWindow(dpy), False, 1, 0)
            Next
            XSync(dpy, False)
            Listen()
        End Sub

        Public Shared Sub UngrabKey(ByVal key As Keys)
            Dim code As Byte = KeyCode(key)
            If code = 0 OrElse Not grabbed.Remove(key) Then Return
            For Each lockMods As Integer In {0, LockMask, Mod2Mask, LockMask Or Mod2Mask}
                XUngrabKey(dpy, code, Modifiers(key) Or lockMods, XDefaultRootWindow(dpy))
            Next
            XSync(dpy, False)
        End Sub

        Private Shared Function Modifiers(ByVal key As Keys) As Integer
            Return If((key And Keys.Shift) <> 0, ShiftMask, 0) Or If((key And Keys.Control) <> 0, ControlMask, 0) Or If((key And Keys.Alt) <> 0, Mod1Mask, 0)
        End Function

        ''' <summary>
        ''' Hears every key pressed, in whatever window it goes to (RECORD): the action gets the key
        ''' with the modifiers held. One listener at a time.
        ''' </summary>
        Public Shared Sub HookKeys(ByVal keyDown As Action(Of Keys))
            hook = keyDown
            If recordContext <> IntPtr.Zero OrElse Display() = IntPtr.Zero Then Return
            ' A modifier let go while nobody listened was not heard: listening begins with none held.
            held = Keys.None
            recordDpy = XOpenDisplay(IntPtr.Zero)
            Dim range As IntPtr = XRecordAllocRange()
            ' device_events (first, last) of XRecordRange: KeyPress to KeyRelease.
            Marshal.WriteByte(range, 18, 2)
            Marshal.WriteByte(range, 19, 3)
            recordContext = XRecordCreateContext(dpy, 0, {New IntPtr(3)}, 1, {range}, 1)
            XFree(range)
            XSync(dpy, False)
            recordCallbackKept = AddressOf Recorded
            If recordDpy = IntPtr.Zero OrElse XRecordEnableContextAsync(recordDpy, recordContext, recordCallbackKept, IntPtr.Zero) = 0 Then
                UnhookKeys()
                Return
            End If
            Listen()
        End Sub

        Public Shared Sub UnhookKeys()
            hook = Nothing
            If recordContext = IntPtr.Zero Then Return
            XRecordDisableContext(dpy, recordContext)
            XRecordFreeContext(dpy, recordContext)
            XSync(dpy, False)
            If recordDpy <> IntPtr.Zero Then XCloseDisplay(recordDpy)
            recordContext = IntPtr.Zero : recordDpy = IntPtr.Zero
        End Sub

        ' A key event the X server recorded: kept, and handed on after the replies are read.
        Private Shared Sub Recorded(ByVal closure As IntPtr, ByVal p As IntPtr)
            Dim r As RecordData = Marshal.PtrToStructure(Of RecordData)(p)
            If r.Category = 0 AndAlso r.Data <> IntPtr.Zero Then
                Dim type As Integer = Marshal.ReadByte(r.Data) And &H7F, code As Byte = Marshal.ReadByte(r.Data, 1)
                Dim sym As Integer = XKeycodeToKeysym(dpy, code, 0).ToInt32()
                Dim key As Keys = KeyTable.FirstOrDefault(Function(kv) kv.Value = sym).Key
                Dim m As Keys = If(key = Keys.ShiftKey, Keys.Shift, If(key = Keys.ControlKey, Keys.Control, If(key = Keys.Menu, Keys.Alt, Keys.None)))
                If type = 3 Then
                    held = held And Not m
                ElseIf type = 2 Then
                    held = held Or m
                    heard.Add(key Or held)
                End If
            End If
            XRecordFreeData(p)
        End Sub

        Private Shared Sub Listen()
            If poll Is Nothing Then poll = New Timer With {.Interval = 20}
            poll.Start()
        End Sub

        ' Hands on the grabbed keys pressed and the keys heard.
        Private Shared Sub poll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles poll.Tick
            poll.Stop()
            Dim ev As IntPtr = Marshal.AllocHGlobal(24 * IntPtr.Size * 2)
            While XPending(dpy) > 0
                XNextEvent(dpy, ev)
                If Marshal.ReadInt32(ev) <> 2 Then Continue While
                ' KeyPress: state and keycode follow eight long-sized fields and four ints.
                XUngrabKeyboard(dpy, IntPtr.Zero)
                Dim state As Integer = Marshal.ReadInt32(ev, 8 * IntPtr.Size + 16), code As Integer = Marshal.ReadInt32(ev, 8 * IntPtr.Size + 20)
                For Each kv As KeyValuePair(Of Keys, Action) In grabbed.ToArray()
                    If KeyCode(kv.Key) = code AndAlso Modifiers(kv.Key) = (state And (ShiftMask Or ControlMask Or Mod1Mask)) Then
                        If kv.Value IsNot Nothing Then kv.Value.Invoke()
                        Exit For
                    End If
                Next
            End While
            Marshal.FreeHGlobal(ev)
            If recordDpy <> IntPtr.Zero Then XRecordProcessReplies(recordDpy)
            Dim keys As Keys() = heard.ToArray()
            heard.Clear()
            For Each k As Keys In keys
                If hook IsNot Nothing Then hook(k)
            Next
            poll.Start()
        End Sub
    End Class

End Namespace
