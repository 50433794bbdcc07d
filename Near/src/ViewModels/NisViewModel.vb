' Exposes commands for looking up a character, querying last activity and showing a character's
' path, and hands the actual work to the NearManager's NigSystem and IntelMngr. User settings
' arrive later through the manager's UserSettingsLoaded event, so the search and query commands
' stay disabled until that event fires. Each search or query shows a status element. The manager's
' completion event then starts a seven-second DispatcherTimer, which hides the status and clears
' the status text. Path visualization swaps two visibility flags, and an expiration timer, the
' stop command or a change of active character swaps them back.
Imports System.Windows
Imports Near.Core
Imports Near.Core.Entities.NigsEntities
Imports Talmedor.Util
Imports Talmedor.Util.Commands
Imports Talmedor.Util.EventArguments

Namespace ViewModels
Public Class NisViewModel
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject

    ''' <summary>
    ''' Both reset timers are created stopped. Completion handlers start them, and each Tick handler
    ''' stops its own timer, so the reset runs once per completion.
    ''' </summary>
    Private WithEvents _searchResetTimer As New System.Windows.Threading.DispatcherTimer() With {.Interval = New TimeSpan(0, 0, 7)}
    Private WithEvents _queryResetTimer As New System.Windows.Threading.DispatcherTimer() With {.Interval = New TimeSpan(0, 0, 7)}
    ''' <summary>
    ''' A new instance is created on each visualize. Because the field is WithEvents, assigning it
    ''' moves the Tick handler onto the new timer.
    ''' </summary>
    Private WithEvents _stopVisualizePathTimer As System.Windows.Threading.DispatcherTimer

    Private _radarWindow As RadarWindow

    ''' <summary>
    ''' Declared WithEvents so the manager's events reach the Handles methods below. Assigning
    ''' through NearMngr attaches them.
    ''' </summary>
    Private WithEvents _nearManager As NearManager
    Public Property NearMngr As NearManager
        Set
            SetProperty(_nearManager, value)
        End Set
        Get
            Return _nearManager
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until UserSettingsLoaded fires, which is why both CanExecute checks test it
    ''' first.
    ''' </summary>
    Private WithEvents _userSettings As UserSettings

    Private _searchStatusVisibility As Visibility = Visibility.Collapsed
    Public Property SearchStatusVisibility As Visibility
        Set
            SetProperty(_searchStatusVisibility, value)
        End Set
        Get
            Return _searchStatusVisibility
        End Get
    End Property
    Private _lastActivityQueryStatusVisibility As Visibility = Visibility.Collapsed
    Public Property LastActivityQueryStatusVisibility As Visibility
        Set
            SetProperty(_lastActivityQueryStatusVisibility, value)
        End Set
        Get
            Return _lastActivityQueryStatusVisibility
        End Get
    End Property

    ''' <summary>
    ''' This flag starts opposite to StopVisualizePathVisibility. Every place that changes one also
    ''' changes the other, so only one of the two path buttons shows.
    ''' </summary>
    Private _visualizePathVisibility As Visibility = Visibility.Visible
    Public Property VisualizePathVisibility As Visibility
        Set
            SetProperty(_visualizePathVisibility, value)
        End Set
        Get
            Return _visualizePathVisibility
        End Get
    End Property

    Private _stopVisualizePathVisibility As Visibility = Visibility.Collapsed
    Public Property StopVisualizePathVisibility As Visibility
        Set
            SetProperty(_stopVisualizePathVisibility, value)
        End Set
        Get
            Return _stopVisualizePathVisibility
        End Get
    End Property

#Region "ShowCharacterInfoCommand"

    Public Property ShowCharacterInfoCommand As RelayCommand(Of Long) = New RelayCommand(Of Long)(AddressOf ShowCharacterInfoCommand_Execute, AddressOf ShowCharacterInfoCommand_CanExecute)

    Private Sub ShowCharacterInfoCommand_Execute(ByVal p As Long)
        _nearManager.NigSystem.ShowCharacterInfo(p)
    End Sub

    Private Function ShowCharacterInfoCommand_CanExecute(ByVal p As Long) As Boolean
        ' A zero id disables the command.
        Return p <> 0
    End Function

#End Region

