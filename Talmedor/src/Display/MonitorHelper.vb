Imports System
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Media
Imports Talmedor.Display.Enums
Imports Talmedor.WinAPI
Imports Talmedor.WinAPI.User32
Imports Talmedor.WinAPI.User32Enums
Imports Talmedor.WinAPI.User32Structs

Namespace Display
''' <summary>
''' Monitor rectangles and cursor positions are screen pixels. Window Left, Top, Width and Height
''' are WPF units, converted only where a presentation source exists.
''' </summary>
Public Class MonitorHelper

    ''' <summary>
    ''' Returns the information about all the monitors in the system.
    ''' </summary>
    ''' <returns>List with monitor information or null if the function failed.</returns>
    Public Shared Function GetMonitors() As List(Of MonitorInfo)
        Dim monitors As List(Of MonitorInfo) = New List(Of MonitorInfo)

        If Not User32.EnumDisplayMonitors(IntPtr.Zero, IntPtr.Zero,
            Function(ByVal hMonitor As IntPtr, ByVal hdcMonitor As IntPtr, ByRef lprcMonitor As Rect32, ByVal dwData As IntPtr) As Boolean
                Dim info As MonitorInfoEx = Nothing
                info = New MonitorInfoEx()
                ' cbSize tells GetMonitorInfo which structure it was given, so it must match the
                ' marshaled size of MonitorInfoEx.
                info.Size = 104

                ' A monitor whose information cannot be read is skipped, and returning True keeps
                ' the enumeration going.
                If Not User32.GetMonitorInfo(hMonitor, info) Then
                    ' Continue.
                    Return True
                End If

                ' Sizes are in pixels: Left -1920 and Right 0 is 1920 wide. The primary flag is
                ' the only one Windows defines here, so any nonzero dwFlags means primary.
                monitors.Add(New MonitorInfo() With
                    {
                        .Width = (info.Monitor.Right - info.Monitor.Left),
                        .Height = (info.Monitor.Bottom - info.Monitor.Top),
                        .MonitorArea = New Rect(New Point(info.Monitor.Left, info.Monitor.Top), New Point(info.Monitor.Right, info.Monitor.Bottom)),
                        .WorkArea = New Rect(New Point(info.WorkArea.Left, info.WorkArea.Top), New Point(info.WorkArea.Right, info.WorkArea.Bottom)),
                        .IsPrimary = (info.dwFlags <> 0),
                        .DeviceName = info.DeviceName
                    })

                ' Continue.
                Return True
            End Function, IntPtr.Zero) Then
            Return Nothing
        End If

        Return monitors
    End Function

