' Wraps a Windows Forms tray icon so WPF code can use it. Its mouse and click events are forwarded
' as WPF-style events, and its image can be set from a BitmapImage or from an application pack
' resource. The tray icon reports movement but not leaving, so MouseMove records the cursor
' position and restarts a dispatcher timer. When a later tick finds the cursor somewhere else, a
' leave event fires and the entered state resets. MouseLeaveDelay sets that timer's interval, and
' Dispose stops the timer and disposes the tray icon.
Imports System.IO
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports Talmedor.WinAPI.User32Structs

Imports Talmedor.WinAPI


Namespace Controls
Public Class NotifyIconExt
    Implements IDisposable

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag is set even when disposing is False, so any later call does nothing and the
        ' timer and tray icon are released at most once.
        If Not Me._disposedValue Then
            If disposing Then
                Me._delayTimer.Stop()
                Me._notifyIcon.Dispose()
            End If
        End If
        Me._disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Не изменяйте этот код. Разместите код очистки в методе Dispose(ByVal disposing As Boolean).
        Me.Dispose(True)
    End Sub

#Region "Private"
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to the tray icon's events without explicit
    ''' AddHandler calls.
    ''' </summary>
    Private WithEvents _notifyIcon As Forms.NotifyIcon
    ''' <summary>
    ''' The 100 ms starting interval matches the default of _mouseLeaveDelay, so the timer agrees
    ''' with MouseLeaveDelay before it is ever set.
    ''' </summary>
    Private WithEvents _delayTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, 100)}
    ''' <summary>
    ''' Holds the screen cursor position recorded on the last MouseMove, which each timer tick
    ''' compares against.
    ''' </summary>
    Private _currentMousePosition As Point32

    ''' <summary>
    ''' True from the first move over the icon until a leave is detected, so TrayIconMouseEnter
    ''' fires once per hover instead of on every move.
    ''' </summary>
    Private _mouseEntered As Boolean
    Private _mouseLeaveDelay As Integer = 100 'in ms
    Private _disposedValue As Boolean
#End Region

#Region "Public"
    Public Property Visible As Boolean
        Get
            If _notifyIcon IsNot Nothing Then Return _notifyIcon.Visible
            Return False
        End Get
        Set(value As Boolean)
            If _notifyIcon IsNot Nothing Then _notifyIcon.Visible = value

        End Set
    End Property

    Public Property ToolTip As String
        Get
            If _notifyIcon IsNot Nothing Then Return _notifyIcon.Text
            Return String.Empty
        End Get
        Set(value As String)
            If _notifyIcon IsNot Nothing Then _notifyIcon.Text = value
        End Set
    End Property

    Public Property MouseLeaveDelay As Integer
        Get
            Return _mouseLeaveDelay
        End Get
        Set(value As Integer)
            ' Only a changed value rebuilds the interval. A new interval takes effect on the
            ' running timer's next cycle.
            If _mouseLeaveDelay <> value Then
                _mouseLeaveDelay = value

                If _delayTimer IsNot Nothing Then _delayTimer.Interval = New TimeSpan(0, 0, 0, 0, _mouseLeaveDelay)
            End If
        End Set
    End Property

#Region "Events"
    Public Event TrayIconMouseDown(sender As Object, e As Windows.Input.MouseButtonEventArgs)
    Public Event TrayIconMouseUp(sender As Object, e As Windows.Input.MouseButtonEventArgs)
    Public Event TrayIconMouseMove(sender As Object, e As Windows.Input.MouseEventArgs)
    Public Event TrayIconMouseEnter(sender As Object, e As Windows.Input.MouseEventArgs)
    Public Event TrayIconMouseLeave(sender As Object, e As Windows.Input.MouseEventArgs)
    Public Event TrayIconMouseClick(sender As Object, e As Windows.Input.MouseEventArgs)
    Public Event TrayIconMouseDoubleClick(sender As Object, e As Windows.Input.MouseEventArgs)

    Public Event TrayIconClick(sender As Object, e As EventArgs)
    Public Event TrayIconDoubleClick(sender As Object, e As EventArgs)
