Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media.Animation

Public Class TrayPopupWindow
    Private WithEvents _nearManager As Core.NearManager
    ''' <summary>
    ''' Holds the directory part of the executing assembly's path, cut at its last backslash, so a
    ''' location such as "D:\Apps\Near.exe" yields "D:\Apps" without a trailing separator.
    ''' </summary>
    Private ReadOnly _currentLocation As String = Reflection.Assembly.GetExecutingAssembly().Location.Substring(0, Reflection.Assembly.GetExecutingAssembly().Location.LastIndexOf("\", System.StringComparison.CurrentCulture))
    ''' <summary>
    ''' When False, a close request only hides the window (see the Closing handler), so the owner
    ''' must set this to True before calling Close to really close it.
    ''' </summary>
    Public Property CloseWindow As Boolean
    Public Event ButtonClicked(sender As Object, e As RoutedEventArgs)
    Public Event WindowTrayed(sender As Object, e As EventArgs)

    Public Sub New(nearManager As Core.NearManager)
        InitializeComponent()
        _nearManager = nearManager
    End Sub

    Public Sub Initialize()
        CreateShowAnimation()
        CreateHideAnimation()
    End Sub

    ''' <summary>
    ''' Cancelling the close keeps the window object alive so it can be shown again; WindowTrayed is
    ''' raised with Nothing as its event args.
    ''' </summary>
    Private Sub TrayPopupWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If CloseWindow = False Then
            e.Cancel = True
            Me.Visibility = Windows.Visibility.Collapsed
            RaiseEvent WindowTrayed(Me, Nothing)
        Else
            ' Do nothing, just allow closing
        End If
    End Sub


    ''' <summary>
    ''' Close goes through the Closing handler above, so this button only hides the popup unless
    ''' CloseWindow is True.
    ''' </summary>
    Private Sub TrayPopupCloseButton_Click(sender As Object, e As RoutedEventArgs) Handles TrayPopupCloseButton.Click
        Me.Close()
    End Sub

#Region "Show- and Hide-Animations"
    Private WithEvents _showStoryBoard As Storyboard
    Private WithEvents _hideStoryBoard As Storyboard
    ''' <summary>
    ''' Each flag is True while its storyboard is idle; it is set False when the storyboard is begun
    ''' and back to True by its Completed handler.
    ''' </summary>
    Private _showStoryBoardCompleted As Boolean = True
    Private _hideStoryBoardCompleted As Boolean = True

    Private Sub CreateShowAnimation()
        ' The storyboard is built once; after Freeze it cannot change, so a new TrayPopupOpacity
        ' only takes effect when Initialize rebuilds both storyboards.
        _showStoryBoard = New Storyboard() With {.BeginTime = New TimeSpan(0)}

        Dim animation As New DoubleAnimation() With {
                .From = 0.0,
                .[To] = _nearManager.Settings.TrayPopupOpacity,
                .RepeatBehavior = New RepeatBehavior(1),
                .FillBehavior = FillBehavior.HoldEnd,
                .AutoReverse = False,
                .Duration = New Duration(New TimeSpan(0, 0, 0, 0)) ' time in seconds
                }

        Storyboard.SetTargetProperty(animation, New PropertyPath("Opacity"))
        _showStoryBoard.Children.Add(animation)
        _showStoryBoard.Freeze()
    End Sub

    Private Sub CreateHideAnimation()
        _hideStoryBoard = New Storyboard() With {.BeginTime = New TimeSpan(0)}

        Dim animation As New DoubleAnimation() With {
             .From = _nearManager.Settings.TrayPopupOpacity,
            .[To] = 0.0,
            .RepeatBehavior = New RepeatBehavior(1),
            .FillBehavior = FillBehavior.HoldEnd,
            .AutoReverse = False,
            .Duration = New Duration(New TimeSpan(0, 0, 0, 0)) ' time in seconds 
        }

        Storyboard.SetTargetProperty(animation, New PropertyPath("Opacity"))
        _hideStoryBoard.Children.Add(animation)
        _hideStoryBoard.Freeze()
    End Sub

    ''' <summary>
    ''' Initialize must run first; before that both storyboards are Nothing. If a hide is still
    ''' running, it is stopped and the configured opacity is set directly instead of starting the
    ''' show storyboard from zero.
    ''' </summary>
    Public Sub ShowAnimate()
        If _hideStoryBoardCompleted = False AndAlso _hideStoryBoard IsNot Nothing AndAlso BorderGrid IsNot Nothing Then
            _hideStoryBoard.Stop(BorderGrid)
            BorderGrid.Opacity = _nearManager.Settings.TrayPopupOpacity
            Me.Visibility = Windows.Visibility.Visible
        ElseIf _showStoryBoard IsNot Nothing Then
            Me.Visibility = Windows.Visibility.Visible
            _showStoryBoardCompleted = False
            ' Passing True makes the storyboard controllable, which HideAnimate needs so that
            ' Stop(BorderGrid) can interrupt it.
            _showStoryBoard.Begin(BorderGrid, True)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors ShowAnimate. An unfinished show is cut off at opacity 0 and hidden at once.
    ''' Otherwise the window stays visible until the hide storyboard's Completed handler collapses
    ''' it.
    ''' </summary>
    Public Sub HideAnimate()
        If _showStoryBoardCompleted = False AndAlso _showStoryBoard IsNot Nothing AndAlso BorderGrid IsNot Nothing Then
            _showStoryBoard.Stop(BorderGrid)
            BorderGrid.Opacity = 0.0
            Me.Visibility = Windows.Visibility.Collapsed
        ElseIf _hideStoryBoard IsNot Nothing Then
            _hideStoryBoardCompleted = False
            _hideStoryBoard.Begin(BorderGrid, True)
        End If
    End Sub

    Private Sub _showStoryBoard_Completed(sender As Object, e As EventArgs) Handles _showStoryBoard.Completed
        _showStoryBoardCompleted = True
    End Sub

    Private Sub _hideStoryBoard_Completed(sender As Object, e As EventArgs) Handles _hideStoryBoard.Completed
        _hideStoryBoardCompleted = True
        Me.Visibility = Windows.Visibility.Collapsed
    End Sub
#End Region

    ''' <summary>
    ''' A single handler serves all seven buttons and forwards the original sender, so subscribers
    ''' tell the buttons apart by sender; focus moves to the title bar first.
    ''' </summary>
    Private Sub ButtonClickedHandler(sender As Object, e As RoutedEventArgs) Handles RadarToggleBtn.Click, NigsToggleBtn.Click, TacticalMapBtn.Click, SettingsBtn.Click, SetupBtn.Click, AboutBtn.Click, ExitBtn.Click
        TitleBar.Focus()
        RaiseEvent ButtonClicked(sender, e)
    End Sub

End Class