#Region "Window Handling"

    ''' <summary>
    ''' Initialize the window (show, hide) so we can get a valid window handle for the window.
    ''' </summary>
    ''' <param name="wnd">The window object</param>
    ''' <param name="wndInfo">The window settings object</param>
    Public Shared Sub InitializeAndPositionWindow(ByRef wnd As Window, wndInfo As WindowStateInfo)
        ' Initialize window.
        InitializeWindow(wnd)

        ' After InitializeWindow the window has a presentation source, so a Maximized setting is
        ' applied directly instead of on Loaded.
        PositionWindow(wnd, wndInfo)
    End Sub

    Public Shared Sub PositionWindow(ByRef wnd As Window, wndInfo As WindowStateInfo)
        ' Settings exist.
        If wnd Is Nothing OrElse wndInfo Is Nothing Then
            Return
        End If

        ' Get all the monitors.
        Dim monitorFound As Boolean = False

        ' Only the stored screen location decides whether the saved placement is used. If it lies
        ' in no monitor's work area, the window keeps its current position and size.
        For Each monitor In GetMonitors()
            ' Matching monitor was found.
            If monitor.IsLocationInsideWorkArea(wndInfo.ScreenLocation) Then
                monitorFound = True
                Exit For
            End If
        Next

        ' Position the window.
        wnd.Visibility = wndInfo.Visibility

        ' If no monitor was found, the window is off-screen and keeps its default position.
        If monitorFound Then
            wnd.WindowStartupLocation = WindowStartupLocation.Manual
            wnd.Left = wndInfo.RelativeLocation.X
            wnd.Top = wndInfo.RelativeLocation.Y
            wnd.Width = wndInfo.Size.Width
            wnd.Height = wndInfo.Size.Height
        End If

        ' Should it always start Maximized?
        If wndInfo.Maximized AndAlso PresentationSource.FromVisual(wnd) Is Nothing Then
            ' Without a presentation source the window was never shown, so maximizing waits for
            ' Loaded, after the position above is in place.
            AddHandler wnd.Loaded, AddressOf Window_Loaded
        ElseIf wndInfo.Maximized Then
            wnd.WindowState = WindowState.Maximized
        End If
    End Sub

    ''' <summary>
    ''' Initialize the window (show, hide) so we can get a valid window handle for the window.
    ''' </summary>
    ''' <param name="wnd">The window object</param>
    Public Shared Sub InitializeWindow(ByRef wnd As Window)
        ' Store proper values that will be used later.
        Dim width As Double = wnd.Width
        Dim height As Double = wnd.Height
        Dim minHeight As Double = wnd.MinHeight
        Dim minWidth As Double = wnd.MinWidth
        Dim style As WindowStyle = wnd.WindowStyle
        Dim showInTaskbar As Boolean = wnd.ShowInTaskbar
        Dim showActivated As Boolean = wnd.ShowActivated
        Dim resizeMode As ResizeMode = wnd.ResizeMode

        ' Set temporary values.
        wnd.Width = 0
        ' Zero size, no border, no taskbar button and no activation keep the Show and Hide below
        ' from being seen, and Normal keeps the window from showing maximized.
        wnd.Height = 0
        wnd.MinHeight = 0
        wnd.MinWidth = 0
        wnd.WindowStyle = WindowStyle.None
        wnd.ShowInTaskbar = False
        wnd.ShowActivated = False
        wnd.ResizeMode = ResizeMode.NoResize
        wnd.WindowState = WindowState.Normal

        ' Initialize window.
        wnd.Show()
        ' Show creates the window handle and presentation source, and they remain after Hide for
        ' later conversions and positioning.
        wnd.Hide()

        ' Restore proper values.
        wnd.Width = width
        wnd.Height = height
        wnd.MinHeight = minHeight
        wnd.MinWidth = minWidth
        wnd.WindowStyle = style
        wnd.ShowInTaskbar = showInTaskbar
        wnd.ShowActivated = showActivated
        ' WindowState is not saved, so it stays Normal afterwards.
        wnd.ResizeMode = resizeMode

        ' Window startup location is centered on screen, which was computed for the temporary zero size,
        ' fix the window's location.
        If wnd.WindowStartupLocation = WindowStartupLocation.CenterScreen Then
            ' With the screen center at 960, 540 and an 800 by 600 window, Left becomes 560 and
            ' Top becomes 240.
            wnd.Left -= (wnd.Width / 2)
            wnd.Top -= (wnd.Height / 2)
        End If
    End Sub

    ''' <summary>
    ''' Centers the window on the screen the point provided is on.
    ''' </summary>
    ''' <param name="wnd">The window to center.</param>
    ''' <param name="ptOnScreen">The point to search for.</param>
    Public Shared Sub CenterWindowOnScreen(ByRef wnd As Window, ptOnScreen As Point)
        ' Get all the monitors.
        For Each m In GetMonitors()
            ' Matching monitor was found.
            If m.IsLocationInsideMonitorArea(ptOnScreen) Then
                ' With no presentation source there is no transform, so pixels are used as WPF
                ' units directly; the two agree only at 96 DPI.
                If PresentationSource.FromVisual(wnd) Is Nothing Then
                    wnd.Left = (m.WorkArea.TopLeft.X + ((m.WorkArea.Width - wnd.Width) / 2))
                    wnd.Top = (m.WorkArea.TopLeft.Y + ((m.WorkArea.Height - wnd.Height) / 2))
                Else
                    ' At 150% scaling a 1920 by 1040 work area at 0, 0 has its center at 960, 520
                    ' pixels, which is 640, 346.67 units, so an 800 by 600 window gets Left 240
                    ' and Top 46.67.
                    Dim t = PresentationSource.FromVisual(wnd).CompositionTarget.TransformFromDevice
                    Dim screenCenter = t.Transform(New Point(
                                               m.WorkArea.TopLeft.X + (m.WorkArea.Width / 2),
                                               m.WorkArea.TopLeft.Y + (m.WorkArea.Height / 2)))
                    wnd.Left = screenCenter.X - (wnd.Width / 2)
                    wnd.Top = screenCenter.Y - (wnd.Height / 2)
                End If

                Return
            End If
        Next

        ' No monitor found, center on primary monitor.
        For Each m In GetMonitors()
            ' Reached when the point lies on no monitor. If no monitor reports itself primary, the
            ' window is left where it is.
            If m.IsPrimary Then
                If PresentationSource.FromVisual(wnd) Is Nothing Then
                    wnd.Left = (m.MonitorArea.TopLeft.X + ((m.MonitorArea.Width - wnd.Width) / 2))
                    wnd.Top = (m.MonitorArea.TopLeft.Y + ((m.MonitorArea.Height - wnd.Height) / 2))
                Else
                    Dim t = PresentationSource.FromVisual(wnd).CompositionTarget.TransformFromDevice
                    Dim screenCenter = t.Transform(New Point(
                                               m.WorkArea.TopLeft.X + (m.WorkArea.Width / 2),
                                               m.WorkArea.TopLeft.Y + (m.WorkArea.Height / 2)))
                    wnd.Left = screenCenter.X - (wnd.Width / 2)
                    wnd.Top = screenCenter.Y - (wnd.Height / 2)
                End If

                Return
            End If
        Next
    End Sub

    Private Shared Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DirectCast(sender, Window).WindowState = WindowState.Maximized
    End Sub

    ''' <summary>
    ''' Translates screen coordinates to WPF coordinates in WPF device independant units(DIPs).
    ''' </summary>
    ''' <param name="src">The window (needed to get PresentationSource in order to get transformation matrix).</param>
    ''' <param name="screenPoint">Screen coordinates.</param>
    ''' <returns>WPF system coordinates.</returns>
    Public Shared Function ScreenToWpf(ByRef src As Window, screenPoint As Point) As Point
        ' At 150% scaling the transform divides by 1.5, so screen point 1500, 900 becomes 1000,
        ' 600.
        If PresentationSource.FromVisual(src) Is Nothing Then Throw New ArgumentException("The src window is not properly initialized yet: it's lacking a PresentationSource.", NameOf(src))
        Return PresentationSource.FromVisual(src).CompositionTarget.TransformFromDevice.Transform(screenPoint)
    End Function

    ''' <summary>
    ''' Returns the position on screen a point is in.
    ''' </summary>
    ''' <param name="screenPoint">Screen coordinate to analyze.</param>
    Public Shared Function ScreenToQuadrant(screenPoint As Point) As QuadrantPosition
        For Each monitor In GetMonitors()
            If monitor.IsLocationInsideMonitorArea(screenPoint) Then
                Return monitor.PointInQuadrant(screenPoint)
            End If
        Next

        Return QuadrantPosition.Unknown
    End Function

