' Stand-in for user32's RegisterHotKey/UnregisterHotKey off Windows: the key combination is grabbed
' on the X11 root window through libX11, and a press reaches the registered window as WM_HOTKEY
' with its id, posted through Mono's Windows Forms message queue.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading

Friend Module NativeMethods
    Private Const LibX11 As String = "libX11.so.6"
    Private Const WM_HOTKEY As Integer = &H312
    Private Const KeyPress As Integer = 2
    Private Const KeyRelease As Integer = 3
    Private Const GrabModeAsync As Integer = 1
    Private Const ShiftMask As Integer = 1, LockMask As Integer = 2, ControlMask As Integer = 4, Mod1Mask As Integer = 8, Mod2Mask As Integer = 16

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function XErrorHandler(display As IntPtr, errorEvent As IntPtr) As Integer

    <DllImport(LibX11)> Private Function XOpenDisplay(name As IntPtr) As IntPtr
    End Function
    <DllImport(LibX11)> Private Function XDefaultRootWindow(display As IntPtr) As IntPtr
    End Function
    <DllImport(LibX11)> Private Function XKeysymToKeycode(display As IntPtr, keysym As IntPtr) As Byte
    End Function
    <DllImport(LibX11)> Private Function XGrabKey(display As IntPtr, keycode As Integer, modifiers As Integer, window As IntPtr, ownerEvents As Boolean, pointerMode As Integer, keyboardMode As Integer) As Integer
    End Function
    <DllImport(LibX11)> Private Function XUngrabKey(display As IntPtr, keycode As Integer, modifiers As Integer, window As IntPtr) As Integer
    End Function
    <DllImport(LibX11)> Private Function XSync(display As IntPtr, discard As Boolean) As Integer
    End Function
    <DllImport(LibX11)> Private Function XPending(display As IntPtr) As Integer
    End Function
    <DllImport(LibX11)> Private Function XNextEvent(display As IntPtr, xevent As IntPtr) As Integer
    End Function
    <DllImport(LibX11)> Private Function XSetErrorHandler(handler As IntPtr) As IntPtr
    End Function
    <DllImport(LibX11)> Private Function XkbSetDetectableAutoRepeat(display As IntPtr, detectable As Boolean, supported As IntPtr) As Boolean
    End Function

    Private NotInheritable Class Grab
        Friend Window As IntPtr
        Friend Id As Integer
        Friend KeyCode As Integer
        Friend Modifiers As Integer
        Friend NoRepeat As Boolean
        Friend IsDown As Boolean
    End Class

    Private ReadOnly gate As New Object()
    Private ReadOnly grabs As New List(Of Grab)()
    Private display As IntPtr
    Private root As IntPtr
    Private grabFailed As Boolean
    Private ReadOnly onError As New XErrorHandler(Function(d, ev)
                                                      grabFailed = True
                                                      Return 0
                                                  End Function)

    ' Lock and NumLock must not keep a combination from matching, so each is grabbed with them too.
    Private ReadOnly IgnoredMasks As Integer() = {0, LockMask, Mod2Mask, LockMask Or Mod2Mask}

    Friend Function RegisterHotKey(hWnd As IntPtr, id As Integer, fsModifiers As Integer, vk As Integer) As Boolean
        SyncLock gate
            If Not EnsureDisplay() Then Return False
            Dim keysym = ToKeysym(vk)
            Dim keycode As Integer = If(keysym = 0, 0, XKeysymToKeycode(display, New IntPtr(keysym)))
            ' Alt=1, Ctrl=2, Shift=4 as in user32.
            Dim mods = If((fsModifiers And 1) <> 0, Mod1Mask, 0) Or If((fsModifiers And 2) <> 0, ControlMask, 0) Or If((fsModifiers And 4) <> 0, ShiftMask, 0)
            ' As in user32, an id is registered once per window and a combination once in all.
            If keycode = 0 OrElse grabs.Exists(Function(g) (g.Window = hWnd AndAlso g.Id = id) OrElse (g.KeyCode = keycode AndAlso g.Modifiers = mods)) Then Return False

            ' A combination another client holds fails with BadAccess, reported to the handler.
            grabFailed = False
            Dim previous = XSetErrorHandler(Marshal.GetFunctionPointerForDelegate(onError))
            For Each extra In IgnoredMasks
                XGrabKey(display, keycode, mods Or extra, root, False, GrabModeAsync, GrabModeAsync)
            Next
            XSync(display, False)
            XSetErrorHandler(previous)
            If grabFailed Then
                Ungrab(keycode, mods)
                Return False
            End If
            grabs.Add(New Grab With {.Window = hWnd, .Id = id, .KeyCode = keycode, .Modifiers = mods, .NoRepeat = (fsModifiers And &H4000) <> 0})
            Return True
        End SyncLock
    End Function

    Friend Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
        SyncLock gate
            Dim found = grabs.Find(Function(g) g.Window = hWnd AndAlso g.Id = id)
            If found Is Nothing Then Return False
            grabs.Remove(found)
            Ungrab(found.KeyCode, found.Modifiers)
            XSync(display, False)
            Return True
        End SyncLock
    End Function

    Private Sub Ungrab(keycode As Integer, mods As Integer)
        For Each extra In IgnoredMasks
            XUngrabKey(display, keycode, mods Or extra, root)
        Next
    End Sub

    ''' <summary>
    ''' Opens a display connection of its own and starts the thread that reads its key events.
    ''' </summary>
    Private Function EnsureDisplay() As Boolean
        If display <> IntPtr.Zero Then Return True
        display = XOpenDisplay(IntPtr.Zero)
        If display = IntPtr.Zero Then Return False
        root = XDefaultRootWindow(display)
        ' Held keys then repeat as presses alone, which NoRepeat can tell apart.
        XkbSetDetectableAutoRepeat(display, True, IntPtr.Zero)
        Dim reader As New Thread(AddressOf ReadEvents) With {.IsBackground = True, .Name = "X11 hotkeys"}
        reader.Start()
        Return True
    End Function

    Private Sub ReadEvents()
        ' An XEvent is 24 longs.
        Dim xevent = Marshal.AllocHGlobal(24 * 8)
        Dim p = IntPtr.Size
        Do
            Dim hits As New List(Of Grab)()
            SyncLock gate
                While XPending(display) > 0
                    XNextEvent(display, xevent)
                    Dim type = Marshal.ReadInt32(xevent, 0)
                    If type <> KeyPress AndAlso type <> KeyRelease Then Continue While
                    ' XKeyEvent: state and keycode follow type, serial, send_event, display, four windows and time.
                    Dim state = Marshal.ReadInt32(xevent, 8 * p + 16) And (ShiftMask Or ControlMask Or Mod1Mask)
                    Dim keycode = Marshal.ReadInt32(xevent, 8 * p + 20)
                    For Each g In grabs.Where(Function(x) x.KeyCode = keycode AndAlso x.Modifiers = state)
                        If type = KeyPress AndAlso Not (g.NoRepeat AndAlso g.IsDown) Then hits.Add(g)
                        g.IsDown = (type = KeyPress)
                    Next
                End While
            End SyncLock
            For Each g In hits
                PostHotKey(g.Window, g.Id)
            Next
            Thread.Sleep(15)
        Loop
    End Sub

    ''' <summary>
    ''' Posts WM_HOTKEY to the window through Mono's XplatUI.PostMessage, as Windows posts it.
    ''' </summary>
    Private Sub PostHotKey(window As IntPtr, id As Integer)
        Dim xplatUI = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUI")
        Dim post = xplatUI.GetMethods(BindingFlags.NonPublic Or BindingFlags.Static).First(Function(m) m.Name = "PostMessage" AndAlso m.GetParameters().Length = 4)
        Dim msg = [Enum].ToObject(post.GetParameters()(1).ParameterType, WM_HOTKEY)
        post.Invoke(Nothing, {window, msg, New IntPtr(id), IntPtr.Zero})
    End Sub

    ''' <summary>
    ''' The X keysym of a Windows virtual key: letters, digits, F1-F24 and numpad digits.
    ''' </summary>
    Private Function ToKeysym(vk As Integer) As Integer
        Select Case vk
            Case Keys.A To Keys.Z : Return vk + 32
            Case Keys.D0 To Keys.D9 : Return vk
            Case Keys.F1 To Keys.F24 : Return &HFFBE + vk - Keys.F1
            Case Keys.NumPad0 To Keys.NumPad9 : Return &HFFB0 + vk - Keys.NumPad0
            Case Else : Return 0
        End Select
    End Function
End Module
