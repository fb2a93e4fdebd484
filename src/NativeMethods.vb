Imports System.Runtime.InteropServices

''' <summary>
''' user32's global hotkey functions.
''' </summary>
Friend Module NativeMethods
    ''' <summary>
    ''' Returns False on failure, such as a combination already taken; SetLastError lets
    ''' Marshal.GetLastWin32Error read the reason.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Friend Function RegisterHotKey(hWnd As IntPtr, id As Integer, fsModifiers As Integer, vk As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Returns False when no hotkey of that id is registered for hWnd.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Friend Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
    End Function
End Module