#Region "GoToZkbCommand"
    Public Property GoToZkbCommand As RelayCommand(Of String) = New RelayCommand(Of String)(AddressOf GoToZkbCommand_Execute, AddressOf GoToZkbCommand_CanExecute)

    Private Sub GoToZkbCommand_Execute(ByVal p As String)
        _nearManager.NigSystem.GoTozKillBoard(p)
    End Sub

    Private Function GoToZkbCommand_CanExecute(ByVal p As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(p)
    End Function
#End Region

#Region "SearchForCharacter"

    Public Property SearchCharacterCommand As RelayCommand(Of Long) = New RelayCommand(Of Long)(AddressOf SearchCharacterCommand_Execute, AddressOf SearchCharacterCommand_CanExecute)

    ''' <summary>
    ''' The parameter is ignored. The search uses the character-name filter from the current
    ''' settings.
    ''' </summary>
    Private Sub SearchCharacterCommand_Execute(ByVal p As Long)
        SearchStatusVisibility = Visibility.Visible
        _nearManager.NigSystem.SearchCharacter(_userSettings.CurrentNamesFilterStrCharacterName, False)
    End Sub

    Private Function SearchCharacterCommand_CanExecute(ByVal p As Long) As Boolean
        ' The command is disabled when settings or the system are missing, the filter is blank, a
        ' search is running, or there is no characters view.
        If _userSettings Is Nothing OrElse String.IsNullOrWhiteSpace(_userSettings.CurrentNamesFilterStrCharacterName) _
            OrElse _nearManager Is Nothing OrElse _nearManager.NigSystem Is Nothing _
            OrElse _nearManager.NigSystem.NisSearchInProgress OrElse _nearManager.NigSystem.CharactersView Is Nothing Then

            Return False
        End If
        ' The command is enabled only while the view is empty. For example, a count of 0 gives
        ' True and a count of 3 gives False.
        If _nearManager.NigSystem.CharactersView.Count = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub _nearManager_NisSearchForCharacterCompleted(sender As Object, e As EventArgs) Handles _nearManager.NisSearchForCharacterCompleted
        ' The status stays visible for the timer's seven-second interval after the search
        ' completes, then the Tick handler hides it.
        _searchResetTimer.Start()
    End Sub

    Private Sub _searchResetTimer_Tick(sender As Object, e As EventArgs) Handles _searchResetTimer.Tick
        ' The timer is stopped first so the reset is one-shot rather than repeating every seven
        ' seconds.
        _searchResetTimer.Stop()
        SearchStatusVisibility = Visibility.Collapsed
        _nearManager.NigSystem.NisSearchStatus = String.Empty
    End Sub

#End Region


#Region "QueryForLastActivity"
    Public Property QueryDbCommand As RelayCommand(Of Long) = New RelayCommand(Of Long)(AddressOf QueryDbCommand_Execute, AddressOf QueryDbCommand_CanExecute)

    Private Sub QueryDbCommand_Execute(ByVal p As Long)
        LastActivityQueryStatusVisibility = Visibility.Visible
        ' Shows the query status and passes the current last-activity filter from user settings to
        ' the system's query.
        _nearManager.NigSystem.LastActivityQuery(_userSettings.CurrentNamesFilterStrLastActivity, False)
    End Sub

    Private Function QueryDbCommand_CanExecute(ByVal p As Long) As Boolean

        ' The command is disabled when settings or the system are missing, the filter is blank, or
        ' a query is still running.
        If _userSettings Is Nothing OrElse String.IsNullOrWhiteSpace(_userSettings.CurrentNamesFilterStrLastActivity) _
            OrElse _nearManager Is Nothing OrElse _nearManager.NigSystem Is Nothing OrElse _nearManager.NigSystem.NisQueryInProgress Then
            Return False
        End If

        ' The command is enabled only when NisLastIntervalQuery compares less than the current
        ' last-activity filter value.
        If _nearManager.NigSystem.NisLastIntervalQuery < _userSettings.CurrentNamesFilterStrLastActivity Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub _nearManager_LastActivityDbQueryCompleted(sender As Object, e As EventArgs) Handles _nearManager.LastActivityDbQueryCompleted
        ' As with search, the query status stays up for seven seconds before the reset tick hides
        ' it.
        _queryResetTimer.Start()
    End Sub

    Private Sub _queryResetTimer_Tick(sender As Object, e As EventArgs) Handles _queryResetTimer.Tick
        _queryResetTimer.Stop()
        LastActivityQueryStatusVisibility = Visibility.Collapsed
        _nearManager.NigSystem.NisQueryStatus = String.Empty
    End Sub

#End Region

#Region "VisualizePath"

    Public Property VisualizePathCommand As RelayCommand(Of Object) = New RelayCommand(Of Object)(AddressOf VisualizePathCommand_Execute, AddressOf VisualizePathCommand_CanExecute)

    Private Sub VisualizePathCommand_Execute(ByVal p As Object)
        VisualizePathVisibility = Visibility.Collapsed
        StopVisualizePathVisibility = Visibility.Visible

        ' Reads ActiveCharacter directly, relying on a character being active when this runs.
        _nearManager.IntelMngr.SetPathVisualization(_nearManager.NigSystem.ActiveCharacter.SessionLocations)

        ' Stops the earlier timer before replacing it, so its pending Tick cannot fire. The new
        ' interval comes from ApplicationConstants.
        _stopVisualizePathTimer?.Stop()
        _stopVisualizePathTimer = New System.Windows.Threading.DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(ApplicationConstants.GetPathVisualizationExpirationTime)}
        _stopVisualizePathTimer.Start()
        ' After the visualization starts, the radar window is made visible and given focus.
        _radarWindow.Visibility = Visibility.Visible
        _radarWindow.Focus()
    End Sub

    Private Function VisualizePathCommand_CanExecute(ByVal p As Object) As Boolean
        ' Returns False without an active character. Otherwise the command is enabled when the
        ' session-locations view count is not zero.
        Return If(_nearManager.NigSystem?.ActiveCharacter Is Nothing, False,
                  _nearManager.NigSystem?.ActiveCharacter.SessionLocationsView?.Count <> 0
                  )
    End Function

    ''' <summary>
    ''' Only the button visibility is restored here. Unlike the stop command, this handler makes no
    ''' IntelMngr call.
    ''' </summary>
    Private Sub _stopVisualizePathTimer_Tick(sender As Object, e As EventArgs) Handles _stopVisualizePathTimer.Tick
        _stopVisualizePathTimer.Stop()
        StopVisualizePathVisibility = Visibility.Collapsed
        VisualizePathVisibility = Visibility.Visible
    End Sub

    Private Sub _nearManager_NewSessionLocation(sender As Object, e As EventArgs) Handles _nearManager.NewSessionLocation
        ' A collapsed Visualize button means a path is showing. In that case each new session
        ' location re-runs the visualize step, which refreshes the path and restarts the
        ' expiration timer.
        If VisualizePathVisibility = Visibility.Collapsed Then
            VisualizePathCommand_Execute(Nothing)
        End If
    End Sub

    Public Property StopVisualizePathCommand As RelayCommand(Of Object) = New RelayCommand(Of Object)(AddressOf StopVisualizePathCommand_Execute, AddressOf StopVisualizePathCommand_CanExecute)

    Private Sub StopVisualizePathCommand_Execute(ByVal p As Object)
        VisualizePathVisibility = Visibility.Visible
        StopVisualizePathVisibility = Visibility.Collapsed
        ' Ends the visualization in IntelMngr. The timer is stopped as well so a later tick does
        ' not swap the buttons again.
        _nearManager.IntelMngr.StopPathVisualization()
        If _stopVisualizePathTimer IsNot Nothing Then
            _stopVisualizePathTimer.Stop()
        End If
    End Sub

    Private Function StopVisualizePathCommand_CanExecute(ByVal p As Object) As Boolean
        ' Same location check as the visualize command, plus a requirement that the Visualize
        ' button is hidden, meaning a visualization is active.
        Return If(_nearManager.NigSystem?.ActiveCharacter Is Nothing, False,
                  _nearManager.NigSystem?.ActiveCharacter.SessionLocationsView.Count <> 0) _
               AndAlso VisualizePathVisibility = Visibility.Collapsed
    End Function

    Private Sub _nearManager_ActiveCharacterChanged(sender As Object, e As PropertyChangedExtEventArgs(Of NigsCharacter)) Handles _nearManager.ActiveCharacterChanged
        ' When the active character changes while a path is showing, the visualization is stopped,
        ' so the previous character's path is not left displayed.
        If StopVisualizePathVisibility = Visibility.Visible Then
            StopVisualizePathCommand_Execute(Nothing)
        End If
    End Sub
#End Region


    Public Sub New(ByVal nm As NearManager, ByVal radar As RadarWindow)
        ' Assigning through the property sets the WithEvents field, which attaches the manager
        ' event handlers.
        NearMngr = nm
        _radarWindow = radar
    End Sub

    Private Sub _nearManager_UserSettingsLoaded(ByVal sender As Object, ByVal u As UserSettings) Handles _nearManager.UserSettingsLoaded
        ' Cached for the CanExecute checks and for the filter strings passed to search and query.
        _userSettings = u
    End Sub

    Public Async Function InitializeAsync() As Task
        ' Task.Delay(0) is already complete, so awaiting it finishes at once and the method does
        ' nothing else.
        Await Task.Delay(0)
    End Function

End Class

End Namespace
