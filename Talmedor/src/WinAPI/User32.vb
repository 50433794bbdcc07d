Imports System.Runtime.InteropServices
Imports Talmedor.WinAPI.User32Enums
Imports Talmedor.WinAPI.User32Structs

Namespace WinAPI
    ''' <summary>
    ''' P/Invoke declarations of user32.dll.
    ''' </summary>
    Public NotInheritable Class User32

        ''' <summary>
        ''' The MONITORENUMPROC callback of EnumDisplayMonitors.
        ''' </summary>
        Public Delegate Function MonitorEnumDelegate(hMonitor As IntPtr, hdcMonitor As IntPtr, ByRef lprcMonitor As Rect32, dwData As IntPtr) As Boolean

        ''' <summary>
        ''' GWL_STYLE index of GetWindowLong/SetWindowLong.
        ''' </summary>
        Public Const GwlStyle As Integer = -16

        ''' <summary>
        ''' The delegate is called only while this call runs, once per monitor; it can return False
        ''' to stop the enumeration early.
        ''' </summary>
        <DllImport("user32.dll")>
        Public Shared Function EnumDisplayMonitors(hdc As IntPtr, lprcClip As IntPtr, lpfnEnum As MonitorEnumDelegate, dwData As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' CharSet.Auto matches MonitorInfoEx, so DeviceName is marshalled at the character width
        ''' that the chosen entry point writes.
        ''' </summary>
        <DllImport("user32.dll", CharSet:=CharSet.Auto)>
        Public Shared Function GetMonitorInfo(hMonitor As IntPtr, ByRef lpmi As MonitorInfoEx) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        <DllImport("user32.dll", SetLastError:=True)>
        Public Shared Function GetCursorPos(ByRef lpPoint As Point32) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' Nothing for either string matches any value; the result is IntPtr.Zero when no window
        ''' matches.
        ''' </summary>
        <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
        Public Shared Function FindWindow(lpClassName As String, lpWindowName As String) As IntPtr
        End Function

        ''' <summary>
        ''' Ends mouse capture; SendMessage calls often follow it to pass a drag on to the window.
        ''' </summary>
        <DllImport("user32.dll", SetLastError:=True)>
        Public Shared Function ReleaseCapture() As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' Only for icon handles that the program created itself, each freed once.
        ''' </summary>
        <DllImport("user32.dll", SetLastError:=True)>
        Public Shared Function DestroyIcon(hIcon As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' Waits until the target window's procedure has handled the message, then returns its
        ''' result.
        ''' </summary>
        <DllImport("user32.dll", CharSet:=CharSet.Auto)>
        Public Shared Function SendMessage(hWnd As IntPtr, msg As MessageType, wParam As IntPtr, lParam As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' With GwlStyle this reads the window's style bits; a zero result may be a real value, so
        ''' only GetLastError shows a failure.
        ''' </summary>
        <DllImport("user32.dll", SetLastError:=True)>
        Public Shared Function GetWindowLong(hWnd As IntPtr, nIndex As Integer) As Integer
        End Function

        ''' <summary>
        ''' Returns the previous value, which lets a caller put the old style back later.
        ''' </summary>
        <DllImport("user32.dll", SetLastError:=True)>
        Public Shared Function SetWindowLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
        End Function

    End Class
End Namespace
