' A window that hides itself rather than closing unless CloseWindow is set, and saves its
' position, size and state into the manager's AppSettings on Closing or whenever SaveWindowState
' is called. A routed command bound at class level passes its execution to this window's own event
' first and then to NigSystem. Dragging the border grid drops the resize grip for the drag, and a
' later mouse-up puts it back when the setting allows. Character search disables the input until
' the manager reports completion, then a timer hides the status shortly after.
Imports System.Windows
Imports System.Windows.Input
Imports Talmedor.Display
Imports Talmedor.Controls
Imports Near.Localization
Imports Talmedor.Util.Extensions

Public Class NigsWindow
#Region "Fields"
    ''' <summary>
    ''' WithEvents wires the Handles clauses for the manager's events below, so those handlers run
    ''' only after the constructor assigns this field.
    ''' </summary>
    Private WithEvents _nearManager As Core.NearManager
#End Region

#Region "Properties"
    ''' <summary>
    ''' While False, Close only hides the window, so an owner must set this True before calling
    ''' Close to really close it.
    ''' </summary>
    Public Property CloseWindow As Boolean
#End Region

#Region "Events"
    Public Event WindowTrayed(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event OnCustomContentCommandOccurred(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
#End Region

#Region "Command"
    ''' <summary>
    ''' Shared, so every NigsWindow routes the same command instance; ContentCommand hands that
    ''' instance out for binding.
    ''' </summary>
    Public Shared ReadOnly CustomContentCommand As ICommand = New RoutedUICommand("CustomContentCommand", "CustomContentCommand", GetType(NigsWindow))
    Public ReadOnly Property ContentCommand As RoutedUICommand
        Get
            Return CustomContentCommand
        End Get
    End Property

    ''' <summary>
    ''' The handler is Shared, so it casts sender back to the window whose binding received the
    ''' command.
    ''' </summary>
    Private Shared Sub OnCustomContentCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        DirectCast(sender, NigsWindow).OnCustomContentCommandInternal(sender, e)
    End Sub

    ''' <summary>
    ''' Subscribers to OnCustomContentCommandOccurred run before NigSystem, and both get the
    ''' original sender and arguments.
    ''' </summary>
    Private Sub OnCustomContentCommandInternal(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        RaiseEvent OnCustomContentCommandOccurred(sender, e)
        _nearManager.NigSystem.OnCustomContentCommandOccurred(sender, e)
    End Sub
#End Region

#Region "Constructor"
    Public Sub New(ByVal nearManager As Core.NearManager)
        Me.InitializeComponent()
        CommandManager.RegisterClassCommandBinding(GetType(NigsWindow), New CommandBinding(CustomContentCommand, New ExecutedRoutedEventHandler(AddressOf OnCustomContentCommand)))

        ' Closing, the mouse-up handler and the command path all dereference this, so it must not
        ' be Nothing.
        Me._nearManager = nearManager
    End Sub
#End Region

#Region "Events"

    Private Sub NigsWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Hiding happens before the save below, so a trayed window records Hidden as its
        ' Visibility.
        If (Not CloseWindow) Then
            e.Cancel = True
            Me.Visibility = Windows.Visibility.Hidden
            RaiseEvent WindowTrayed(Me, Nothing)
        End If

        'Save window state
        _nearManager.AppSettings.NigsWindowState = New WindowStateInfo With {.Maximized = Me.WindowState = Windows.WindowState.Maximized,
                                                                              .Visibility = Me.Visibility,
                                                                              .RelativeLocation = New Point(Me.Left, Me.Top),
                                                                              .ScreenLocation = Me.PointToScreen(New Point(0, 0)),
                                                                              .Size = New Size(Me.Width, Me.Height)}
    End Sub

    Private Sub NigsCloseButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles NigsCloseButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Builds the same snapshot as Closing, replacing any earlier NigsWindowState without closing
    ''' or hiding the window.
    ''' </summary>
    Public Sub SaveWindowState()
        _nearManager.AppSettings.NigsWindowState = New WindowStateInfo With {.Maximized = Me.WindowState = Windows.WindowState.Maximized,
                                                                              .Visibility = Me.Visibility,
                                                                              .RelativeLocation = New Point(Me.Left, Me.Top),
                                                                              .ScreenLocation = Me.PointToScreen(New Point(0, 0)),
                                                                              .Size = New Size(Me.Width, Me.Height)}
    End Sub


    Private Sub BorderGrid_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles _
        BorderGrid.MouseLeftButtonDown

        If (e.LeftButton = MouseButtonState.Pressed) Then
            ' A NoResize window is left as it is, so turning resizing off keeps it from gaining
            ' the grip after a drag.
            If (Me.ResizeMode <> Windows.ResizeMode.NoResize) Then
                Me.ResizeMode = Windows.ResizeMode.CanMinimize
                Me.UpdateLayout()
            End If

            ' DragMove needs the left button to be down, which the check above guarantees.
            Me.DragMove()
        End If
    End Sub

    ''' <summary>
    ''' Handles the window's MouseUp for any button, but only acts while the mode is still
    ''' CanMinimize, that is after a drag changed it.
    ''' </summary>
    Private Sub BorderGrid_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles NigsWindow.MouseUp
        If (Me.ResizeMode = Windows.ResizeMode.CanMinimize AndAlso _nearManager.Settings.NigsResizeEnabled) Then
            Me.ResizeMode = Windows.ResizeMode.CanResizeWithGrip
            WindowHelper.DisableMinimize(Me)
            WindowHelper.DisableMaximize(Me)
            Me.UpdateLayout()
        End If
    End Sub

    Private Sub _nearManager_NigsResizeEnabledChanged(ByVal sender As Object, ByVal e As Talmedor.Util.EventArguments.PropertyChangedExtEventArgs(Of Boolean)) Handles _
        _nearManager.NigsResizeEnabledChanged

        ' Mirrors the mouse-up handler: True gives the grip without minimize or maximize, while
        ' False leaves NoResize, which the drag handler then leaves alone.
        If (e.NewValue) Then
            Me.ResizeMode = Windows.ResizeMode.CanResizeWithGrip
            WindowHelper.DisableMinimize(Me)
            WindowHelper.DisableMaximize(Me)
        Else
            Me.ResizeMode = Windows.ResizeMode.NoResize
        End If
    End Sub

    Private Sub _nearManager_NigsTopMostChanged(ByVal sender As Object, ByVal e As Talmedor.Util.EventArguments.PropertyChangedExtEventArgs(Of Boolean)) Handles _
        _nearManager.NigsTopMostChanged

        ' A NewValue of True takes the window off the taskbar, and False puts it back.
        ShowInTaskbar = Not e.NewValue
    End Sub
#End Region

#Region "Find Char Button"
    ''' <summary>
    ''' Seven-second interval; the Tick handler stops it, so each Start gives one tick.
    ''' </summary>
    Private WithEvents _searchResetTimer As New Windows.Threading.DispatcherTimer() With {.Interval = New TimeSpan(0, 0, 7)}

    Private Sub FindCharButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles FindCharButton.Click
        ' With no search text nothing changes, so the status stays hidden and the text box stays
        ' enabled.
        If (String.IsNullOrEmpty(_nearManager.NigSystem.NigsSearchChar)) Then
            Return
        End If

        CharacterSearchStatusTbl.Visibility = Windows.Visibility.Visible
        ' Only the completion handler below re-enables the text box.
        NisCharacterSearchTxtB.IsEnabled = False
        _nearManager.NigSystem.SearchCharacter(CStr(True), False)
    End Sub

    Private Sub _searchResetTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _searchResetTimer.Tick
        _searchResetTimer.Stop()
        CharacterSearchStatusTbl.Visibility = Windows.Visibility.Hidden
        ' Clearing the status text along with hiding its text block leaves no old result for the
        ' next search.
        _nearManager.NigSystem.NisSearchStatus = String.Empty
    End Sub

    Private Sub _nearManager_NisSearchForCharacterCompleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles _nearManager.NisSearchForCharacterCompleted
        _searchResetTimer.Start()
        NisCharacterSearchTxtB.IsEnabled = True
    End Sub

#End Region
End Class