#End Region

#End Region

#Region "Ctor"
    Public Sub New()
        _notifyIcon = New Forms.NotifyIcon
        _notifyIcon.Visible = True
    End Sub

    ''' <summary>
    ''' Each overload first calls New() so the tray icon exists before ToolTip and SetIcon, which do
    ''' nothing without it.
    ''' </summary>
    Public Sub New(toolTipText As String)
        Me.New()
        ToolTip = toolTipText
    End Sub

    Public Sub New(toolTipText As String, relSource As String)
        Me.New()
        ToolTip = toolTipText
        SetIcon(relSource)
    End Sub

    Public Sub New(toolTipText As String, relSource As String, mLeaveDelay As Integer)
        Me.New()
        ToolTip = toolTipText
        SetIcon(relSource)
        MouseLeaveDelay = mLeaveDelay
    End Sub
#End Region

    ''' <summary>
    ''' Encodes the image as BMP in memory, reloads it as a GDI+ bitmap and takes a native icon
    ''' handle from it. The icon built from that handle is cloned because the temporary icon is
    ''' disposed at End Using and the handle is destroyed right after. The previous icon is captured
    ''' before the swap and disposed only once the new one is assigned.
    ''' </summary>
    Public Sub SetIcon(bmi As BitmapImage)
        If _notifyIcon Is Nothing Then Return

        Using ms As New MemoryStream()
            Dim enc = New BmpBitmapEncoder()
            enc.Frames.Add(BitmapFrame.Create(bmi))
            enc.Save(ms)
            ms.Position = 0
            Using bmp As New System.Drawing.Bitmap(ms)
                Dim hIcon = bmp.GetHicon()
                Dim oldIcon = _notifyIcon.Icon
                Using tmpIcon = System.Drawing.Icon.FromHandle(hIcon)
                    _notifyIcon.Icon = CType(tmpIcon.Clone(), System.Drawing.Icon)
                End Using
                ' Icon.FromHandle does not take ownership of the handle, so it is destroyed here
                ' explicitly.
                User32.DestroyIcon(hIcon)
                If oldIcon IsNot Nothing Then oldIcon.Dispose()
            End Using
        End Using

    End Sub

    Public Sub SetIcon(relSource As String)
        If _notifyIcon Is Nothing Then Return
        If String.IsNullOrWhiteSpace(relSource) Then Return
        If Not relSource.StartsWith("/") Then relSource = "/" & relSource

        Using myStream As Stream = Application.GetResourceStream(New Uri("pack://application:,,," & relSource)).Stream
            If myStream Is Nothing Then Return
            _notifyIcon.Icon = New System.Drawing.Icon(myStream)
        End Using
    End Sub

