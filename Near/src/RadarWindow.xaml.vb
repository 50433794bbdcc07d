' Code-behind for a borderless radar window that a NearManager draws intel onto, through the
' canvas handed over in the constructor. Manager events drive the window: when intel is rendered,
' it may show or activate itself, start an auto-hide timer and blink its border, while
' setting-change events switch resize and taskbar behaviour. Closing normally hides the window to
' the tray instead of closing it, so auto-hide and the close button both just hide it. Position,
' size and visibility are stored in the app settings on every close attempt.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Near.Core
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.IntelEntities
Imports Talmedor.Display
Imports Talmedor.Util.EventArguments

Public Class RadarWindow
    Private WithEvents _nearManager As NearManager
    ''' <summary>
    ''' Directory of the running assembly: the path is cut just before its last backslash.
    ''' </summary>
    Private ReadOnly _currentLocation As String = Assembly.GetExecutingAssembly().Location.Substring(0, Assembly.GetExecutingAssembly().Location.LastIndexOf("\", StringComparison.CurrentCulture))
    ''' <summary>
    ''' Backing field for CloseWindow; while False, a close request only hides the window.
    ''' </summary>
    Private _CloseWindow As Boolean
    Private _bwr As BorderlessWindowResizer
    Private WithEvents _resizeDelayTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, 250)}
    Private WithEvents _blinkStoryBoard As Storyboard
    ''' <summary>
    ''' Set by the storyboard's Completed event, and cleared whenever a blink starts; tells the
    ''' render handler whether a blink may still be running.
    ''' </summary>
    Private _blinkCompleted As Boolean
    ''' <summary>
    ''' Auto-hide delay; each start takes it from the settings (TimeToCloseRadar, in ms), also
    ''' when the value was loaded with them and no RadarAutoHideTimeChanged was raised.
    ''' </summary>
    Private WithEvents _radarVisibilityResetTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 30)}
    Public Event CloseApplication(ByVal sender As Object, ByVal e As EventArgs)
    Public Event WindowTrayed(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New(ByVal nearManager As NearManager)
        InitializeComponent()
        ' Giving the manager this window's canvas is what lets intel rendering draw into the
        ' radar.
        Me._nearManager = nearManager

        _nearManager.RadarCanvas = Me.RadarCanvas
    End Sub

#Region "Properties"
    Public Property CloseWindow As Boolean
        Get
            Return _CloseWindow
        End Get
        Set(ByVal value As Boolean)
            _CloseWindow = value
        End Set
    End Property

#End Region

#Region "EventHandlers"

    ''' <summary>
    ''' Runs for every Close() call, including the auto-hide timer's. The settings are written
    ''' whether or not the close is cancelled. When the window is trayed, the stored Visibility is
    ''' Hidden because it is set first.
    ''' </summary>
    Private Sub RadarWindow_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        If CloseWindow = False Then
            e.Cancel = True
            Me.Visibility = Windows.Visibility.Hidden
            RaiseEvent WindowTrayed(Me, Nothing)
        End If
        _nearManager.AppSettings.RadarWindowState = New WindowStateInfo With
                                                    {
                                                        .Maximized = WindowState = WindowState.Maximized,
                                                        .Visibility = Visibility,
                                                        .RelativeLocation = New Point(Left, Top),
                                                        .ScreenLocation = PointToScreen(New Point(0, 0)),
                                                        .Size = New Size(Width, Height)
                                                    }
    End Sub


    Private Sub RadarCloseButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles RadarCloseButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Same snapshot as the Closing handler, for callers that need to save without a close attempt.
    ''' </summary>
    Public Sub SaveWindowState()
        _nearManager.AppSettings.RadarWindowState = New WindowStateInfo With
                                                    {
                                                        .Maximized = WindowState = WindowState.Maximized,
                                                        .Visibility = Visibility,
                                                        .RelativeLocation = New Point(Left, Top),
                                                        .ScreenLocation = PointToScreen(New Point(0, 0)),
                                                        .Size = New Size(Width, Height)
                                                    }
    End Sub

#Region "Mouse"
    ''' <summary>
    ''' Switching from CanResizeWithGrip to CanMinimize removes the grip before DragMove, which
    ''' blocks until the button is released. A window set to NoResize keeps that mode.
    ''' </summary>
    Private Sub BorderGrid_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles BorderGrid.MouseLeftButtonDown
        If e.LeftButton = MouseButtonState.Pressed Then
            If Me.ResizeMode <> ResizeMode.NoResize Then
                Me.ResizeMode = ResizeMode.CanMinimize
                Me.UpdateLayout()
            End If
            Me.DragMove()
        End If
    End Sub

    ''' <summary>
    ''' Handles Radar.MouseUp, not BorderGrid, and restores the grip only if resizing is enabled in
    ''' the settings. Minimize and maximize are disabled again because the mode allows them.
    ''' </summary>
    Private Sub BorderGrid_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Radar.MouseUp
        If Me.ResizeMode = Windows.ResizeMode.CanMinimize AndAlso _nearManager.Settings.RadarResizeEnabled = True Then
            Me.ResizeMode = Windows.ResizeMode.CanResizeWithGrip
            WindowHelper.DisableMinimize(Me)
            WindowHelper.DisableMaximize(Me)
            Me.UpdateLayout()
        End If
    End Sub
#End Region


#Region "Native Stuff"

    Private Sub _nearManager_RadarResizeEnabledChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _nearManager.RadarResizeEnabledChanged
        If e.NewValue Then
            Me.ResizeMode = ResizeMode.CanResizeWithGrip
            WindowHelper.DisableMinimize(Me)
            WindowHelper.DisableMaximize(Me)
        Else
            Me.ResizeMode = Windows.ResizeMode.NoResize
        End If
    End Sub

    Private Sub _nearManager_RadarTopMostChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _nearManager.RadarTopMostChanged
        ' A top-most radar is kept out of the taskbar, and a normal one appears in it.
        ShowInTaskbar = Not e.NewValue
    End Sub

#End Region


#End Region


    ''' <summary>
    ''' Re-renders at once on every size step; if IntelMngr is Nothing the null-conditional call
    ''' does nothing.
    ''' </summary>
    Private Sub RadarWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        _nearManager.IntelMngr?.RerenderIntel(_nearManager.IntelMngr?.CurrentSystem, False)
    End Sub

    Private Sub _resizeDelayTimer_Tick(sender As Object, e As EventArgs) Handles _resizeDelayTimer.Tick
        ' Stopping first makes each timer start produce a single re-render.
        _resizeDelayTimer.Stop()
        _nearManager.IntelMngr.RerenderIntel(_nearManager.IntelMngr.CurrentSystem, False)
    End Sub

    Private Sub _nearManager_NewIntelRendered(sender As Object, e As NewIntelRenderedEventArgs) Handles _nearManager.NewIntelRendered
        If e Is Nothing OrElse e.Intelligence Is Nothing Then
            Return
        End If
        ' The last received intel is counted as the user's own when its provider name matches the
        ' CharacterName of any listener.
        Dim Intel As Intel = e.Intelligence.GetLastReceivedIntel()
        Dim isSelf As Boolean
        If Intel IsNot Nothing Then
            Dim selfEn As Core.Entities.Listener
            For Each selfEn In _nearManager.Listeners.Listeners
                If selfEn IsNot Nothing AndAlso selfEn.CharacterName = Intel.IntelProviderName Then
                    isSelf = True
                    Exit For
                End If
            Next
        End If
        ' Own intel with IgnoreSelfPopUp set skips showing, activating and the auto-hide timer,
        ' but the blink below still runs.
        If _nearManager.Settings.IgnoreSelfPopUp AndAlso isSelf Then
        Else
            ' A hidden window is only made visible. An already visible window is brought to the
            ' front only when it is not top-most.
            If Visibility <> Windows.Visibility.Visible AndAlso _nearManager.Settings.ShowRadarOnIntelRender = True Then
                Visibility = Windows.Visibility.Visible
            Else
                If _nearManager.Settings.ShowRadarOnIntelRender AndAlso _nearManager.Settings.RadarTopMost = False Then
                    Activate()
                End If
            End If
            If _nearManager.Settings.AutomaticallyHideRadar = True Then
                ' The interval is read from the settings on each render, so a changed
                ' TimeToCloseRadar applies from the next intel.
                _radarVisibilityResetTimer.Interval = TimeSpan.FromMilliseconds(_nearManager.Settings.TimeToCloseRadar)
                _radarVisibilityResetTimer.Start()
            End If
        End If

        If _nearManager.Settings.BlinkOnIntelRender = True Then
            If _blinkStoryBoard Is Nothing Then
                _blinkStoryBoard = New Storyboard With {.BeginTime = New TimeSpan(0)}

                ' Opacity 1 → 0.2 in 500 ms and back again, which makes a 1 s cycle. Three repeats
                ' give about 3 s, and FillBehavior.Stop then returns the property to its base
                ' value.
                Dim tOpa As New DoubleAnimation With {.From = 1, .To = 0.2, .RepeatBehavior = New RepeatBehavior(3), .FillBehavior = FillBehavior.Stop, .AutoReverse = True, .Duration = New Duration(New TimeSpan(0, 0, 0, 0, 500))}
                Storyboard.SetTargetProperty(tOpa, New PropertyPath("BackgroundOpacity"))
                _blinkStoryBoard.Children.Add(tOpa)

                ' The WithEvents assignment above has already attached the Completed handler.
                ' Freezing lets the same storyboard be reused for each later blink.
                _blinkStoryBoard.Freeze()
                ' isControllable True is what allows the later Stop(OuterBorder) on this
                ' storyboard.
                _blinkStoryBoard.Begin(OuterBorder, True)
                _blinkCompleted = False
            Else
                ' A blink that is still running is stopped first, so a new intel restarts the
                ' three cycles from full opacity.
                If _blinkCompleted = False Then
                    _blinkStoryBoard.Stop(OuterBorder)
                End If
                _blinkStoryBoard.Begin(OuterBorder, True)
                _blinkCompleted = False
            End If
        End If
    End Sub

    Private Sub _blinkStoryBoard_Completed(sender As Object, e As EventArgs) Handles _blinkStoryBoard.Completed
        _blinkCompleted = True
    End Sub

    Private Sub _radarVisibilityResetTimer_Tick(sender As Object, e As EventArgs) Handles _radarVisibilityResetTimer.Tick
        _radarVisibilityResetTimer.Stop()
        ' Close() passes through the Closing handler, so with CloseWindow False this hides the
        ' window and raises WindowTrayed.
        Close()
    End Sub

    Private Sub _nearManager_RadarAutoHideTimeChanged(sender As Object, e As PropertyChangedExtEventArgs(Of ULong)) Handles _nearManager.RadarAutoHideTimeChanged
        _radarVisibilityResetTimer.Stop()
        ' Assigning a WithEvents field moves the Handles binding to the new timer, so its Tick
        ' still reaches the handler above. The new timer is not started here.
        _radarVisibilityResetTimer = New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, CInt(e.NewValue))}
    End Sub
End Class
