Imports Near.Core
Imports Near.ViewModels
Imports Talmedor.Util
Imports Near.Util
Imports Talmedor.Util.EventArguments
Imports Talmedor.Controls
Imports Talmedor.Controls.EventArguments
Imports Talmedor.Display
Imports System.ComponentModel
Imports Near.Util.Common.ExtensionMethods
Imports Talmedor.Logging
Imports Talmedor.Logging.Configuration

Namespace Views
''' <summary>
''' Map window that hides itself to the tray on close unless CloseWindow is set, and records its
''' placement in the NearManager's AppSettings.
''' </summary>
Public Class TacticalMapView
    ''' <summary>
    ''' Taken from the view model's NearMngr in the constructor; WithEvents lets the window respond
    ''' to its full-screen changes.
    ''' </summary>
    Private WithEvents _nearManager As NearManager
    Public Property CloseWindow As Boolean
    ''' <summary>
    ''' Kept alongside DataContext so that the view model's SaveSettings event can be relayed.
    ''' </summary>
    Private WithEvents _vm As TacticalMapViewModel
    Public Event WindowTrayed(sender As Object, e As EventArgs)
    Public Event SaveSettings(sender As Object, e As EventArgs)
    ''' <summary>
    ''' The getter reads DataContext, so if DataContext is set elsewhere, the getter returns the new
    ''' object while _vm still points at the old one.
    ''' </summary>
    Public Property ViewModel As ViewModels.TacticalMapViewModel
        Set(value As ViewModels.TacticalMapViewModel)
            Me.DataContext = value
            _vm = value
        End Set
        Get
            Return CType(Me.DataContext, TacticalMapViewModel)
        End Get
    End Property
    ''' <summary>
    ''' vm must not be Nothing, because its NearMngr is read right away.
    ''' </summary>
    Public Sub New(vm As ViewModels.TacticalMapViewModel)
        InitializeComponent()
        ViewModel = vm
        _nearManager = vm.NearMngr
    End Sub

    Private Sub TacticalMapView_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Unless CloseWindow is True, the close is cancelled, the window is collapsed and
        ' WindowTrayed is raised.
        If Not CloseWindow Then
            e.Cancel = True
            Visibility = Visibility.Collapsed
            RaiseEvent WindowTrayed(Me, Nothing)
        End If
        ' Runs in both cases, so after a tray close the saved Visibility is Collapsed;
        ' PointToScreen gives the screen position of the client-area origin.
        _nearManager.AppSettings.TacticalMapWindowState = New WindowStateInfo With
            {.Maximized = Me.WindowState = Windows.WindowState.Maximized, .Visibility = Me.Visibility, _
             .RelativeLocation = New Point(Me.Left, Me.Top), .ScreenLocation = Me.PointToScreen(New Point(0, 0)), _
             .Size = New Size(Me.Width, Me.Height)}
    End Sub
    Public Sub SaveWindowState()
        _nearManager.AppSettings.TacticalMapWindowState = New WindowStateInfo With
            {.Maximized = Me.WindowState = Windows.WindowState.Maximized, .Visibility = Me.Visibility, _
             .RelativeLocation = New Point(Me.Left, Me.Top), .ScreenLocation = Me.PointToScreen(New Point(0, 0)), _
             .Size = New Size(Me.Width, Me.Height)}

        ' The ?. operator stores Nothing when no workspace has been attached yet, that is, before
        ' SourceInitialized.
        _nearManager.AppSettings.TacticalMapScrollInfo = ViewModel.Ws?.GetScrollInfo()
    End Sub
    ''' <summary>
    ''' Passes the view model's SaveSettings on with its original sender and arguments.
    ''' </summary>
    Private Sub _vm_SaveSettings(sender As Object, e As EventArgs) Handles _vm.SaveSettings
        RaiseEvent SaveSettings(sender, e)
    End Sub
    Private Sub _nearManager_TacticalMapTopMostChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _nearManager.TacticalMapTopMostChanged
    End Sub
    Private Sub _nearManager_TacticalMapFullScreenChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _nearManager.TacticalMapFullScreenChanged
        ' Full screen removes the border and title bar; WindowState itself is not changed here.
        If e.NewValue = True Then
            Me.WindowStyle = Windows.WindowStyle.None
        Else
            Me.WindowStyle = Windows.WindowStyle.SingleBorderWindow
        End If
    End Sub

    Private Sub FindSystemSearchComboBox_SetFilter(sender As Object, e As SetFilterEventArgs) Handles FindSystemSearchComboBox.SetFilter
        ' Marks every filter request as handled without applying any filter.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The workspace is attached and positioned before InitializeAsync is awaited; because this is
    ''' an Async Sub, exceptions from initialization are not caught here.
    ''' </summary>
    Private Async Sub TacticalMapView_SourceInitialized(sender As Object, e As EventArgs) Handles Me.SourceInitialized
        ViewModel.Ws = TacticalWorkSpace.PART_WorkSpace
        ViewModel.Ws.InitialPosition = Enums.InitialPositions.Default
        Await ViewModel.InitializeAsync()

    End Sub
    ''' <summary>
    ''' Walks the visual tree depth-first and yields each descendant of type T, each parent before
    ''' its children; it yields nothing for Nothing and never yields depObj itself.
    ''' </summary>
    Public Iterator Function FindVisualChildren(Of T As DependencyObject)(ByVal depObj As DependencyObject) As IEnumerable(Of T)
        If depObj IsNot Nothing Then
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(depObj, i)
                If child IsNot Nothing AndAlso TypeOf child Is T Then
                    Yield DirectCast(child, T)
                End If

                ' Each level of depth adds a nested iterator, so very deep trees cost more per
                ' item.
                For Each childOfChild As T In FindVisualChildren(Of T)(child)
                    Yield childOfChild
                Next
            Next
        End If
    End Function
End Class
End Namespace