#End Region

#Region "Monitor Information"

    ''' <summary>
    ''' Returns the current cursor position in screen coordinates.
    ''' </summary>
    Public Shared Function GetMouseCoords() As Point
        Dim cursorPos As New Point32()

        User32.GetCursorPos(cursorPos)

        Return New Point(cursorPos.X, cursorPos.Y)
    End Function

    ''' <summary>
    ''' Gets the monitor where the mouse is currently being hovered on.
    ''' </summary>
    Public Shared Function GetMonitorFromMouse() As MonitorInfo
        Dim ptMouse As Point = GetMouseCoords()

        ' Get all the monitors.
        For Each monitor In GetMonitors()
            ' Matching monitor was found.
            If monitor.IsLocationInsideMonitorArea(ptMouse) Then
                Return monitor
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Computes a window position at the monitor corner next to the taskbar, so the window is not hidden behind the taskbar.
    ''' </summary>
    Public Shared Function GetWindowPositionRespectingTaskBar(ByRef wnd As Window, Optional ByRef mi As MonitorInfo = Nothing, Optional margin As Thickness = Nothing) As Point
        If wnd Is Nothing Then
            ' Cannot get coordinates as the window object is not proper.
            Return New Point(0, 0)
        End If

        ' mi is ByRef, so a caller passing Nothing gets back the monitor under the mouse.
        If mi Is Nothing Then
            ' Get monitor where the mouse is on by default unless the client provides a proper monitor we need to work with.
            mi = GetMonitorFromMouse()
        End If

        If margin = Nothing Then
            ' Create a new monitor margin.
            margin = New Thickness(0, 0, 0, 0)
        End If

        ' The edge comes from the primary taskbar but is applied to mi's work area, which already
        ' leaves out the taskbar's space.
        Dim tb As TaskBar = New TaskBar()

        ' Handle the possible scenarios (top, right, bottom, left).
        Select Case tb.Position
            Case TaskBarPosition.Bottom
                ' ScreenToWpf throws unless the window has a presentation source. At 100% scaling,
                ' corner 1920, 1040, a 300 by 200 window and margins of 10 give 1610, 830.
                Dim screenBottomRight As Point = ScreenToWpf(wnd, mi.WorkArea.BottomRight)

                Return New Point(screenBottomRight.X - wnd.Width - margin.Right, screenBottomRight.Y - wnd.Height - margin.Bottom)

            Case TaskBarPosition.Left
                Dim screenBottomLeft As Point = ScreenToWpf(wnd, mi.WorkArea.BottomLeft)

                Return New Point(screenBottomLeft.X + margin.Left, screenBottomLeft.Y - wnd.Height - margin.Bottom)

            Case TaskBarPosition.Top
                Dim screenTopRight As Point = ScreenToWpf(wnd, mi.WorkArea.TopRight)

                Return New Point(screenTopRight.X - wnd.Width - margin.Right, screenTopRight.Y + margin.Top)

            Case TaskBarPosition.Right
                ' A right-hand taskbar also uses the bottom-right corner, which lies left of the
                ' taskbar because the work area ends there.
                Dim screenBottomRight As Point = ScreenToWpf(wnd, mi.WorkArea.BottomRight)

                Return New Point(screenBottomRight.X - wnd.Width - margin.Right, screenBottomRight.Y - wnd.Height - margin.Bottom)

            Case Else
                ' Something went wrong getting proper taskbar position, center.
                Dim screenCenter As Point = ScreenToWpf(wnd, New Point(
                                               mi.WorkArea.X + (mi.WorkArea.Width / 2),
                                               mi.WorkArea.Y + (mi.WorkArea.Height / 2)))

                Return New Point(screenCenter.X - (wnd.Width / 2), screenCenter.Y - (wnd.Height / 2))
        End Select
    End Function

    ''' <summary>
    ''' Moves the window to the monitor corner next to the taskbar, so the window is not hidden behind the taskbar.
    ''' </summary>
    Public Shared Sub SetWindowPositionRespectingTaskBar(ByRef wnd As Window, Optional ByRef mi As MonitorInfo = Nothing, Optional margin As Thickness = Nothing)
        Dim pos As Point = GetWindowPositionRespectingTaskBar(wnd, mi, margin)

        ' Set the window to the new position.
        wnd.Left = pos.X
        wnd.Top = pos.Y
    End Sub

    ''' <summary>
    ''' Moves the window to the monitor corner next to the taskbar, so the window is not hidden behind the taskbar, and shows it.
    ''' </summary>
    Public Shared Sub ShowWindowPositionRespectingTaskBar(ByRef wnd As Window, Optional ByRef mi As MonitorInfo = Nothing, Optional margin As Thickness = Nothing)
        SetWindowPositionRespectingTaskBar(wnd, mi, margin)

        ' Show the window.
        wnd.Visibility = Visibility.Visible
    End Sub

#End Region

End Class
End Namespace
