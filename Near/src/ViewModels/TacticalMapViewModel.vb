' Backs a WPF tactical map screen. It exposes commands that create, duplicate, delete, save and
' clear tactical map profiles through a TacticalMapsManager, and it offers name-sorted,
' text-filtered views of solar systems and regions for choosing jump bridge and route endpoints.
' Setup is driven by events: the NearManager given to the constructor first supplies the user
' settings, whose InitializationComplete builds the views and the profile manager, and it later
' supplies the TacticalMap, which receives the WorkSpace and loads the active profile. Profile
' switches, filter refreshes, map scrolling and listener following are all deferred through lazily
' created KeepAliveTimer instances. Shared flags (_deferMapReload, _mapCleared, _itemEdited,
' _firstTacticalMapLoad, _zoomCommand) carry state between the commands and those timer callbacks.
' Waypoints go to the game client through the ESI user interface API, on behalf of the active
' listener.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Threading
Imports Essence.Tables.Map
Imports Near.Core
Imports Near.Core.Entities
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.IntelEntities
Imports Near.ESI.Api
Imports Near.Models
Imports Near.Models.EventArguments
Imports Near.Models.Interfaces
Imports Near.Models.IO
Imports Near.Models.TacticalMap
Imports Near.Services.Core.Models.ESI.Universe
Imports Talmedor.Controls
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers
Imports Talmedor.Util
Imports Talmedor.Util.Commands

