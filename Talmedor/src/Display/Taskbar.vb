Imports System
Imports System.Runtime.InteropServices
Imports System.Windows
Imports Talmedor.Display.Enums
Imports Talmedor.WinAPI
Imports Talmedor.WinAPI.Shell32Enums
Imports Talmedor.WinAPI.Shell32Structs

Namespace Display
Public Class TaskBar

#Region "Properties"

    ''' <summary>
    ''' Screen pixels, from the shell's edge rectangle: Left 0, Top 1040, Right 1920, Bottom 1080
    ''' gives X 0, Y 1040, 1920 wide and 40 high.
    ''' </summary>
    Private _bounds As Rect
    Private _position As TaskBarPosition
    Private _alwaysOnTop As Boolean
    Private _autoHide As Boolean

    ''' <summary>
    ''' Area of screen that represents the taskbar.
    ''' </summary>
    Public Property Bounds As Rect
        Get
            Return _bounds
        End Get
        Private Set(value As Rect)
            _bounds = value
        End Set
    End Property

    ''' <summary>
    ''' Current position of the taskbar.
    ''' </summary>
    Public Property Position As TaskBarPosition
        Get
            Return _position
        End Get
        Private Set(value As TaskBarPosition)
            _position = value
        End Set
    End Property

    ''' <summary>
    ''' Points to where the taskbar is positioned.
    ''' </summary>
    Public ReadOnly Property Location As Point
        Get
            Return Bounds.Location
        End Get
    End Property

    ''' <summary>
    ''' Size of the current taskbar.
    ''' </summary>
    Public ReadOnly Property Size As Size
        Get
            Return Bounds.Size
        End Get
    End Property

    ''' <summary>
    ''' Gets whether the taskbar is always on top of other windows.
    ''' </summary>
    Public Property AlwaysOnTop As Boolean
        Get
            Return _alwaysOnTop
        End Get
        Private Set(value As Boolean)
            _alwaysOnTop = value
        End Set
    End Property

    ''' <summary>
    ''' Gets whether the taskbar auto-hides when not in focus.
    ''' </summary>
    Public Property AutoHide As Boolean
        Get
            Return _autoHide
        End Get
        Private Set(value As Boolean)
            _autoHide = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Create new instance of the TaskBar object.
    ''' </summary>
    Public Sub New()
        ' Shell_TrayWnd is the window class of the primary taskbar, so every value here describes
        ' that taskbar only.
        Dim handle As IntPtr = User32.FindWindow("Shell_TrayWnd", Nothing)
        Dim data As AppBarData = Nothing

        data = New AppBarData()
        data.cbSize = CType(Marshal.SizeOf(GetType(AppBarData)), UInteger)
        data.hWnd = handle

        Dim result As IntPtr = Shell32.SHAppBarMessage(AppBarMessage.GetTaskbarPos, data)
        ' GetTaskbarPos returns zero on failure, and the object is then never created.
        If result = IntPtr.Zero Then Throw New InvalidOperationException()
        ' Relies on the TaskBarPosition values matching the edge numbers the shell reports in
        ' uEdge.
        Position = CType(data.uEdge, TaskBarPosition)

        ' Get the bounds of the taskbar.
        Bounds = New Rect(
            data.rc.Left,
            data.rc.Top,
            data.rc.Right - data.rc.Left,
            data.rc.Bottom - data.rc.Top)

        ' Get the additional information for the taskbar.
        data.cbSize = CType(Marshal.SizeOf(GetType(AppBarData)), UInteger)
        ' GetState returns the state flags as the call result, not in data.
        result = Shell32.SHAppBarMessage(AppBarMessage.GetState, data)
        Dim state As Integer = result.ToInt32()

        ' Initialize the other properties.
        AlwaysOnTop = ((state And AppBarState.AlwaysOnTop) = AppBarState.AlwaysOnTop)
        ' As defined for the GetState message, bit value 2 above is always-on-top and bit value 1
        ' here is auto-hide.
        AutoHide = ((state And AppBarState.AutoHide) = AppBarState.AutoHide)
    End Sub
End Class
End Namespace
