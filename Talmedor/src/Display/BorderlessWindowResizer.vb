Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Interop
Imports Talmedor.Display.Enums
Imports Talmedor.WinAPI

Namespace Display
''' <summary>
''' This resizer enables resizing of windows with just normal borders defined in XAML. Maximize/Minimize is not supported, only
''' click&amp;drag resizing is enabled.
''' </summary>
Public Class BorderlessWindowResizer

#Region "Variables"

    Private ReadOnly _cursors As Dictionary(Of BorderPosition, Cursor) =
        New Dictionary(Of BorderPosition, Cursor) _
        From {
            {BorderPosition.Left, Cursors.SizeWE},
            {BorderPosition.Right, Cursors.SizeWE},
            {BorderPosition.Top, Cursors.SizeNS},
            {BorderPosition.Bottom, Cursors.SizeNS},
            {BorderPosition.BottomLeft, Cursors.SizeNESW},
            {BorderPosition.TopRight, Cursors.SizeNESW},
            {BorderPosition.BottomRight, Cursors.SizeNWSE},
            {BorderPosition.TopLeft, Cursors.SizeNWSE}
        }

    ''' <summary>
    ''' Kept as passed, not copied: handlers are attached to the elements present now, and Dispose
    ''' detaches from whatever the array holds when it runs.
    ''' </summary>
    Private ReadOnly _borders As WindowBorder()
    ''' <summary>
    ''' Set only once the window's source is initialized, and Resize needs it, so resizing works
    ''' only after that point.
    ''' </summary>
    Private _hwndSource As HwndSource
    Private ReadOnly _window As Window

    Private Const _wmSysCommand As Integer = &H112
    Private Const _wmSetRedraw As Integer = &HB
    Private Const _wmEraseBkgnr As Integer = &H14

#End Region

#Region "Constants"

    Private Const _wmNclButtonDown As Integer = &HA1
    ''' <summary>
    ''' These are Win32 hit-test codes. Sent as the wParam of WM_NCLBUTTONDOWN, the value tells
    ''' Windows which part of the frame was pressed.
    ''' </summary>
    Private Const _htBorder As Integer = 18
    Private Const _htBottom As Integer = 15
    Private Const _htBottomLeft As Integer = 16
    Private Const _htBottomRight As Integer = 17
    Private Const _htCaption As Integer = 2
    Private Const _htLeft As Integer = 10
    Private Const _htRight As Integer = 11
    Private Const _htTop As Integer = 12
    Private Const _htTopLeft As Integer = 13
    Private Const _htTopRight As Integer = 14

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance used for resizing of the borderless window.
    ''' </summary>
    Public Sub New(window As Window, borders As WindowBorder())
        ' Validate arguments.
        If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
        If borders Is Nothing Then Throw New ArgumentNullException(NameOf(borders))

        ' Initialize member variables.
        _window = window
        _borders = borders

        ' Register for the *PreviewMouseLeftButtonDown* event for each windows border passed in the constructor so we can
        ' resize the window on the mouse left click & drag event inside of the handler for the said event.
        For Each border In _borders
            AddHandler border.Element.PreviewMouseLeftButtonDown, AddressOf Resize
        Next

        ' Register for the *SourceInitialized* event because we will acquire a handle to the window for WIN32 interop.
        AddHandler _window.SourceInitialized, AddressOf OnSourceInitialized
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Resizes the window at the border which received the mouse down, but before that the proper WIN32 message is sent.
    ''' </summary>
    Private Sub Resize(sender As Object, e As MouseButtonEventArgs)
        ' Single requires the sender to match exactly one border, so an element must not be
        ' registered under two positions.
        Dim border As WindowBorder = (From b In _borders Where b.Element.Equals(sender)).Single
        ' -1 is not a hit-test code; it stays only when the position has no case below.
        Dim message As Integer = -1

        ' It would be easier to first compare position to VerticalAndHorizontal then to Vertical and lastly to Horizontal,
        ' but in order to use Windows WIN32 API the item must exactly equal one of the _ht* constant values defined above.
        Select Case border.Position
            Case BorderPosition.Left
                message = _htLeft
            Case BorderPosition.TopLeft
                message = _htTopLeft
            Case BorderPosition.Top
                message = _htTop
            Case BorderPosition.TopRight
                message = _htTopRight
            Case BorderPosition.Right
                message = _htRight
            Case BorderPosition.BottomRight
                message = _htBottomRight
            Case BorderPosition.Bottom
                message = _htBottom
            Case BorderPosition.BottomLeft
                message = _htBottomLeft
        End Select

        ' A message is required for resizing so if none was set code here does not continue to executing the resize.
        If message <> -1 Then
            ' The mouse-down captured the mouse for WPF. Releasing it first lets Windows run its
            ' own sizing loop, which the message below starts as if that native frame edge had
            ' been pressed.
            User32.ReleaseCapture()
            User32.SendMessage(_hwndSource.Handle, User32Enums.MessageType.WM_NCLBUTTONDOWN, New IntPtr(message), IntPtr.Zero)
        End If
    End Sub

    ''' <summary>
    ''' Acquires the window handle required for WIN32 interop.
    ''' </summary>
    Private Sub OnSourceInitialized(sender As Object, e As EventArgs)
        ' The sender is the window, so this is the window's own HWND source.
        _hwndSource = DirectCast(PresentationSource.FromVisual(DirectCast(sender, System.Windows.Media.Visual)), HwndSource)
    End Sub

    ''' <summary>
    ''' Enables the dragging of the whole window if you click and drag on the window chrome (if any), for that be sure to bind this method to the chrome.
    ''' </summary>
    Private Sub OnMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        _window.DragMove()
    End Sub

    ''' <summary>
    ''' Disposes of the resizer by unregistering all the connected events.
    ''' </summary>
    Public Sub Dispose()
        For Each border In _borders
            ' AddressOf the same method on the same instance gives an equal delegate, so this
            ' removes the handler added in the constructor.
            RemoveHandler border.Element.PreviewMouseLeftButtonDown, AddressOf Resize
        Next

        RemoveHandler _window.SourceInitialized, AddressOf OnSourceInitialized
    End Sub

#End Region

End Class
End Namespace