Namespace ViewModels
Public Class TacticalMapViewModel
    Inherits NotifyPropertyChangedExtObject

    ''' <summary>
    ''' Started after each profile switch that reloads the map. Its Tick handler stops it, so it
    ''' fires once, a second later, and clears _itemEdited. Edit reports that arrive in that first
    ''' second therefore do not count as unsaved changes.
    ''' </summary>
    Private WithEvents _firstItemEditTimer As New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(1000)}

    ''' <summary>
    ''' Raised by SaveUserSettingsCommand with no event data. This class does no saving of its own
    ''' in response.
    ''' </summary>
    Public Event SaveSettings(sender As Object, e As EventArgs)


    Public Property CreateNewTacticalMapCommand As New VoidRelayCommand(AddressOf CreateNewTacticalMapCommand_Execute, AddressOf CreateNewTacticalMapCommand_CanExecute)
    ''' <summary>
    ''' Resets both dirty flags, but unlike Duplicate, Save and Save As it leaves _deferMapReload
    ''' alone. An ActiveProfileChanged event that follows will therefore schedule a reload.
    ''' </summary>
    Private Sub CreateNewTacticalMapCommand_Execute()
        _tacticalMapsManager.CreateNewProfile()
        _mapCleared = False
        _itemEdited = False
    End Sub

    Private Function CreateNewTacticalMapCommand_CanExecute() As Boolean
        Return _tacticalMapsManager IsNot Nothing
    End Function

    Public Property DuplicateTacticalMapCommand As New VoidRelayCommand(AddressOf DuplicateTacticalMapCommand_Execute, AddressOf DuplicateTacticalMapCommand_CanExecute)
    Private Sub DuplicateTacticalMapCommand_Execute()
        ' With a value of 2, the ActiveProfileChanged handler decrements the counter instead of
        ' reloading for the next two such events, so the map already shown stays in place while
        ' the copy is made.
        _deferMapReload = 2
        _tacticalMapsManager.DuplicateActiveProfile()
        _mapCleared = False
        _itemEdited = False
    End Sub

    Private Function DuplicateTacticalMapCommand_CanExecute() As Boolean
        ' Needs an active profile, because that is the profile being copied.
        Return _tacticalMapsManager IsNot Nothing AndAlso _tacticalMapsManager.ActiveProfile IsNot Nothing
    End Function

    Public Property DeleteActiveTacticalMapCommand As New VoidRelayCommand(AddressOf DeleteActiveTacticalMapCommand_Execute, AddressOf DeleteActiveTacticalMapCommand_CanExecute)
    Private Sub DeleteActiveTacticalMapCommand_Execute()
        Dim msg As String
        Dim caption As String
        Try
            ' FindResource throws when a key is missing, so the catch falls back to built-in
            ' English texts.
            msg = CStr(Application.Current.FindResource("Stx_Tactical3"))
            caption = CStr(Application.Current.FindResource("Stx_Tactical4"))
        Catch ex As Exception
            msg = "Are you sure you wish to delete the Tactical Map? This cannot be undone!"
            caption = "Tactical Map delete confirmation"
        End Try

        ' Only a Yes answer deletes. The dirty flags are reset so that edits made to the deleted
        ' map do not leave Save enabled.
        If MessageBox.Show(msg, caption, MessageBoxButton.YesNo,
                           MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
            _tacticalMapsManager.DeleteActiveProfile()
            _mapCleared = False
            _itemEdited = False
        End If
    End Sub

    Private Function DeleteActiveTacticalMapCommand_CanExecute() As Boolean
        Return _tacticalMapsManager IsNot Nothing AndAlso _tacticalMapsManager.ActiveProfile IsNot Nothing
    End Function

    Public Property BrowseToActiveTacticalMapCommand As New VoidRelayCommand(AddressOf BrowseToActiveTacticalMapCommand_Execute, AddressOf BrowseToActiveTacticalMapCommand_CanExecute)
    Private Sub BrowseToActiveTacticalMapCommand_Execute()
        _tacticalMapsManager.BrowseToActiveProfile()
    End Sub

    Private Function BrowseToActiveTacticalMapCommand_CanExecute() As Boolean
        ' Enabled only when an active profile exists to browse to.
        Return _tacticalMapsManager IsNot Nothing AndAlso _tacticalMapsManager.ActiveProfile IsNot Nothing
    End Function

    ''' <summary>
    ''' Number of upcoming ActiveProfileChanged events whose reload is skipped. Commands set it to 2
    ''' or 3 just before calling the manager, and the handler subtracts one per event until it is
    ''' back at 0.
    ''' </summary>
    Private _deferMapReload As Integer = 0
    ''' <summary>
    ''' Set by a confirmed clear. It keeps Save enabled after the clear has emptied the undo stack.
    ''' </summary>
    Private _mapCleared As Boolean
    ''' <summary>
    ''' Created on the first reloading profile switch; its callback is LoadTacticalMap.
    ''' </summary>
    Private _delayedMapReload750 As KeepAliveTimer
    Public Property SaveTacticalMapCommand As New VoidRelayCommand(AddressOf SaveTacticalMapCommand_Execute, AddressOf SaveTacticalMapCommand_CanExecute)
    Private Sub SaveTacticalMapCommand_Execute()
        ' Reload suppression for the save. If the branch below falls through to Save As, that
        ' method raises the count to 3.
        _deferMapReload = 2

        ' With no active profile there is no file to overwrite, so saving becomes Save As.
        If _tacticalMapsManager.ActiveProfile Is Nothing Then
            SaveAsTacticalMapCommand_Execute()
        Else
            _tacticalMap.Save(_tacticalMapsManager.ActiveProfile.FullPath)
            ' The undo count is one of the dirty signals, so emptying it (together with the flag
            ' resets below) disables Save until the next change.
            Ws.ClearUndoStack()
        End If

        _mapCleared = False
        _itemEdited = False
    End Sub

    Private Function SaveTacticalMapCommand_CanExecute() As Boolean
        ' Enabled only when something is unsaved: an undo entry, a cleared map or an edited item
        ' property. Example: right after a load the undo count is 0 and both flags are False, so
        ' Save is disabled; one undoable change makes the count 1 and enables it.
        Return _ws IsNot Nothing AndAlso _tacticalMapsManager IsNot Nothing AndAlso
               (_ws.UndoItemsCount > 0 OrElse _mapCleared OrElse _itemEdited)
    End Function

    Public Property SaveAsTacticalMapCommand As New VoidRelayCommand(AddressOf SaveAsTacticalMapCommand_Execute, AddressOf SaveAsTacticalMapCommand_CanExecute)
    Private Sub SaveAsTacticalMapCommand_Execute()
        ' Skips the reload for the next three ActiveProfileChanged events, so the map in memory is
        ' what gets written to the new path and stays shown.
        _deferMapReload = 3
        Dim path As String = _tacticalMapsManager.SaveProfileAs()
        ' When the returned path is empty or whitespace, nothing is written and the undo stack is
        ' kept, but the flags below are still reset.
        If Not String.IsNullOrWhiteSpace(path) Then
            _tacticalMap.Save(path)
            Ws.ClearUndoStack()
        End If

        _mapCleared = False
        _itemEdited = False
    End Sub

    Private Function SaveAsTacticalMapCommand_CanExecute() As Boolean
        ' Enabled only when an active profile exists.
        Return _tacticalMapsManager IsNot Nothing AndAlso _tacticalMapsManager.ActiveProfile IsNot Nothing
    End Function

    Public Property ClearTacticalMapCommand As New VoidRelayCommand(AddressOf ClearTacticalMapCommand_Execute, AddressOf ClearTacticalMapCommand_CanExecute)
    Private Sub ClearTacticalMapCommand_Execute()
        Dim msg As String
        Dim caption As String

        Try
            ' Same resource-or-fallback pattern as the delete confirmation, using its own keys.
            msg = CStr(Application.Current.FindResource("Stx_Tactical1"))
            caption = CStr(Application.Current.FindResource("Stx_Tactical2"))
        Catch ex As Exception
            msg = "Are you sure you wish to clear the Tactical Map? This cannot be undone!"
            caption = "Tactical Map clearance confirmation"
        End Try

        If MessageBox.Show(msg, caption,
                           MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
            ' Undo and redo are both emptied, so the clear cannot be undone. Setting _mapCleared
            ' keeps Save enabled even though the undo count is now 0. The view then returns to the
            ' initial scale.
            _tacticalMap.Clear()
            _mapCleared = True
            _ws.ClearUndoStack()
            _ws.ClearRedoStack()
            Ws.ZoomToCentreInitialScale()
        End If
    End Sub

    Private Function ClearTacticalMapCommand_CanExecute() As Boolean
        ' Also needs at least one item on the map; clearing an empty map is not offered.
        Return _tacticalMapsManager IsNot Nothing AndAlso _tacticalMapsManager.ActiveProfile IsNot Nothing AndAlso
               _tacticalMap.TacticalMapItems.Count > 0
    End Function

    Public Property SaveUserSettingsCommand As New VoidRelayCommand(AddressOf SaveUserSettingsCommand_Execute)
    Private Sub SaveUserSettingsCommand_Execute()
        RaiseEvent SaveSettings(Me, Nothing)
    End Sub

    ''' <summary>
    ''' One-shot timer of 5 seconds that hides the save status message again.
    ''' </summary>
    Private WithEvents _savingUiResetTimer As New DispatcherTimer() With {.Interval = New TimeSpan(0, 0, 5)}

    Public Property SaveStatus As String
        Set(value As String)
            SetProperty(_saveStatus, value, "SaveStatus", True)
        End Set
        Get
            Return _saveStatus
        End Get
    End Property

    Private _saveStatus As String = String.Empty

    Public Property SaveStatusVisibility As Visibility
        Set(value As Visibility)
            SetProperty(_saveStatusVisibility, value, "SaveStatusVisibility", True)
        End Set
        Get
            Return _saveStatusVisibility
        End Get
    End Property

    Private _saveStatusVisibility As Visibility = Visibility.Collapsed

    ''' <summary>
    ''' TryFindResource returns Nothing instead of throwing when a key is missing, which is why this
    ''' uses an If test rather than a Try block. The message stays visible until the 5 s timer
    ''' ticks.
    ''' </summary>
    Private Sub _nearManager_SubSystemsSaved(sender As Object, e As EventArgs) Handles _nearManager.SubSystemsSaved
        Dim result = Application.Current.TryFindResource("Sm_9")
        If result IsNot Nothing Then
            SaveStatus = CStr(result)
        Else
            SaveStatus = "Successfully saved the settings!"
        End If

        SaveStatusVisibility = Visibility.Visible
        _savingUiResetTimer.Start()
    End Sub

    Private Sub _savingUiResetTimer_Tick(sender As Object, e As EventArgs) Handles _savingUiResetTimer.Tick
        ' Stopped first so that the timer ticks only once per save.
        _savingUiResetTimer.Stop()
        SaveStatus = String.Empty
        SaveStatusVisibility = Visibility.Collapsed
    End Sub

    Public Property ZoomToFitCommand As New VoidRelayCommand(AddressOf ZoomToFitCommand_Execute, AddressOf ZoomToFitCommand_CanExecute)
    Private Sub ZoomToFitCommand_Execute()
        ' _zoomCommand makes the next DelayedMapScroll callback use _zoomBehavior instead of the
        ' user's load behaviour. The scroll bar setting is saved in _scrollBars and forced on
        ' until that callback restores it.
        _zoomCommand = True
        _zoomBehavior = MapLoadBehaviors.ZoomToFit
        _scrollBars = _userSettings.ShowScrollBarsInTacticalMode
        _userSettings.ShowScrollBarsInTacticalMode = True
        DelayedMapScroll()
    End Sub

    Private Function ZoomToFitCommand_CanExecute() As Boolean
        ' Needs the manager, the map and the workspace, because the deferred callback drives all
        ' of them.
        Return _tacticalMapsManager IsNot Nothing AndAlso _tacticalMap IsNot Nothing AndAlso _ws IsNot Nothing
    End Function

    Public Property ZoomToFillCommand As New VoidRelayCommand(AddressOf ZoomToFillCommand_Execute, AddressOf ZoomToFillCommand_CanExecute)
    ''' <summary>
    ''' Same flow as ZoomToFit, but with ZoomToFill chosen for the callback.
    ''' </summary>
    Private Sub ZoomToFillCommand_Execute()
        _zoomCommand = True
        _zoomBehavior = MapLoadBehaviors.ZoomToFill
        _scrollBars = _userSettings.ShowScrollBarsInTacticalMode
        _userSettings.ShowScrollBarsInTacticalMode = True
        DelayedMapScroll()
    End Sub

    Private Function ZoomToFillCommand_CanExecute() As Boolean
        Return _tacticalMapsManager IsNot Nothing AndAlso _tacticalMap IsNot Nothing AndAlso _ws IsNot Nothing
    End Function

    Public Property FullScreenCommand As New VoidRelayCommand(AddressOf FullScreenCommand_Execute)
    Private Sub FullScreenCommand_Execute()
        ' Toggles a setting and does nothing more; whatever observes the setting changes the
        ' window.
        _nearManager.Settings.TacticalMapFullScreen = Not _nearManager.Settings.TacticalMapFullScreen
    End Sub

    Public Property FindActiveListenerCommand As New VoidRelayCommand(AddressOf FindActiveListenerCommand_Execute, AddressOf FindActiveListenerCommand_CanExecute)
    Private Sub FindActiveListenerCommand_Execute()
        ' Centres the map on the active listener. If the listener's region belongs to another
        ' profile, it switches to that profile first.
        Dim profileFound As Boolean = False
        Dim oldBehaviour As ActiveListenerFollowBehaviors
        ' Nothing happens unless both the listener's position and its solar system can be
        ' resolved.
        Dim characterPosition = _tacticalMap.GetActiveListenerPosition()
        Dim solarSystem As SolarSystem = _tacticalMap.GetActiveListenerSolarSystem(characterPosition)
        If characterPosition IsNot Nothing AndAlso solarSystem IsNot Nothing Then
            ' The region is lowercased so it can be matched as a substring of lowercased profile
            ' names.
            Dim regionName As String = solarSystem.Region.Name.ToLowerInvariant()
            ' Case where the map already fits: the active profile's name contains the region, or
            ' the listener is on the current map. BringToCentre is set only for the synchronous
            ' TryFollowActiveListener(True) call and is restored right after it.
            If _tacticalMapsManager.ActiveProfile?.Name.ToLowerInvariant().Contains(regionName) OrElse
                    _tacticalMap.IsActiveListenerOnCurrentTacticalMap(characterPosition) Then
                oldBehaviour = _userSettings.CurrentFollowListenerOnTacticalMapBehavior
                _userSettings.CurrentFollowListenerOnTacticalMapBehavior = ActiveListenerFollowBehaviors.BringToCentre
                _tacticalMap.TryFollowActiveListener(True)
                _userSettings.CurrentFollowListenerOnTacticalMapBehavior = oldBehaviour
            Else
                profileFound = False
                oldBehaviour = _userSettings.CurrentFollowListenerOnTacticalMapBehavior
                ' Otherwise the first profile, in Profiles order, whose lowercased name contains
                ' the region becomes active. Example: region "north" matches a profile named
                ' "North Front". If no profile matches, the follow setting is never touched.
                For Each item In _tacticalMapsManager.Profiles
                    If item.Name.ToLowerInvariant().Contains(regionName) Then
                        _userSettings.CurrentFollowListenerOnTacticalMapBehavior = ActiveListenerFollowBehaviors.BringToCentre
                        _tacticalMapsManager.ActiveProfile = item
                        profileFound = True
                        Exit For
                    End If
                Next
                ' Setting ActiveProfile leads through ActiveProfileChanged to the 750 ms delayed
                ' load, the 500 ms scroll and possibly the 1000 ms follow, 2250 ms in all.
                ' Restoring after 5000 ms keeps BringToCentre in force for that chain.
                If profileFound Then
                    ResetListenerBehaviour(oldBehaviour)
                End If
            End If
        End If
    End Sub

    Private Function FindActiveListenerCommand_CanExecute() As Boolean
        ' Also needs an active listener, because its position is what gets centred.
        Return _tacticalMapsManager IsNot Nothing AndAlso _tacticalMap IsNot Nothing AndAlso _ws IsNot Nothing _
            AndAlso _nearManager.Listeners.ActiveListener IsNot Nothing
    End Function

    Private Sub ResetListenerBehaviour(oldBehaviour As ActiveListenerFollowBehaviors)
        ' A timer and its closure are created when none is counting down. It restores the
        ' oldBehaviour captured on that call; calls while it counts down just nudge it.
        If _resetListenerBehaviourTimer Is Nothing OrElse Not _resetListenerBehaviourTimer.IsRunning Then
            _resetListenerBehaviourTimer = New KeepAliveTimer(TimeSpan.FromMilliseconds(5000),
                                                      Sub()
                                                          _userSettings.CurrentFollowListenerOnTacticalMapBehavior = oldBehaviour
                                                      End Sub)
        End If

        _resetListenerBehaviourTimer.Nudge()
    End Sub

    Public Property CloseNotePanelCommand As New VoidRelayCommand(AddressOf CloseNotePanelCommand_Execute)
    Private Sub CloseNotePanelCommand_Execute()
        _nearManager.Settings.ShowNotePanel = False
    End Sub

    Public Property CloseParsedIntelPanelCommand As New VoidRelayCommand(AddressOf CloseParsedIntelPanelCommand_Execute)
    Private Sub CloseParsedIntelPanelCommand_Execute()
        _nearManager.Settings.ShowTacticalMapIntelPanel = False

        ' After the intel panel is hidden, keyboard focus goes back to the workspace.
        Ws.Focus()
    End Sub

    Public Property SetStructureDestinationCommand As New RelayCommand(Of StructureInfo)(AddressOf SetStructureDestinationCommand_Execute, AddressOf SetStructureDestinationCommand_CanExecute)
    Private Sub SetStructureDestinationCommand_Execute(si As StructureInfo)
        ' True for clearWaypoints, so the structure replaces the existing route as the
        ' destination.
        SetWayPoint(si.StructureId, True)
    End Sub

    Private Function SetStructureDestinationCommand_CanExecute(si As StructureInfo) As Boolean
        ' Enabled only for a structure with a positive id.
        Return si?.StructureId > 0
    End Function

    Public Property SetStructureWaypointCommand As New RelayCommand(Of StructureInfo)(AddressOf SetStructureWaypointCommand_Execute, AddressOf SetStructureWaypointCommand_CanExecute)
    Private Sub SetStructureWaypointCommand_Execute(si As StructureInfo)
        ' clearWaypoints keeps its default of False, so the structure is added to the existing
        ' route.
        SetWayPoint(si.StructureId)
    End Sub

    Private Function SetStructureWaypointCommand_CanExecute(si As StructureInfo) As Boolean
        Return si?.StructureId > 0
    End Function

    ''' <summary>
    ''' Declared WithEvents. Its UserSettingsLoaded, TacticalMapLoaded and SubSystemsSaved events
    ''' drive this class's setup and status display.
    ''' </summary>
    Private WithEvents _nearManager As NearManager

    Public Property NearMngr As NearManager
        Set(value As NearManager)
            SetProperty(_nearManager, value, "NearMngr", True)
        End Set
        Get
            Return _nearManager
        End Get
    End Property

    Private _ws As WorkSpace

    Public Property Ws As WorkSpace
        Set(value As WorkSpace)
            SetProperty(_ws, value, "Ws", True)

            ' The workspace is passed on to the current map. TacticalMapLoaded does the same for a
            ' map that arrives later, so whichever comes first, the map ends up holding the
            ' workspace.
            If _tacticalMap IsNot Nothing Then _tacticalMap.Ws = _ws
        End Set
        Get
            Return _ws
        End Get
    End Property

    ''' <summary>
    ''' Declared WithEvents, so assigning it moves the profile event handlers from the old manager
    ''' instance to the new one.
    ''' </summary>
    Private WithEvents _tacticalMapsManager As TacticalMapsManager

    Public Property TacticalMapsMngr As TacticalMapsManager
        Set(Value As TacticalMapsManager)
            ' Assigning the same instance again is ignored, so no PropertyChanged notification is
            ' raised for it.
            If ReferenceEquals(_tacticalMapsManager, Value) Then Return

            _tacticalMapsManager = Value
            OnPropertyChanged("TacticalMapsMngr")
        End Set
        Get
            Return _tacticalMapsManager
        End Get
    End Property

    ''' <summary>
    ''' Declared WithEvents. The map's ClearInfo, SetInfo, region-map, waypoint and edit events are
    ''' handled below.
    ''' </summary>
    Private WithEvents _tacticalMap As TacticalMap

    Public Property TacticalMap As TacticalMap
        Set(Value As TacticalMap)
            If ReferenceEquals(_tacticalMap, Value) Then Return

            _tacticalMap = Value
            OnPropertyChanged("TacticalMap")
        End Set
        Get
            Return _tacticalMap
        End Get
    End Property

    ''' <summary>
    ''' These strings must equal the Case labels in SystemsFilter; any other value makes that filter
    ''' reject every system.
    ''' </summary>
    Private _tacticalSystemFilterTypes As New ObservableCollection(Of String) From {"System Name", "Region Name"}

    Public Property TacticalSystemFilterTypes As ObservableCollection(Of String)
        Set(value As ObservableCollection(Of String))
            If ReferenceEquals(_tacticalSystemFilterTypes, value) Then Return

            SetProperty(_tacticalSystemFilterTypes, value, NameOf(TacticalSystemFilterTypes), True)
        End Set
        Get
            Return _tacticalSystemFilterTypes
        End Get
    End Property

    Public Property CurrentTacticalSystemFilterType As String
        Set(value As String)
            If _userSettings Is Nothing Then
                Return
            End If

            _userSettings.CurrentTacticalSystemFilterType = value
            ' Changing the filter mode also changes which systems match, so the systems view is
            ' scheduled for a refresh.
            Refilter750()
        End Set
        Get
            If _userSettings Is Nothing Then Return String.Empty
            Return _userSettings.CurrentTacticalSystemFilterType
        End Get
    End Property

    ''' <summary>
    ''' The same strings that _tacticalMap_ClearInfo switches on.
    ''' </summary>
    Private _tacticalEntities As New ObservableCollection(Of String) From {"System", "Jump Bridge", "Route", "Region"}

    Public Property TacticalEntities As ObservableCollection(Of String)
        Set(value As ObservableCollection(Of String))
            If ReferenceEquals(_tacticalEntities, value) Then Return

            SetProperty(_tacticalEntities, value, NameOf(TacticalEntities), True)
        End Set
        Get
            Return _tacticalEntities
        End Get
    End Property

    ''' <summary>
    ''' Assigned in UserSettingsLoaded. InitializationComplete is handled only once that assignment
    ''' has happened.
    ''' </summary>
    Private WithEvents _userSettings As UserSettings

    ''' <summary>
    ''' Stored in the user settings, with the same null guards as CurrentTacticalSystemFilterType.
    ''' </summary>
    Public Property CurrentTacticalEntityToAdd As String
        Get
            If _userSettings Is Nothing Then Return String.Empty
            Return _userSettings.CurrentTacticalEntityToAdd
        End Get
        Set(Value As String)
            If _userSettings Is Nothing Then Return
            _userSettings.CurrentTacticalEntityToAdd = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until InitializationComplete builds it over the user settings' Systems.
    ''' </summary>
    Private _systemsView As CollectionView

    Public ReadOnly Property SystemsView As CollectionView
        Get
            Return _systemsView
        End Get
    End Property

    Private _currentSystemFilter As String = String.Empty

    Public Property CurrentSystemFilter As String
        Get
            Return _currentSystemFilter
        End Get
        Set(Value As String)
            SetProperty(_currentSystemFilter, Value, "CurrentSystemFilter", True)
            ' Only schedules a refresh through the 750 ms timer; the view is not refiltered
            ' immediately.
            Refilter750()
        End Set
    End Property

    Private _regionsView As CollectionView

    Public ReadOnly Property RegionsView As CollectionView
        Get
            Return _regionsView
        End Get
    End Property

    Private _currentRegionFilter As String = String.Empty

    Public Property CurrentRegionFilter As String
        Get
            Return _currentRegionFilter
        End Get
        Set(Value As String)
            SetProperty(_currentRegionFilter, Value, "CurrentRegionFilter", True)
            ' Schedules a refresh of the regions view in the same deferred way.
            RegionRefilter750()
        End Set
    End Property

    ''' <summary>
    ''' Built over the manager's Profiles and sorted by name. The profile created, deleted and
    ''' renamed events refresh it.
    ''' </summary>
    Private _tacticalMapsView As CollectionView

    Public ReadOnly Property TacticalMapsView As CollectionView
        Get
            Return _tacticalMapsView
        End Get
    End Property

    ''' <summary>
    ''' Built over the current map's items. TacticalMapLoaded rebuilds it for each new map.
    ''' </summary>
    Private _tacticalMapItemsView As CollectionView

    Public ReadOnly Property TacticalMapItemsView As CollectionView
        Get
            Return _tacticalMapItemsView
        End Get
    End Property

    ''' <summary>
    ''' All four jump bridge views and all four route views wrap the same Systems collection. Each
    ''' has its own filter and filter text, so every picker list filters independently.
    ''' </summary>
    Private _jumpBridgeSystemAView As CollectionView

    Public ReadOnly Property JumpBridgeSystemAView As CollectionView
        Get
            Return _jumpBridgeSystemAView
        End Get
    End Property

    Private _currentJumpBridgeSystemAFilter As String = String.Empty

    Public Property CurrentJumpBridgeSystemAFilter As String
        Get
            Return _currentJumpBridgeSystemAFilter
        End Get
        Set(Value As String)
            SetProperty(_currentJumpBridgeSystemAFilter, Value, "CurrentJumpBridgeSystemAFilter", True)
            JumpBridgeARefilter750()
        End Set
    End Property

    Private _jumpBridgeSystemBView As CollectionView

    Public ReadOnly Property JumpBridgeSystemBView As CollectionView
        Get
            Return _jumpBridgeSystemBView
        End Get
    End Property

    Private _currentJumpBridgeSystemBFilter As String = String.Empty

    Public Property CurrentJumpBridgeSystemBFilter As String
        Get
            Return _currentJumpBridgeSystemBFilter
        End Get
        Set(Value As String)
            SetProperty(_currentJumpBridgeSystemBFilter, Value, "CurrentJumpBridgeSystemBFilter", True)
            JumpBridgeBRefilter750()
        End Set
    End Property

    Private _tacticalSystemAlternateColorIds As New ObservableCollection(Of Integer) From {1, 2, 3, 4, 5, 6}

    Public Property TacticalSystemAlternateColorIds As ObservableCollection(Of Integer)
        Set(value As ObservableCollection(Of Integer))
            SetProperty(_tacticalSystemAlternateColorIds, value, NameOf(TacticalSystemAlternateColorIds), True)
        End Set
        Get
            Return _tacticalSystemAlternateColorIds
        End Get
    End Property

    Private _routeSystemAView As CollectionView

    Public ReadOnly Property RouteSystemAView As CollectionView
        Get
            Return _routeSystemAView
        End Get
    End Property

    Private _currentRouteSystemAFilter As String = String.Empty

    Public Property CurrentRouteSystemAFilter As String
        Get
            Return _currentRouteSystemAFilter
        End Get
        Set(Value As String)
            SetProperty(_currentRouteSystemAFilter, Value, "CurrentRouteSystemAFilter", True)
            RouteARefilter750()
        End Set
    End Property

    Private _routeSystemBView As CollectionView

    Public ReadOnly Property RouteSystemBView As CollectionView
        Get
            Return _routeSystemBView
        End Get
    End Property

    Private _currentRouteSystemBFilter As String = String.Empty

    Public Property CurrentRouteSystemBFilter As String
        Get
            Return _currentRouteSystemBFilter
        End Get
        Set(Value As String)
            SetProperty(_currentRouteSystemBFilter, Value, "CurrentRouteSystemBFilter", True)
            RouteBRefilter750()
        End Set
    End Property

    Private _jumpBridgeSystemAEditView As CollectionView

    Public ReadOnly Property JumpBridgeSystemAEditView As CollectionView
        Get
            Return _jumpBridgeSystemAEditView
        End Get
    End Property

    Private _currentJumpBridgeSystemAEditFilter As String = String.Empty

    Public Property CurrentJumpBridgeSystemAEditFilter As String
        Get
            Return _currentJumpBridgeSystemAEditFilter
        End Get
        Set(Value As String)
            SetProperty(_currentJumpBridgeSystemAEditFilter, Value, "CurrentJumpBridgeSystemAEditFilter", True)
            JumpBridgeAEditRefilter750()
        End Set
    End Property

    Private _jumpBridgeSystemBEditView As CollectionView

    Public ReadOnly Property JumpBridgeSystemBEditView As CollectionView
        Get
            Return _jumpBridgeSystemBEditView
        End Get
    End Property

    Private _currentJumpBridgeSystemBEditFilter As String = String.Empty

    Public Property CurrentJumpBridgeSystemBEditFilter As String
        Get
            Return _currentJumpBridgeSystemBEditFilter
        End Get
        Set(Value As String)
            SetProperty(_currentJumpBridgeSystemBEditFilter, Value, "CurrentJumpBridgeSystemBEditFilter", True)
            JumpBridgeBEditRefilter750()
        End Set
    End Property

    Private _routeSystemAEditView As CollectionView

    Public ReadOnly Property RouteSystemAEditView As CollectionView
        Get
            Return _routeSystemAEditView
        End Get
    End Property

    Private _currentRouteSystemAEditFilter As String = String.Empty

    Public Property CurrentRouteSystemAEditFilter As String
        Get
            Return _currentRouteSystemAEditFilter
        End Get
        Set(Value As String)
            SetProperty(_currentRouteSystemAEditFilter, Value, "CurrentRouteSystemAEditFilter", True)
            RouteAEditRefilter750()
        End Set
    End Property

    Private _routeSystemBEditView As CollectionView

    Public ReadOnly Property RouteSystemBEditView As CollectionView
        Get
            Return _routeSystemBEditView
        End Get
    End Property

    Private _currentRouteSystemBEditFilter As String = String.Empty

    Public Property CurrentRouteSystemBEditFilter As String
        Get
            Return _currentRouteSystemBEditFilter
        End Get
        Set(Value As String)
            SetProperty(_currentRouteSystemBEditFilter, Value, "CurrentRouteSystemBEditFilter", True)
            RouteBEditRefilter750()
        End Set
    End Property

    ''' <summary>
    ''' The scroll bar setting as it was before a load or zoom forced it on. The DelayedMapScroll
    ''' callback writes it back.
    ''' </summary>
    Private _scrollBars As Boolean
    ''' <summary>
    ''' Set by the zoom commands and cleared by the scroll callback after one use, so a command's
    ''' zoom applies only once.
    ''' </summary>
    Private _zoomCommand As Boolean
    Private _zoomBehavior As MapLoadBehaviors

    ''' <summary>
    ''' Directory of the running assembly, cut at its last backslash. Example: a location of
    ''' "C:\App\Near.exe" gives "C:\App".
    ''' </summary>
    Private ReadOnly _rootDirectory As String = Reflection.Assembly.GetExecutingAssembly().Location _
        .Substring(0, Reflection.Assembly.GetExecutingAssembly().Location.LastIndexOf("\", StringComparison.CurrentCulture))

    ''' <summary>
    ''' Has a leading backslash because _rootDirectory has no trailing one. Joined with the example
    ''' root, it gives "C:\App\TacticalMaps\".
    ''' </summary>
    Private Const _tacticalMapsFolder As String = "\TacticalMaps\"
    ''' <summary>
    ''' Only stores the manager. Because _nearManager is WithEvents, that assignment is what hooks
    ''' up the handlers that run the rest of the setup.
    ''' </summary>
    Public Sub New(nm As NearManager)
        NearMngr = nm
    End Sub

    Private Sub _nearManager_UserSettingsLoaded(sender As Object, u As UserSettings) Handles _nearManager.UserSettingsLoaded
        _userSettings = u
    End Sub

    ''' <summary>
    ''' Runs once the settings hold their system and region lists. The systems and regions views
    ''' come first, then the manager is created and initialized with the saved profile name, and
    ''' only then are the views over its Profiles built.
    ''' </summary>
    Private Sub _userSettings_InitializationComplete(sender As Object, e As EventArgs) Handles _userSettings.InitializationComplete
        _systemsView = New ListCollectionView(_userSettings.Systems)
        _systemsView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
        _systemsView.Filter = AddressOf SystemsFilter

        OnPropertyChanged("SystemsView")

        _regionsView = New ListCollectionView(_userSettings.Regions)
        _regionsView.Filter = AddressOf RegionFilter

        OnPropertyChanged("RegionsView")

        TacticalMapsMngr = New TacticalMapsManager(_rootDirectory & _tacticalMapsFolder, "")
        _tacticalMapsManager.Initialize(_userSettings.CurrentTacticalMap)

        'Its possible that no active profile exists even if profiles exist.
        If _tacticalMapsManager.ActiveProfile Is Nothing Then
            _userSettings.CurrentTacticalMap = String.Empty
            ' The saved scroll position is dropped and the first-load flag cleared, so that stored
            ' position is never applied to a map loaded later.
            _nearManager.AppSettings.TacticalMapScrollInfo = Nothing
            _firstTacticalMapLoad = False
        End If

        _tacticalMapsView = New ListCollectionView(_tacticalMapsManager.Profiles)
        _tacticalMapsView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))

        OnPropertyChanged("TacticalMapsView")

        ' The item and jump bridge views here are built only when a tactical map is already set
        ' and the view does not yet exist. TacticalMapLoaded builds them itself.
        If _tacticalMapItemsView Is Nothing AndAlso _tacticalMap IsNot Nothing Then
            _tacticalMapItemsView = New ListCollectionView(_tacticalMap.TacticalMapItems)
            _tacticalMapItemsView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))

            OnPropertyChanged("TacticalMapItemsView")
        End If

        If _jumpBridgeSystemAView Is Nothing AndAlso _tacticalMap IsNot Nothing Then
            _jumpBridgeSystemAView = New ListCollectionView(_userSettings.Systems)
            _jumpBridgeSystemAView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            _jumpBridgeSystemAView.Filter = AddressOf JumpBridgeSystemsAFilter

            OnPropertyChanged("JumpBridgeSystemAView")
        End If

        If _jumpBridgeSystemBView Is Nothing AndAlso _tacticalMap IsNot Nothing Then
            _jumpBridgeSystemBView = New ListCollectionView(_userSettings.Systems)
            _jumpBridgeSystemBView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            _jumpBridgeSystemBView.Filter = AddressOf JumpBridgeSystemsBFilter

            OnPropertyChanged("JumpBridgeSystemBView")
        End If

        If _jumpBridgeSystemAEditView Is Nothing AndAlso _tacticalMap IsNot Nothing Then
            _jumpBridgeSystemAEditView = New ListCollectionView(_userSettings.Systems)
            _jumpBridgeSystemAEditView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            _jumpBridgeSystemAEditView.Filter = AddressOf JumpBridgeSystemsAEditFilter

            OnPropertyChanged("JumpBridgeSystemAEditView")
        End If

        If _jumpBridgeSystemBEditView Is Nothing AndAlso _tacticalMap IsNot Nothing Then
            _jumpBridgeSystemBEditView = New ListCollectionView(_userSettings.Systems)
            _jumpBridgeSystemBEditView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            _jumpBridgeSystemBEditView.Filter = AddressOf JumpBridgeSystemsBEditFilter

            OnPropertyChanged("JumpBridgeSystemBEditView")
        End If

        ' Route views are built only in this handler, whether or not a tactical map is set yet:
        ' their filters ask the map when it is there.
        If _routeSystemAView Is Nothing Then
            _routeSystemAView = New ListCollectionView(_userSettings.Systems)
            _routeSystemAView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            _routeSystemAView.Filter = AddressOf RouteSystemsAFilter

            OnPropertyChanged("RouteSystemAView")
        End If

        If _routeSystemBView Is Nothing Then
            _routeSystemBView = New ListCollectionView(_userSettings.Systems)
            _routeSystemBView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            _routeSystemBView.Filter = AddressOf RouteSystemsBFilter

            OnPropertyChanged("RouteSystemBView")
        End If

        If _routeSystemAEditView Is Nothing Then
            _routeSystemAEditView = New ListCollectionView(_userSettings.Systems)
            _routeSystemAEditView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            _routeSystemAEditView.Filter = AddressOf RouteSystemsAEditFilter

            OnPropertyChanged("RouteSystemAEditView")
        End If

        If _routeSystemBEditView Is Nothing Then
            _routeSystemBEditView = New ListCollectionView(_userSettings.Systems)
            _routeSystemBEditView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            _routeSystemBEditView.Filter = AddressOf RouteSystemsBEditFilter

            OnPropertyChanged("RouteSystemBEditView")
        End If
    End Sub

    ''' <summary>
    ''' Relies on _userSettings having been set already, because the rebuilt views wrap its Systems.
    ''' The item view and the four jump bridge views are always replaced here; the route views are
    ''' not.
    ''' </summary>
    Private Sub _nearManager_TacticalMapLoaded(sender As Object, tm As TacticalMap) Handles _nearManager.TacticalMapLoaded
        TacticalMap = tm
        _tacticalMap.Ws = _ws

        ' When the map arrives before the manager exists, or with no active profile, nothing is
        ' loaded here.
        If _tacticalMapsManager IsNot Nothing AndAlso _tacticalMapsManager.ActiveProfile IsNot Nothing Then
            LoadTacticalMap()
        End If

        _tacticalMapItemsView = New ListCollectionView(_tacticalMap.TacticalMapItems)
        _tacticalMapItemsView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))

        OnPropertyChanged("TacticalMapItemsView")

        _jumpBridgeSystemAView = New ListCollectionView(_userSettings.Systems)
        _jumpBridgeSystemAView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
        _jumpBridgeSystemAView.Filter = AddressOf JumpBridgeSystemsAFilter

        OnPropertyChanged("JumpBridgeSystemAView")

        _jumpBridgeSystemBView = New ListCollectionView(_userSettings.Systems)
        _jumpBridgeSystemBView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
        _jumpBridgeSystemBView.Filter = AddressOf JumpBridgeSystemsBFilter

        OnPropertyChanged("JumpBridgeSystemBView")

        _jumpBridgeSystemAEditView = New ListCollectionView(_userSettings.Systems)
        _jumpBridgeSystemAEditView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
        _jumpBridgeSystemAEditView.Filter = AddressOf JumpBridgeSystemsAEditFilter

        OnPropertyChanged("JumpBridgeSystemAEditView")

        _jumpBridgeSystemBEditView = New ListCollectionView(_userSettings.Systems)
        _jumpBridgeSystemBEditView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
        _jumpBridgeSystemBEditView.Filter = AddressOf JumpBridgeSystemsBEditFilter

        OnPropertyChanged("JumpBridgeSystemBEditView")
    End Sub

    Private _keepAliveTimer750 As KeepAliveTimer

    ''' <summary>
    ''' A 750 ms timer is created on first use and nudged on every call, rather than refreshing the
    ''' view directly. Its callback requires _systemsView to exist by then.
    ''' </summary>
    Public Sub Refilter750()
        If _keepAliveTimer750 Is Nothing Then _keepAliveTimer750 = New KeepAliveTimer(TimeSpan.FromMilliseconds(750), Sub() _systemsView.Refresh())
        _keepAliveTimer750.Nudge()
    End Sub

    Public Function SystemsFilter(item As IntelSolarSystem) As Boolean
        ' Filter text that is empty, whitespace or shorter than two characters hides every system.
        ' Example: "a" shows nothing, while "lp" matches "Alpha", because both sides are
        ' lowercased before the substring test.
        If String.IsNullOrWhiteSpace(_currentSystemFilter) OrElse _currentSystemFilter.Length < 2 Then Return False
        Select Case CurrentTacticalSystemFilterType
            Case "System Name"
                Return item.Name.ToLowerInvariant().Contains(_currentSystemFilter.ToLowerInvariant())
            Case "Region Name"
                ' In region mode, a system passes if its region name contains the text or its own
                ' name equals the text exactly. Example: "alpha" also shows a system named "Alpha"
                ' in any region.
                Return item.RegionName.ToLowerInvariant().Contains(_currentSystemFilter.ToLowerInvariant()) OrElse
                       item.Name.ToLowerInvariant() = _currentSystemFilter.ToLowerInvariant()
            Case Else
                Return False
        End Select
    End Function

    Private _jumpBridgeATimer750 As KeepAliveTimer

    Public Sub JumpBridgeARefilter750()
        ' Same lazy, nudged timer pattern as Refilter750, refreshing the jump bridge A view.
        If _jumpBridgeATimer750 Is Nothing Then _jumpBridgeATimer750 = New KeepAliveTimer(TimeSpan.FromMilliseconds(750),
                                                                      Sub() _jumpBridgeSystemAView.Refresh())
        _jumpBridgeATimer750.Nudge()
    End Sub

    Private _jumpBridgeBTimer750 As KeepAliveTimer

    Public Sub JumpBridgeBRefilter750()
        If _jumpBridgeBTimer750 Is Nothing Then _jumpBridgeBTimer750 = New KeepAliveTimer(TimeSpan.FromMilliseconds(750),
                                                                      Sub() _jumpBridgeSystemBView.Refresh())
        _jumpBridgeBTimer750.Nudge()
    End Sub

    Public Function JumpBridgeSystemsAFilter(item As IntelSolarSystem) As Boolean
        If String.IsNullOrWhiteSpace(_currentJumpBridgeSystemAFilter) OrElse
            _currentJumpBridgeSystemAFilter.Length < 2 Then Return False

        ' A name match alone is not enough; the system must also be on the current tactical map.
        ' Example: with text "al", "Alpha" is shown only if ContainsSystem("Alpha") is true.
        Return If(item.Name.ToLowerInvariant().Contains(_currentJumpBridgeSystemAFilter.ToLowerInvariant()),
                             _tacticalMap?.ContainsSystem(item.Name),
                             False)
    End Function

    Public Function JumpBridgeSystemsBFilter(item As IntelSolarSystem) As Boolean
        If String.IsNullOrWhiteSpace(_currentJumpBridgeSystemBFilter) OrElse
            _currentJumpBridgeSystemBFilter.Length < 2 Then Return False

        ' The same rule, applied to the B-side text.
        Return If(item.Name.ToLowerInvariant().Contains(_currentJumpBridgeSystemBFilter.ToLowerInvariant()),
                             _tacticalMap?.ContainsSystem(item.Name),
                             False)
    End Function

    Private _jumpBridgeAEditTimer750 As KeepAliveTimer

    Public Sub JumpBridgeAEditRefilter750()
        If _jumpBridgeAEditTimer750 Is Nothing Then _jumpBridgeAEditTimer750 = New KeepAliveTimer(TimeSpan.FromMilliseconds(750),
                                                                      Sub() _jumpBridgeSystemAEditView.Refresh())
        _jumpBridgeAEditTimer750.Nudge()
    End Sub

    Private _jumpBridgeBEditTimer750 As KeepAliveTimer

    Public Sub JumpBridgeBEditRefilter750()
        If _jumpBridgeBEditTimer750 Is Nothing Then _jumpBridgeBEditTimer750 = New KeepAliveTimer(TimeSpan.FromMilliseconds(750),
                                                                      Sub() _jumpBridgeSystemBEditView.Refresh())
        _jumpBridgeBEditTimer750.Nudge()
    End Sub

    Public Function JumpBridgeSystemsAEditFilter(item As IntelSolarSystem) As Boolean
        ' The same two-character minimum and on-map check, for the edit form's A side.
        If String.IsNullOrWhiteSpace(_currentJumpBridgeSystemAEditFilter) OrElse
            _currentJumpBridgeSystemAEditFilter.Length < 2 Then Return False

        Return If(item.Name.ToLowerInvariant().Contains(_currentJumpBridgeSystemAEditFilter.ToLowerInvariant()),
                             _tacticalMap?.ContainsSystem(item.Name),
                             False)
    End Function

    Public Function JumpBridgeSystemsBEditFilter(item As IntelSolarSystem) As Boolean
        ' The same rule, for the edit form's B side.
        If String.IsNullOrWhiteSpace(_currentJumpBridgeSystemBEditFilter) OrElse
            _currentJumpBridgeSystemBEditFilter.Length < 2 Then Return False

        Return If(item.Name.ToLowerInvariant().Contains(_currentJumpBridgeSystemBEditFilter.ToLowerInvariant()),
                             _tacticalMap?.ContainsSystem(item.Name),
                             False)
    End Function

    Private _routeATimer750 As KeepAliveTimer

    Public Sub RouteARefilter750()
        If _routeATimer750 Is Nothing Then _routeATimer750 = New KeepAliveTimer(TimeSpan.FromMilliseconds(750),
                                                                      Sub() _routeSystemAView.Refresh())
        _routeATimer750.Nudge()
    End Sub

    Private _routeBTimer750 As KeepAliveTimer

    Public Sub RouteBRefilter750()
        If _routeBTimer750 Is Nothing Then _routeBTimer750 = New KeepAliveTimer(TimeSpan.FromMilliseconds(750),
                                                                      Sub() _routeSystemBView.Refresh())
        _routeBTimer750.Nudge()
    End Sub

    Public Function RouteSystemsAFilter(item As IntelSolarSystem) As Boolean
        If String.IsNullOrWhiteSpace(_currentRouteSystemAFilter) OrElse
            _currentRouteSystemAFilter.Length < 2 Then Return False

        ' Route endpoints follow the same rule as jump bridges: at least two characters, a
        ' substring match and presence on the current map.
        Return If(item.Name.ToLowerInvariant().Contains(_currentRouteSystemAFilter.ToLowerInvariant()),
                             _tacticalMap?.ContainsSystem(item.Name),
                             False)
    End Function

    Public Function RouteSystemsBFilter(item As IntelSolarSystem) As Boolean
        If String.IsNullOrWhiteSpace(_currentRouteSystemBFilter) OrElse
            _currentRouteSystemBFilter.Length < 2 Then Return False

        Return If(item.Name.ToLowerInvariant().Contains(_currentRouteSystemBFilter.ToLowerInvariant()),
                             _tacticalMap?.ContainsSystem(item.Name),
                             False)
    End Function

    Private _routeAEditTimer750 As KeepAliveTimer

    Public Sub RouteAEditRefilter750()
        If _routeAEditTimer750 Is Nothing Then _routeAEditTimer750 = New KeepAliveTimer(TimeSpan.FromMilliseconds(750),
                                                                 Sub() _routeSystemAEditView.Refresh())
        _routeAEditTimer750.Nudge()
    End Sub

    Private _routeBEditTimer750 As KeepAliveTimer

    Public Sub RouteBEditRefilter750()
        If _routeBEditTimer750 Is Nothing Then _routeBEditTimer750 = New KeepAliveTimer(TimeSpan.FromMilliseconds(750),
                                                                 Sub() _routeSystemBEditView.Refresh())
        _routeBEditTimer750.Nudge()
    End Sub

    Public Function RouteSystemsAEditFilter(item As IntelSolarSystem) As Boolean
        If String.IsNullOrWhiteSpace(_currentRouteSystemAEditFilter) OrElse
            _currentRouteSystemAEditFilter.Length < 2 Then Return False

        Return If(item.Name.ToLowerInvariant().Contains(_currentRouteSystemAEditFilter.ToLowerInvariant()),
                             _tacticalMap?.ContainsSystem(item.Name),
                             False)
    End Function

    Public Function RouteSystemsBEditFilter(item As IntelSolarSystem) As Boolean
        If String.IsNullOrWhiteSpace(_currentRouteSystemBEditFilter) OrElse
            _currentRouteSystemBEditFilter.Length < 2 Then Return False

        Return If(item.Name.ToLowerInvariant().Contains(_currentRouteSystemBEditFilter.ToLowerInvariant()),
                             _tacticalMap?.ContainsSystem(item.Name),
                             False)
    End Function


    Private _regionTimer750 As KeepAliveTimer

    ''' <summary>
    ''' Debounced refresh of the regions view, in the same pattern as the system refreshes.
    ''' </summary>
    Public Sub RegionRefilter750()
        If _regionTimer750 Is Nothing Then _regionTimer750 = New KeepAliveTimer(TimeSpan.FromMilliseconds(750),
                                                                      Sub() _regionsView.Refresh())
        _regionTimer750.Nudge()
    End Sub

    Public Function RegionFilter(item As String) As Boolean
        ' Regions are plain strings; at least two characters are needed, and the comparison
        ' ignores case.
        If String.IsNullOrWhiteSpace(_currentRegionFilter) OrElse _currentRegionFilter.Length < 2 Then Return False

        Return item.ToLowerInvariant.Contains(_currentRegionFilter.ToLowerInvariant())
    End Function

    Private Sub _tacticalMapsManager_ProfileCreated(sender As Object, e As ProfileEventArgs) Handles _tacticalMapsManager.ProfileCreated
        ' Created, deleted and renamed profiles all just refresh the sorted profile list.
        RefreshTacticalMapsView()
    End Sub

    Private Sub _tacticalMapsManager_ProfileDeleted(sender As Object, e As ProfileEventArgs) Handles _tacticalMapsManager.ProfileDeleted
        RefreshTacticalMapsView()
    End Sub

    Private Sub _tacticalMapsManager_ProfileRenamed(sender As Object, e As ProfileEventArgs) Handles _tacticalMapsManager.ProfileRenamed
        RefreshTacticalMapsView()
    End Sub

    Private Sub _tacticalMapsManager_ActiveProfileChanged(sender As Object, e As ProfileEventArgs) Handles _tacticalMapsManager.ActiveProfileChanged
        ' The active profile's name, or an empty string when there is none, is written to the user
        ' settings as the current map.
        If _tacticalMapsManager.ActiveProfile IsNot Nothing Then
            _userSettings.CurrentTacticalMap = _tacticalMapsManager.ActiveProfile.Name
        Else
            _userSettings.CurrentTacticalMap = String.Empty
        End If

        ' With no pending suppression, the reload is deferred by 750 ms, the dirty flags are
        ' reset, and the one-second timer starts so edits reported by that load are discarded.
        ' Otherwise the event is absorbed and the counter drops by one.
        If _deferMapReload = 0 Then
            If _delayedMapReload750 Is Nothing Then _delayedMapReload750 = New KeepAliveTimer(TimeSpan.FromMilliseconds(750), AddressOf LoadTacticalMap)
            _delayedMapReload750.Nudge()
            _mapCleared = False
            _itemEdited = False
            _firstItemEditTimer.Start()
        Else
            _deferMapReload -= 1
        End If
    End Sub

    Private Sub RefreshTacticalMapsView()
        ' The view may not exist yet, because Initialize runs before InitializationComplete builds
        ' it and profile events can fire in between.
        If _tacticalMapsView IsNot Nothing Then _tacticalMapsView.Refresh()
    End Sub

    Private Sub LoadTacticalMap()
        ' Does nothing unless both the map and the workspace are set.
        If _tacticalMap IsNot Nothing AndAlso _ws IsNot Nothing Then
            ' With no active profile the map is emptied and reset to the initial scale. The
            ' first-load flag is cleared so the saved scroll position is never applied afterwards.
            If _tacticalMapsManager.ActiveProfile Is Nothing Then
                _tacticalMap.Clear()
                Ws.ClearUndoStack()
                Ws.ClearRedoStack()
                _firstTacticalMapLoad = False
                Ws.ZoomToCentreInitialScale()
            Else
                ' The undo and redo stacks are emptied after loading, so the load cannot be undone
                ' and Save stays disabled. The scroll bars are forced on until the deferred scroll
                ' restores them.
                _tacticalMap.Load(_tacticalMapsManager.ActiveProfile.FullPath)
                _ws.ClearUndoStack()
                _ws.ClearRedoStack()
                _scrollBars = _userSettings.ShowScrollBarsInTacticalMode
                _userSettings.ShowScrollBarsInTacticalMode = True
                DelayedMapScroll()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A 500 ms timer is created once and nudged per call. Its callback first applies the saved
    ''' scroll position if this is the first load, then a zoom command's behaviour, and otherwise
    ''' the user's load behaviour.
    ''' </summary>
    Public Sub DelayedMapScroll()
        If _deferMapScroll Is Nothing Then
            _deferMapScroll = New KeepAliveTimer(TimeSpan.FromMilliseconds(500),
                Sub()
                    If _firstTacticalMapLoad Then
                        ' The saved scroll position is applied only once; the flag is cleared in
                        ' the same step.
                        _ws.ApplyScrollInfo(_nearManager.AppSettings.TacticalMapScrollInfo)
                        _firstTacticalMapLoad = False
                    ElseIf _zoomCommand Then
                        Select Case _zoomBehavior
                            Case MapLoadBehaviors.ZoomToFit
                                Ws.ZoomToCentreFit()
                            Case MapLoadBehaviors.ZoomToFill
                                Ws.ZoomToCentreFill()
                            Case MapLoadBehaviors.ZoomToDefaultScale
                                Ws.ZoomToCentreInitialScale()
                            Case MapLoadBehaviors.ScrollToCentre
                                Ws.ScrollToCentre(_userSettings.UseScrollingAnimations)
                        End Select
                        _zoomCommand = False
                    Else
                        ' Any MapLoadBehaviors value not listed leaves the view as it is.
                        Select Case _userSettings.CurrentZoomLoadBehavior
                            Case MapLoadBehaviors.ZoomToFit
                                Ws.ZoomToCentreFit()
                            Case MapLoadBehaviors.ZoomToFill
                                Ws.ZoomToCentreFill()
                            Case MapLoadBehaviors.ZoomToDefaultScale
                                Ws.ZoomToCentreInitialScale()
                            Case MapLoadBehaviors.ScrollToCentre
                                Ws.ScrollToCentre(_userSettings.UseScrollingAnimations)
                        End Select

                        ' Following the listener after a load happens only on this path, never
                        ' after a first load or a zoom command.
                        If _tacticalMap IsNot Nothing AndAlso _userSettings.AfterMapLoadBehaviorTryListenerBehavior Then
                            TryFollowActiveListener()
                        End If
                    End If

                    ' Runs on every path, restoring the scroll bar setting saved before it was
                    ' forced on.
                    _userSettings.ShowScrollBarsInTacticalMode = _scrollBars
                End Sub)
        End If

        _deferMapScroll.Nudge()
    End Sub

    Public Sub TryFollowActiveListener()
        ' Deferred by 1000 ms through a lazily created timer. It calls the map with False, unlike
        ' FindActiveListenerCommand, which calls with True.
        If _tryFollowActiveListenerTimer Is Nothing Then _tryFollowActiveListenerTimer = New KeepAliveTimer(TimeSpan.FromMilliseconds(1000),
                                                                      Sub() _tacticalMap.TryFollowActiveListener(False))
        _tryFollowActiveListenerTimer.Nudge()
    End Sub

    Private Sub _tacticalMap_ClearInfo(sender As Object, e As String) Handles _tacticalMap.ClearInfo
        ' The string names which pair of filter texts the map wants reset. Strings not listed are
        ' ignored.
        Select Case e
            Case "Jump Bridge"
                CurrentJumpBridgeSystemAFilter = String.Empty
                CurrentJumpBridgeSystemBFilter = String.Empty
                JumpBridgeARefilter750()
                JumpBridgeBRefilter750()
            Case "Jump Bridge Edit"
                CurrentJumpBridgeSystemAEditFilter = String.Empty
                CurrentJumpBridgeSystemBEditFilter = String.Empty
                JumpBridgeAEditRefilter750()
                JumpBridgeBEditRefilter750()
            Case "Route"
                CurrentRouteSystemAFilter = String.Empty
                CurrentRouteSystemBFilter = String.Empty
                RouteARefilter750()
                RouteBRefilter750()
            Case "Route Edit"
                CurrentRouteSystemAEditFilter = String.Empty
                CurrentRouteSystemBEditFilter = String.Empty
                RouteAEditRefilter750()
                RouteBEditRefilter750()
            Case "System"
                CurrentSystemFilter = String.Empty
                Refilter750()
            Case "Region"
                CurrentRegionFilter = String.Empty
                RegionRefilter750()
        End Select
    End Sub

    Private Sub _tacticalMap_OpenRegionMap(sender As Object, e As EventArgs) Handles _tacticalMap.OpenRegionMap
        ' The sender must be a TacticalSystem. The first profile whose lowercased name contains
        ' that system's region becomes active; if none matches, nothing changes.
        Dim tacticalSystem = TryCast(sender, TacticalSystem)
        If tacticalSystem IsNot Nothing Then
            For Each item In _tacticalMapsManager.Profiles
                If item.Name.ToLowerInvariant().Contains(tacticalSystem.Settings.RegionName.ToLowerInvariant()) Then
                    _tacticalMapsManager.ActiveProfile = item
                    Return
                End If
            Next
        End If
    End Sub

    Private Sub _tacticalMap_OpenRegionMapByRegionName(sender As Object, e As EventArgs) Handles _tacticalMap.OpenRegionMapByRegionName
        Dim regionName As String
        ' A switch happens only when AutoSwitchRegionMaps is on and no profile is active or the
        ' active profile's name does not already contain the region. A map that already matches
        ' is left as it is.
        If sender IsNot Nothing AndAlso _userSettings.AutoSwitchRegionMaps Then
            regionName = TryCast(sender, String)
            If Not String.IsNullOrWhiteSpace(regionName) AndAlso (_tacticalMapsManager.ActiveProfile Is Nothing OrElse
                    Not _tacticalMapsManager.ActiveProfile.Name.ToLowerInvariant().Contains(regionName.ToLowerInvariant())) Then
                ' The first profile in Profiles order whose lowercased name contains the region
                ' wins. If none matches, the active profile stays as it is.
                For Each item In _tacticalMapsManager.Profiles
                    If item.Name.ToLowerInvariant().Contains(regionName.ToLowerInvariant()) Then
                        _tacticalMapsManager.ActiveProfile = item
                        Return
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub _tacticalMap_SetInfo(sender As Object, e As Object()) Handles _tacticalMap.SetInfo
        ' e(0) names the edit form, and e(1) and e(2) are the names of systems A and B. Other form
        ' names are ignored.
        Select Case e(0)
            Case "Jump Bridge Edit"
                ' The filter texts are pre-filled with the names so the edit lists show those
                ' systems, given the two-character and on-map rules. The map's current A and B
                ' picks are then resolved from the same names.
                CurrentJumpBridgeSystemAEditFilter = CStr(e(1))
                CurrentJumpBridgeSystemBEditFilter = CStr(e(2))
                JumpBridgeAEditRefilter750()
                JumpBridgeBEditRefilter750()
                TacticalMap.CurrentSystemJbAEdit = FindSystem(CStr(e(1)))
                TacticalMap.CurrentSystemJbBEdit = FindSystem(CStr(e(2)))
            Case "Route Edit"
                CurrentRouteSystemAEditFilter = CStr(e(1))
                CurrentRouteSystemBEditFilter = CStr(e(2))
                RouteAEditRefilter750()
                RouteBEditRefilter750()
                TacticalMap.CurrentSystemRouteAEdit = FindSystem(CStr(e(1)))
                TacticalMap.CurrentSystemRouteBEdit = FindSystem(CStr(e(2)))
        End Select
    End Sub

    ''' <summary>
    ''' Linear search with a case-insensitive exact name match. Returns Nothing when no system has
    ''' that name.
    ''' </summary>
    Private Function FindSystem(name As String) As IntelSolarSystem
        For Each system As IntelSolarSystem In _userSettings.Systems
            If system.Name.ToLowerInvariant() = name.ToLowerInvariant() Then Return system
        Next
        Return Nothing
    End Function

    Private Sub _tacticalMap_WorkSpaceItemPropertyEdited(sender As Object, e As WorkSpaceItemPropertyEditedEventArgs) Handles _tacticalMap.WorkSpaceItemPropertyEdited
        ' Any item property edit counts as an unsaved change. The first-edit timer clears this
        ' again shortly after a profile switch.
        _itemEdited = True
    End Sub

    ''' <summary>
    ''' Created on the first DelayedMapScroll call and reused afterwards.
    ''' </summary>
    Private _deferMapScroll As KeepAliveTimer
    Private Sub _firstItemEditTimer_Tick(sender As Object, e As EventArgs) Handles _firstItemEditTimer.Tick
        _firstItemEditTimer.Stop()
        _itemEdited = False
    End Sub

    Private Sub _tacticalMap_SetDestination(sender As Object, e As EventArgs) Handles _tacticalMap.SetDestination
        ' The sender must be a SolarSystem, otherwise DirectCast throws. True replaces the route
        ' with this system.
        SetWayPoint(DirectCast(sender, SolarSystem).ItemId, True)
    End Sub

    Private Sub _tacticalMap_AddWaypoint(sender As Object, e As EventArgs) Handles _tacticalMap.AddWaypoint
        ' Same cast; False adds the system to the existing route.
        SetWayPoint(DirectCast(sender, SolarSystem).ItemId, False)
    End Sub

    Private Sub Log(msg As String)
        ' Logging is skipped silently when the manager or its log manager is missing.
        If _nearManager IsNot Nothing AndAlso _nearManager.LogManager IsNot Nothing Then
            _nearManager.LogManager.Log(msg, 27, 3)
        End If
    End Sub

    Public Async Function InitializeAsync() As Task
        ' Completes after a zero-length delay and does no other work.
        Await Task.Delay(0)
    End Function

    ''' <summary>
    ''' Async Sub, so callers do not wait for it; failures show up only through the message box or
    ''' the log.
    ''' </summary>
    Private Async Sub SetWayPoint(destinationId As Long, Optional clearWaypoints As Boolean = False)
        ' Does nothing without an active listener.
        If _nearManager.Listeners.ActiveListener Is Nothing Then Return

        Dim listener As Listener = _nearManager.Listeners.ActiveListener
        ' An unauthorized listener gets an explanation box, with the same resource-or-fallback
        ' pattern, and no request is sent.
        If Not listener.Authorization.IsAuthorized Then
            Dim msg As String
            Dim caption As String
            Try
                msg = CStr(Application.Current.FindResource("St_Auth3"))
                caption = CStr(Application.Current.FindResource("St_Auth3_Title"))
            Catch ex As Exception
                msg = "N.E.A.R. 2 needs ESI authorization which you can provide by using Eve's SSO functionality. Go to Settings -> Listeners and authorize the listeners you wish to use this functionality for."
                caption = "Authorization required - ESI!"
            End Try

            MessageBox.Show(msg, caption, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Return
        End If

        ' An expired token is refreshed first. If the refresh fails, the attempt is logged and
        ' abandoned.
        If listener.Authorization.HasExpired Then
            If Not Await listener.RefreshToken(250) Then
                Log(String.Format("Refreshing of access token for '{0}' failed!", listener))
                Return
            End If
        End If

        Dim api As New UserInterfaceApi(EsiHelper.Config)
        Try
            ' ESI's autopilot waypoint call: False means the waypoint is not added to the
            ' beginning, and clearWaypoints decides whether the existing route is cleared. Errors
            ' from the request are logged, not rethrown.
            Await api.PostUiAutopilotWaypointAsyncWithHttpInfo(False, clearWaypoints, destinationId, Nothing, listener.Authorization.AccessToken.AccessToken)
        Catch ex As Exception
            Log(String.Format("Autopilot response error: '{0}'", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' True until the saved scroll position has been applied once, or until no active profile was
    ''' found.
    ''' </summary>
    Private _firstTacticalMapLoad As Boolean = True
    ''' <summary>
    ''' Set by item property edits. Save, Save As and profile changes reset it.
    ''' </summary>
    Private _itemEdited As Boolean
    Private _tryFollowActiveListenerTimer As KeepAliveTimer
    ''' <summary>
    ''' The timer that restores the follow behaviour saved by FindActiveListenerCommand.
    ''' </summary>
    Private _resetListenerBehaviourTimer As KeepAliveTimer

End Class
End Namespace