#Region "Private Methods"
    Private Sub _notifyIcon_MouseClick(sender As Object, e As Windows.Forms.MouseEventArgs) Handles _notifyIcon.MouseClick
        ' The Windows Forms button and position are dropped. The WPF arguments carry only the
        ' primary mouse device and a tick-count timestamp, and the sender is the tray icon itself,
        ' whereas down and up events pass this wrapper.
        RaiseEvent TrayIconMouseClick(sender, New Windows.Input.MouseEventArgs(Windows.Input.InputManager.Current.PrimaryMouseDevice, Environment.TickCount))
    End Sub

    Private Sub _notifyIcon_MouseDoubleClick(sender As Object, e As Windows.Forms.MouseEventArgs) Handles _notifyIcon.MouseDoubleClick
        RaiseEvent TrayIconMouseDoubleClick(sender, New Windows.Input.MouseEventArgs(Windows.Input.InputManager.Current.PrimaryMouseDevice, Environment.TickCount))
    End Sub

    Private Sub _notifyIcon_MouseDown(sender As Object, e As Windows.Forms.MouseEventArgs) Handles _notifyIcon.MouseDown
        ' Left is the fallback, so a button value matching no case, such as None, is reported as
        ' Left.
        Dim btn = Windows.Input.MouseButton.Left

        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                btn = Windows.Input.MouseButton.Left
            Case Windows.Forms.MouseButtons.Middle
                btn = Windows.Input.MouseButton.Middle
            Case Windows.Forms.MouseButtons.Right
                btn = Windows.Input.MouseButton.Right
            Case Windows.Forms.MouseButtons.XButton1
                btn = Windows.Input.MouseButton.XButton1
            Case Windows.Forms.MouseButtons.XButton2
                btn = Windows.Input.MouseButton.XButton2
        End Select
        RaiseEvent TrayIconMouseDown(Me, New Windows.Input.MouseButtonEventArgs(Windows.Input.InputManager.Current.PrimaryMouseDevice, Environment.TickCount, btn))

    End Sub

    Private Sub _notifyIcon_MouseUp(sender As Object, e As Windows.Forms.MouseEventArgs) Handles _notifyIcon.MouseUp
        Dim btn = Windows.Input.MouseButton.Left

        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                btn = Windows.Input.MouseButton.Left
            Case Windows.Forms.MouseButtons.Middle
                btn = Windows.Input.MouseButton.Middle
            Case Windows.Forms.MouseButtons.Right
                btn = Windows.Input.MouseButton.Right
            Case Windows.Forms.MouseButtons.XButton1
                btn = Windows.Input.MouseButton.XButton1
            Case Windows.Forms.MouseButtons.XButton2
                btn = Windows.Input.MouseButton.XButton2
        End Select
        RaiseEvent TrayIconMouseUp(Me, New Windows.Input.MouseButtonEventArgs(Windows.Input.InputManager.Current.PrimaryMouseDevice, Environment.TickCount, btn))
    End Sub

    Private Sub _notifyIcon_MouseMove(sender As Object, e As Windows.Forms.MouseEventArgs) Handles _notifyIcon.MouseMove
        ' Stopping and restarting on every move means the first tick comes one full interval after
        ' the last movement over the icon.
        _delayTimer.Stop()
        User32.GetCursorPos(_currentMousePosition)
        If _mouseEntered = False Then
            _mouseEntered = True
            RaiseEvent TrayIconMouseEnter(sender, New Windows.Input.MouseEventArgs(Windows.Input.InputManager.Current.PrimaryMouseDevice, Environment.TickCount))
        End If
        RaiseEvent TrayIconMouseMove(sender, New Windows.Input.MouseEventArgs(Windows.Input.InputManager.Current.PrimaryMouseDevice, Environment.TickCount))
        ' The timer keeps ticking after this until a tick sees the cursor elsewhere, so the check
        ' repeats while the pointer rests on the icon.
        _delayTimer.Start()
    End Sub

    Private Sub _notifyIcon_Click(sender As Object, e As EventArgs) Handles _notifyIcon.Click
        ' Click and DoubleClick pass the original EventArgs through unchanged, alongside the
        ' separate MouseClick and MouseDoubleClick forwards.
        RaiseEvent TrayIconClick(sender, e)
    End Sub

    Private Sub _notifyIcon_DoubleClick(sender As Object, e As EventArgs) Handles _notifyIcon.DoubleClick
        RaiseEvent TrayIconDoubleClick(sender, e)
    End Sub

    Private Sub _delayTimer_Tick(sender As Object, e As EventArgs) Handles _delayTimer.Tick
        Dim cursorPos As New Point32
        User32.GetCursorPos(cursorPos)

        ' Any difference counts as leaving. With a 100 ms delay, a cursor recorded at (1500, 1050)
        ' that has moved off the icon gives a different point on the next tick, so
        ' TrayIconMouseLeave fires and the timer stops until the next move.
        If cursorPos <> _currentMousePosition Then
            RaiseEvent TrayIconMouseLeave(Me, New Windows.Input.MouseEventArgs(Windows.Input.InputManager.Current.PrimaryMouseDevice, Environment.TickCount))
            _mouseEntered = False
            _delayTimer.Stop()
        End If
    End Sub

#End Region


End Class
End Namespace
