' Code-behind for a window that hides instead of closing and records its geometry in the
' application settings. It also switches resize modes around dragging and forwards search-filter
' and add actions to the manager's settings. The manager comes from the view model passed to the
' constructor and is shared by all handlers. The view model is initialised asynchronously once the
' window's source exists.
Imports System.ComponentModel
Imports System.ServiceModel.Configuration
Imports System.Windows
Imports Near.Core
Imports Near.ViewModels
Imports Talmedor
Imports Talmedor.Display
Imports Talmedor.Util.EventArguments
Namespace Views
Public Class NisWindow

#Region "Class level variables"

    ''' <summary>
    ''' WithEvents lets the NigsResizeEnabledChanged and NigsTopMostChanged handlers attach to it;
    ''' it must be set before Closing or MouseUp fire.
    ''' </summary>
    Private WithEvents _nearManager As NearManager

#End Region


#Region "Properties"

    ''' <summary>
    ''' While False, a close request is turned into hiding; set it True before calling Close to
    ''' really close.
    ''' </summary>
    Public Property CloseWindow As Boolean

    ''' <summary>
    ''' Backed by DataContext, so XAML bindings and this property always see the same object.
    ''' </summary>
    Public Property ViewModel As NisViewModel
        Get
            Return Me.DataContext
        End Get
        Set
            Me.DataContext = Value
        End Set
    End Property

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised with Nothing as its arguments whenever a close is cancelled and the window is
    ''' collapsed instead.
    ''' </summary>
    Public Event WindowTrayed(sender As Object, e As EventArgs)

#End Region

#Region "Constructors"

    Public Sub New(vm As NisViewModel)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.ViewModel = vm
        Me._nearManager = vm.NearMngr

    End Sub

#End Region

#Region "Event Handlers"

    Private Sub NisWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' The state is saved on both paths, so after a cancelled close the recorded Visibility is
        ' Collapsed, not Visible.
        If Me.CloseWindow = False Then
            e.Cancel = True
            Me.Visibility = Windows.Visibility.Collapsed
            RaiseEvent WindowTrayed(Me, Nothing)
        End If
        ' Same snapshot as SaveWindowState: RelativeLocation is Left/Top, while ScreenLocation is
        ' the client origin converted by PointToScreen.
        Me._nearManager.AppSettings.NisWindowState = New WindowStateInfo With {
            .Maximized = (Me.WindowState = Windows.WindowState.Maximized),
            .Visibility = Me.Visibility,
            .RelativeLocation = New System.Windows.Point(Me.Left, Me.Top),
            .ScreenLocation = Me.PointToScreen(New System.Windows.Point(0, 0)),
            .Size = New System.Windows.Size(Me.Width, Me.Height)
        }
    End Sub

    Private Sub NisCloseButton_Click(sender As Object, e As RoutedEventArgs) Handles NisCloseButton.Click
        Me.Close()
    End Sub

    Public Sub SaveWindowState()
        Me._nearManager.AppSettings.NisWindowState = New WindowStateInfo With {
            .Maximized = (Me.WindowState = Windows.WindowState.Maximized),
            .Visibility = Me.Visibility,
            .RelativeLocation = New System.Windows.Point(Me.Left, Me.Top),
            .ScreenLocation = Me.PointToScreen(New System.Windows.Point(0, 0)),
            .Size = New System.Windows.Size(Me.Width, Me.Height)
        }
    End Sub

    Private Sub BorderGrid_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles BorderGrid.MouseLeftButtonDown
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            ' A resizable window drops to CanMinimize while dragging; a NoResize window is left
            ' unchanged.
            If Me.ResizeMode <> ResizeMode.NoResize Then
                Me.ResizeMode = Windows.ResizeMode.CanMinimize
                Me.UpdateLayout()
            End If
            ' DragMove runs until the left button is released, so the mouse-up handler below sees
            ' the temporary mode.
            Me.DragMove()
        End If

    End Sub

    Private Sub BorderGrid_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles NisWindow.MouseUp
        ' Handles MouseUp for the whole window; grip resizing comes back only from CanMinimize and
        ' only if the setting still allows it.
        If Me.ResizeMode = ResizeMode.CanMinimize AndAlso Me._nearManager.Settings.NigsResizeEnabled Then
            Me.ResizeMode = ResizeMode.CanResizeWithGrip
            WindowHelper.DisableMinimize(Me)
            WindowHelper.DisableMaximize(Me)
            Me.UpdateLayout()
        End If
    End Sub

    ''' <summary>
    ''' Enabled gives grip resizing with minimize and maximize turned off through WindowHelper;
    ''' disabled gives NoResize.
    ''' </summary>
    Private Sub _nearManager_NigsResizeEnabledChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _nearManager.NigsResizeEnabledChanged
        If e.NewValue Then
            Me.ResizeMode = ResizeMode.CanResizeWithGrip
            WindowHelper.DisableMinimize(Me)
            WindowHelper.DisableMaximize(Me)
        Else
            Me.ResizeMode = ResizeMode.NoResize
        End If
    End Sub

    Private Sub _nearManager_NigsTopMostChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _nearManager.NigsTopMostChanged
        ' Inverted mapping: NewValue True gives ShowInTaskbar False, so a topmost window leaves
        ' the taskbar.
        Me.ShowInTaskbar = Not e.NewValue
    End Sub

    ''' <summary>
    ''' The zKillboard combo boxes list what the settings' filters let through for the typed text.
    ''' </summary>
    Private Sub ZkbEntitySearchComboBox_SetFilter(sender As Object, e As Talmedor.Controls.EventArguments.SetFilterEventArgs) Handles ZkbEntitySearchComboBox.SetFilter
        Me._nearManager.Settings.SetZkbEntityFilter(e.InclusiveFilter)
    End Sub

    Private Sub ZkbGroupSearchComboBox_SetFilter(sender As Object, e As Talmedor.Controls.EventArguments.SetFilterEventArgs) Handles ZkbGroupSearchComboBox.SetFilter
        Me._nearManager.Settings.SetZkbGroupFilter(e.InclusiveFilter)
    End Sub

    Private Sub AddZkbEntityButton_Click(sender As Object, e As RoutedEventArgs) Handles AddZkbEntityButton.Click
        Me._nearManager.Settings.AddCurrentZkbEntity()
    End Sub

    Private Sub AddZkbGroupButton_Click(sender As Object, e As RoutedEventArgs) Handles AddZkbGroupButton.Click
        Me._nearManager.Settings.AddCurrentZkbGroup()
    End Sub

    ''' <summary>
    ''' Async Sub, so InitializeAsync runs only after the handle exists and ViewModel has been set
    ''' by the constructor.
    ''' </summary>
    Private Async Sub NisWindow_SourceInitialized(sender As Object, e As EventArgs) Handles Me.SourceInitialized

        Await Me.ViewModel.InitializeAsync()

    End Sub

#End Region

End Class
End Namespace
