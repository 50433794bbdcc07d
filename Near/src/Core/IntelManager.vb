' Collects incoming intel reports, groups them into one SystemIntel entry per solar system, and
' keeps the radar renderer, the tactical map and two filtered, sorted WPF views in step with them.
' The constructor only stores collaborators. Initialize must run next, because it supplies the
' Nigs instance that AddIntel and the ship-update handlers call, builds both views, and starts the
' expiry timer. AddIntel is the main entry point: it records every accepted report in the history
' and merges it into a system entry, or attaches system-less reports to an existing system.
' Settings events and location changes end in RerenderIntel, which regenerates the radar around an
' origin system and re-pushes the states of all active systems.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Threading
Imports Exceptionless
Imports Near.Core.Entities
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.Entities.RadarComponents
Imports Near.Models
Imports Near.Models.TacticalMap
Imports Talmedor.Collections
Imports Talmedor.Deployment
Imports Talmedor.Util
Imports Talmedor.Util.EventArguments

Namespace Core
Public Class IntelManager
    Inherits NotifyPropertyChangedExtObject

    ''' <summary>
    ''' Raises the settings events handled below, and is read on almost every path for sort, filter,
    ''' expiry and travel-mode choices.
    ''' </summary>
    Private WithEvents _userSettings As UserSettings
    Private WithEvents _renderer As RadarRenderer
    Private WithEvents _tacticalMap As TacticalMap
    Private ReadOnly _myCore As Essence.Core.DataCore
    Private WithEvents _nigs As Nigs
    Private WithEvents _stpm As ShipTypeProfileManager

    ''' <summary>
    ''' Fires every 15 minutes once Initialize has started it. Its Tick handler drops intel older
    ''' than the configured expiration.
    ''' </summary>
    Private WithEvents _intelCheckTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 15, 0)}

    ''' <summary>
    ''' Used as the source name on the Exceptionless debug logs written during expiry.
    ''' </summary>
    Private Const _appName As String = "N.E.A.R. 2"

    Public Event StateChanged(sender As Object, e As SystemStateChangedEventArgs)
    Public Event LocalChanged(sender As Object, e As EventArgs)
    Public Event OriginSystemChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Essence.Tables.Map.SolarSystem))

    Private _currentLocalSystem As Essence.Tables.Map.SolarSystem
    Public Property CurrentLocalSystem As Essence.Tables.Map.SolarSystem
        Get
            Return _currentLocalSystem
        End Get
        Set(ByVal value As Essence.Tables.Map.SolarSystem)
            ' Assigns only when a different instance is passed. No change notification is raised
            ' here, unlike CurrentSystem.
            If Not _currentLocalSystem Is value Then _currentLocalSystem = value
        End Set
    End Property

    Private _characterPositions As New ThreadSafeObservableCollection(Of CharacterPosition)
    Public Property CharacterPositions As ThreadSafeObservableCollection(Of CharacterPosition)
        Set(ByVal value As ThreadSafeObservableCollection(Of CharacterPosition))
            SetProperty(_characterPositions, value, "CharacterPositions", True)
        End Set
        Get
            Return _characterPositions
        End Get
    End Property

    ''' <summary>
    ''' The origin system the radar was last generated around. RerenderIntel sets it and falls back
    ''' to it when no origin is given.
    ''' </summary>
    Private _currentSystem As Essence.Tables.Map.SolarSystem
    Public Property CurrentSystem As Essence.Tables.Map.SolarSystem
        Get
            Return _currentSystem
        End Get
        Set(ByVal value As Essence.Tables.Map.SolarSystem)
            If Not _currentSystem Is value Then
                _currentSystem = value
                OnPropertyChanged("CurrentSystem")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds one SystemIntel per system name. Each creation path wires its StateChanged and
    ''' ReceivedShipUpdate handlers before adding it, and lookups return the first entry whose name
    ''' matches.
    ''' </summary>
    Private ReadOnly _intelCollection As New ThreadSafeObservableCollection(Of Near.Core.Entities.IntelEntities.SystemIntel)
    Public ReadOnly Property IntelCollection As ThreadSafeObservableCollection(Of SystemIntel)
        Get
            Return _intelCollection
        End Get
    End Property

    ''' <summary>
    ''' Every report accepted by AddIntel in arrival order. HistoryView presents it newest first.
    ''' </summary>
    Private ReadOnly _historyCollection As New ThreadSafeObservableCollection(Of Intel)
    Public ReadOnly Property HistoryCollection As ThreadSafeObservableCollection(Of Intel)
        Get
            Return _historyCollection
        End Get
    End Property

    Private _systemIntelView As ListCollectionView
    Public Property SystemIntelView As ListCollectionView
        Set(ByVal value As ListCollectionView)
            SetProperty(_systemIntelView, value, "SystemIntelView", True)
        End Set
        Get
            Return _systemIntelView
        End Get
    End Property

    Private _historyView As ListCollectionView
    Public Property HistoryView As ListCollectionView
        Set(ByVal value As ListCollectionView)
            SetProperty(_historyView, value, "HistoryView", True)
        End Set
        Get
            Return _historyView
        End Get
    End Property

    Private WithEvents _logger As Logger

    Public Sub New(core As Essence.Core.DataCore, settings As UserSettings, renderer As RadarRenderer, tacticalMapMngr As TacticalMap, stpm As ShipTypeProfileManager, Optional logger As Logger = Nothing)
        _userSettings = settings
        _myCore = core
        _logger = logger
        _stpm = stpm
        _renderer = renderer
        _tacticalMap = tacticalMapMngr
    End Sub

    'Initializes the intel manager
    Public Sub Initialize(nigSystem As Nigs)
        ' Must be set before any AddIntel call, since the late-update and validation paths call
        ' into _nigs.
        _nigs = nigSystem

        _systemIntelView = New ListCollectionView(_intelCollection)
        ' DeferRefresh batches the live sorting, custom sort and filter setup into a single
        ' refresh when the Using block ends.
        Using _systemIntelView.DeferRefresh()
            SystemIntelView.IsLiveSorting = True
            ' Live sorting re-sorts an item when its Status changes, without a full Refresh.
            _systemIntelView.LiveSortingProperties.Add("Status")
            ' SortOnActivity wins over SortOnLastActivity. With neither set, the list falls back
            ' to an ascending system-name sort. CustomSort is cleared in that branch because
            ' CustomSort and SortDescriptions are alternative sort mechanisms on a
            ' ListCollectionView.
            If _userSettings.SortOnActivity Then
                _systemIntelView.CustomSort = New SystemIntelStatusComparer()
            ElseIf _userSettings.SortOnLastActivity Then
                _systemIntelView.CustomSort = New SystemIntelLastActivityComparer()
            Else
                _systemIntelView.CustomSort = Nothing
                _systemIntelView.SortDescriptions.Add(New ComponentModel.SortDescription("SystemName", System.ComponentModel.ListSortDirection.Ascending))
            End If

            SystemIntelView.Filter = AddressOf FilterSystemIntel
            ' Live filtering re-evaluates FilterSystemIntel only when HostileCount changes.
            ' Changes to filter settings instead need an explicit Refresh, such as the one done by
            ' _userSettings_RefreshSystemIntelCollection.
            SystemIntelView.IsLiveFiltering = True
            SystemIntelView.LiveFilteringProperties.Add("HostileCount")
        End Using
        OnPropertyChanged("SystemIntelView")

        _historyView = New ListCollectionView(_historyCollection)
        Using _historyView.DeferRefresh
            ' Newest reports come first, by IntelTimeStamp.
            _historyView.SortDescriptions.Add(New System.ComponentModel.SortDescription("IntelTimeStamp", System.ComponentModel.ListSortDirection.Descending))
            _historyView.Filter = AddressOf FilterHistory
        End Using
        OnPropertyChanged("HistoryView")

        _intelCheckTimer.Start()
    End Sub

    'Rerenders the visual state of all States
    Private Sub RerenderStates(Optional onPathVisualizing As Boolean = False)
        ' Only systems with active intel or a RecentActivity state are pushed to the radar and
        ' tactical map. Path visualization is applied separately to any system that needs it,
        ' whatever its intel state.
        For Each s In _intelCollection
            If s.HasActiveIntel OrElse s.CurrentState = Enums.SystemStates.RecentActivity Then
                _renderer.TryUpdateRadar(s, s.GetChangeFromDefault, True)
                _tacticalMap.UpdateTacticalMapState(s, s.GetChangeFromDefault, onPathVisualizing, True)
            End If
            If s.NeedsPathVisualizing Then
                _renderer.SetVisualizationPath(s)
            End If
        Next
    End Sub

    'Checks if the intelcollection contains the specified systemName
    Private Function IntelCollectionContainsSystem(ByVal systemName As String) As Boolean
        For Each si In _intelCollection
            ' Linear scan with exact, case-sensitive name comparison.
            If si.SystemName = systemName Then Return True
        Next
        Return False
    End Function

    'Checks if the intelcollection contains the specified systemName
    Private Function IntelCollectionContainsSystem(ByVal systemName As String, ByRef index As Integer) As Boolean
        ' Gives the position of the first matching entry, so callers can index _intelCollection
        ' directly. On a miss, index is set to -1 and False is returned.
        Dim i As Integer = 0
        For Each si In _intelCollection
            If si.SystemName = systemName Then
                index = i
                Return True
            End If
            i += 1
        Next
        index = -1
        Return False
    End Function

    'Sets the provided systems as path
    Public Sub SetPathVisualization(systems As List(Of NisSessionLocation))
        ' Every system first has its path flag cleared. It is then re-enabled only where a session
        ' location has the same name, so systems left off the new path stop showing it.
        For Each s In _intelCollection
            s.StopPathVisualization()
            For Each ns In systems
                If ns.LocationName = s.SystemName Then
                    s.StartPathVisualization()
                    _tacticalMap.SetSystemForPathVisualization(s)
                    Exit For
                End If
            Next
        Next
        ' Passing True tells the radar and tactical map that this rerender comes from a path
        ' change.
        InitiateRerender(True)
    End Sub

    'Stops all systems from visualizing the path
    Public Sub StopPathVisualization()
        For Each s In _intelCollection
            s.StopPathVisualization()
        Next
        InitiateRerender(True)
    End Sub

    'Changes the local in the manager
    Public Sub ChangeLocal(localLogFile As LocalLogFileInfo)
        ' A change is recognised by comparing system names, so a report for the same system does
        ' nothing. The first report, with no current local, always counts as a change.
        If _currentLocalSystem Is Nothing OrElse _currentLocalSystem.Name <> localLogFile.CurrentSolarSystem.Name Then
            If _currentLocalSystem Is Nothing Then
                Log($"{localLogFile.ListenerName} changed local to {localLogFile.CurrentSolarSystem.Name}.")
            Else
                Log($"{localLogFile.ListenerName} changed local from {_currentLocalSystem} to {localLogFile.CurrentSolarSystem.Name}.")
            End If

            ' CurrentLocalSystem is a property passed ByRef. VB copies the found value back
            ' through its setter when the call returns, and that is how the local system is
            ' updated here.
            If Not _myCore.Browser.TryFindSolarSystemByName(localLogFile.CurrentSolarSystem.Name, CurrentLocalSystem) Then
                Log($"Couldn't find: {localLogFile.CurrentSolarSystem.Name}")
            End If
            ' In travel mode the radar is centred on the character's location, so a local change
            ' regenerates it around the new system.
            If _userSettings.TravelMode Then RerenderIntel(_currentLocalSystem)
            RaiseEvent LocalChanged(Me, Nothing)
        End If
    End Sub

    'Changes the local in the manager
    Public Sub ChangeLocal(sol As Essence.Tables.Map.SolarSystem, changeForListener As Listener)
        If _currentLocalSystem Is Nothing OrElse _currentLocalSystem.Name <> sol.Name Then
            If _currentLocalSystem Is Nothing Then
                Log($"{changeForListener.CharacterName} changed local to {sol.Name}.")
            Else
                Log($"{changeForListener.CharacterName} changed local from {_currentLocalSystem} to {sol.Name}.")
            End If

            ' Unlike the log-file overload, no lookup is needed because the caller already
            ' supplies the solar system object.
            CurrentLocalSystem = sol

            If _userSettings.TravelMode Then RerenderIntel(_currentLocalSystem)
            RaiseEvent LocalChanged(Me, Nothing)
        End If
    End Sub

    'Updates the characterposition for the specified character in the charcterpositions collection
    Public Sub UpdateCharacterPosition(cp As CharacterPosition)
        ' When the incoming position is the active listener, every stored flag is cleared first.
        ' After the update its character is then the only active one.
        If cp.IsActiveListener Then
            For Each pl In _characterPositions
                pl.IsActiveListener = False
            Next
        End If

        Dim positionFound As Boolean
        ' An existing entry for the same character is updated in place rather than replaced. The
        ' object passed in is stored only when the character is new.
        For Each pl In _characterPositions
            If pl.CharacterName = cp.CharacterName Then
                pl.IsActiveListener = cp.IsActiveListener
                pl.SystemName = cp.SystemName
                positionFound = True
                Exit For
            End If
        Next
        If Not positionFound Then _characterPositions.Add(cp)

        _tacticalMap.UpdateCharacterPosition(cp)
    End Sub

    'Removes the locations for the specified character
    Public Sub RemoveCharacterLocations(name As String)
        ' Iterates backwards so that RemoveAt does not shift entries that have not been checked
        ' yet. This removes every entry with that name, not just the first.
        For i = _characterPositions.Count - 1 To 0 Step -1
            If _characterPositions(i).CharacterName = name Then _characterPositions.RemoveAt(i)
        Next

        _tacticalMap.RemoveCharacterLocations(name)
    End Sub

    'Adds intel to the collection
    Public Sub AddIntel(intelligence As Intel)
        ' A Nothing report is ignored completely.
        If Not intelligence Is Nothing Then

            'Deal with the updates being disabled in the user settings
            If String.IsNullOrWhiteSpace(intelligence.SystemName) Then
                ' The late-update settings apply only to reports with no system name. Of these, a
                ' HostileShipUpdate still feeds its ship data to _nigs and is kept in history,
                ' while every other classification is dropped.
                If _userSettings.DisableAllLateUpdates Then
                    If intelligence.Classification = Enums.IntelClassifications.HostileShipUpdate Then
                        'A character may show up in evepraisal, for example.. We shouldn't raise a ship flag for him though.. if he disabled his ship broadcast on zkillboard.
                        Dim potentialCs = _nigs.GetKnownCharacters(intelligence.Enemies.ToList)
                        'Update the ships we know are in the system
                        _nigs.UpdateShipsInCurrentSession(New ReceivedShipUpdateEventArgs(potentialCs, intelligence.Ships, intelligence.IntelTimeStamp))
                        ' Passes the ship list with the characters _nigs already knows from the
                        ' report's enemy names, so ships are tied only to recognised characters.
                        _nigs.UpdateLastKnownShip(New ReceivedShipUpdateEventArgs(potentialCs, intelligence.Ships, intelligence.IntelTimeStamp))

                        _historyCollection.Add(intelligence)
                    End If

                    Exit Sub
                ElseIf _userSettings.DisableLateUpdateCount AndAlso (intelligence.ExtraHostileCount > 0) _
                      OrElse _userSettings.DisableLateUpdateShip AndAlso intelligence.Ships.Count > 0 Then
                    ' AndAlso binds tighter than OrElse, so this branch is reached when (count
                    ' updates are disabled and the report has extra hostiles) or (ship updates are
                    ' disabled and the report names ships). Such reports are discarded without
                    ' being logged or stored.
                    Exit Sub
                ElseIf _userSettings.DisableLateUpdateCharacterName AndAlso intelligence.Enemies.Count > 0 AndAlso intelligence.ExtraHostileCount = 0 Then
                    If intelligence.Classification = Enums.IntelClassifications.HostileShipUpdate Then
                        Dim knownChars = _nigs.GetKnownCharacters(intelligence.Enemies.ToList)
                        'Update the ships we know are in the system
                        _nigs.UpdateShipsInCurrentSession(New ReceivedShipUpdateEventArgs(knownChars, intelligence.Ships, intelligence.IntelTimeStamp))
                        _nigs.UpdateLastKnownShip(New ReceivedShipUpdateEventArgs(knownChars, intelligence.Ships, intelligence.IntelTimeStamp))

                        _historyCollection.Add(intelligence)
                    End If

                    Exit Sub
                End If
            End If

            ' Everything reaching this point is logged and recorded in history, whether or not it
            ' ends up attached to a system below.
            Log(intelligence.Message)
            _historyCollection.Add(intelligence)

            ' A report that names both a system and enemies has those names validated through
            ' _nigs. False is passed as the second argument here.
            If Not String.IsNullOrWhiteSpace(intelligence.SystemName) AndAlso intelligence.Enemies.Count <> 0 Then
                _nigs.ValidateNames(intelligence, False)
            ElseIf Not String.IsNullOrWhiteSpace(intelligence.SystemName) AndAlso intelligence.Enemies.Count = 0 AndAlso
                    intelligence.Classification <> Enums.IntelClassifications.SystemClear AndAlso
                    intelligence.Classification <> Enums.IntelClassifications.SystemStatus Then
                Dim index As Integer
                ' A system-named report with ships but no enemy names: the ships are credited to
                ' the enemies already tracked for that system. SystemClear and SystemStatus
                ' reports are excluded from this step.
                If IntelCollectionContainsSystem(intelligence.SystemName, index) Then
                    'Remove the ships we know are in the system
                    _nigs.UpdateShipsInCurrentSession(
                        New ReceivedShipUpdateEventArgs(_intelCollection(index).EnemiesCollection.ToList, intelligence.Ships, intelligence.IntelTimeStamp))
                    _nigs.UpdateLastKnownShip(
                        New ReceivedShipUpdateEventArgs(_intelCollection(index).EnemiesCollection.ToList, intelligence.Ships, intelligence.IntelTimeStamp))
                End If
            End If

            'Add new (or existing) system to the collection.
            If String.IsNullOrWhiteSpace(intelligence.SystemName) Then
                'Let's check if we can add the intel as supplier intel for any of out active systems.
                For Each s In _intelCollection
                    ' Offers the system-less report to each system in turn. Only the first one
                    ' that accepts it within the supplier time frame takes it.
                    If s.AddIntelOnSupplier(intelligence, TimeSpan.FromSeconds(ApplicationConstants.IntelOnSupplierTimeFrame)) Then
                        If intelligence.UnValidatedHostileCount > 0 Then
                            ' Unvalidated hostiles in the report take on the accepting system.
                            ' Name validation gets True as its second argument only for
                            ' HostileCountUpdate reports.
                            intelligence.System = s.System
                            If intelligence.Enemies.Count > 0 Then
                                _nigs.ValidateNames(intelligence, intelligence.Classification = Enums.IntelClassifications.HostileCountUpdate)
                            End If
                        End If

                        Exit For
                    End If
                Next

                'Else check for status requests, and let the newly reported status answer those requests
                For Each s In _intelCollection
                    ' Any system-less report is also offered as an answer to pending status
                    ' requests. The first system that accepts it ends AddIntel.
                    If s.AddIntelStatusRequestAnswer(intelligence, TimeSpan.FromSeconds(ApplicationConstants.IntelAnswerOnStatusRequestTimeFrame)) Then Exit Sub
                Next
            Else
                Dim index As Integer
                ' A report for a known system is merged into its entry. Otherwise a new entry is
                ' built from a clone of the report's system and wired to the same handlers as the
                ' other creation paths.
                If IntelCollectionContainsSystem(intelligence.SystemName, index) Then
                    _intelCollection(index).AddAndEnableIntel(intelligence)
                Else
                    Dim sysi = New SystemIntel(intelligence.System.Clone, _userSettings.CurrentRadarRenderMode, _stpm)
                    AddHandler sysi.StateChanged, AddressOf SystemStateChanged
                    AddHandler sysi.ReceivedShipUpdate, AddressOf SystemReceivedShipUpdate
                    sysi.AddAndEnableIntel(intelligence)
                    _intelCollection.Add(sysi)
                End If

                'For each system that is currently hostile according to current information, let's set it as not-hostile if it contained characters we now know have been at another location.
                For Each si In _intelCollection
                    ' Any enemy named in this report cannot also be in another system. So every
                    ' other system that is hostile and lists one of these names is set not
                    ' hostile, with this report passed as the reason.
                    If si.SystemName <> intelligence.SystemName AndAlso si.IsHostile Then
                        For Each c In intelligence.Enemies
                            If si.ContainsEnemyName(c.Name) Then
                                si.SetNotHostile(intelligence)
                            End If
                        Next
                    End If
                Next
            End If
        End If
    End Sub

    'Event handler for the timer
    Private Sub _intelCheckTimer_Tick(sender As Object, e As EventArgs) Handles _intelCheckTimer.Tick
        Dim removedIntel As Integer = 0
        Dim systems As Integer = 0
        Dim notExpired As Integer = 0
        'Remove all intel from the system intel objects
        For Each s In _intelCollection
            Dim expired As New List(Of Intel)
            For Each i In s.History
                ' An expiration of 0 hours turns expiry off. Every item is then counted as not
                ' expired and nothing is removed.
                If _userSettings.NigsIntelExpiration = 0 Then
                    notExpired += 1
                Else
                    Try
                        ' A timestamp equal to the default DateTime counts as missing, and the
                        ' item is removed at once.
                        If i.IntelTimeStamp = Nothing Then
                            ExceptionlessClient.Default.CreateLog(_appName, "Removed history intel with IntelStamp missing!", Exceptionless.Logging.LogLevel.Debug).Submit()

                            expired.Add(i)
                            removedIntel += 1
                        Else
                            ' Subtracting (UtcNow - Now) turns the UTC stamp into local time. For
                            ' example, at UTC+2 that difference is -2 h, so 10:00 UTC becomes
                            ' 12:00 local.
                            Dim localIntelStamp = i.IntelTimeStamp - (DateTime.UtcNow - DateTime.Now)
                            ' The expiration setting is a number of hours. With 3 and a local time
                            ' of 15:00, the cutoff is 12:00, and only items stamped strictly
                            ' before it are removed.
                            Dim comparison = DateTime.Now - New TimeSpan(_userSettings.NigsIntelExpiration, 0, 0)

                            If localIntelStamp < comparison Then
                                expired.Add(i)
                                removedIntel += 1
                            Else
                                notExpired += 1
                            End If
                        End If
                    Catch ex As Exception
                        ExceptionlessClient.Default.CreateLog(_appName, $"Expiration exception: {ex.Message} - IntelTimeStamp '{i.IntelTimeStamp}' - UTC: '{DateTime.UtcNow}' - Now: '{DateTime.Now}' - IntelExpiration: '{_userSettings.NigsIntelExpiration}'.", Exceptionless.Logging.LogLevel.Debug).Submit()
                        notExpired += 1
                    End Try
                End If
            Next
            ' Expired items are gathered first and removed after the loop, so History is not
            ' changed while it is being enumerated. Only systems that lost at least one item are
            ' counted.
            If expired.Count > 0 Then
                systems += 1
                For Each i In expired
                    s.History.Remove(i)
                Next
            End If
        Next

        Log($"Intel collection history removal: {removedIntel} removed, {notExpired} not expired - from {systems} different systems - {_intelCollection.Count} items.")

        'Remove all intel from the historycollection
        removedIntel = 0
        notExpired = 0
        ' The same expiry rules are applied a second time, now to the global history collection,
        ' with the counters reset for a separate log line.
        Dim expired2 As New List(Of Intel)
        For Each i In _historyCollection
            If _userSettings.NigsIntelExpiration = 0 Then
                notExpired += 1
            Else
                Try
                    If i.IntelTimeStamp = Nothing Then
                        ExceptionlessClient.Default.CreateLog(_appName, "Removed intel history with IntelStamp missing!", Exceptionless.Logging.LogLevel.Debug).Submit()

                        expired2.Add(i)
                        removedIntel += 1
                    Else
                        Dim localIntelStamp = i.IntelTimeStamp - (DateTime.UtcNow - DateTime.Now)
                        Dim comparison = DateTime.Now - New TimeSpan(_userSettings.NigsIntelExpiration, 0, 0)

                        If localIntelStamp < comparison Then
                            expired2.Add(i)
                            removedIntel += 1
                        Else
                            notExpired += 1
                        End If
                    End If
                Catch ex As Exception
                    ExceptionlessClient.Default.CreateLog(_appName, $"Expiration exception2: {ex.Message} - IntelTimeStamp '{i.IntelTimeStamp}' - UTC: '{DateTime.UtcNow}' - Now: '{DateTime.Now}' - IntelExpiration: '{_userSettings.NigsIntelExpiration}'.", Exceptionless.Logging.LogLevel.Debug).Submit()
                    notExpired += 1
                End Try
            End If
        Next
        If expired2.Count > 0 Then
            For Each i In expired2
                _historyCollection.Remove(i)
            Next
        End If
        Log($"Intel history removal: {removedIntel} removed, {notExpired} not expired - {_historyCollection.Count} items.")
    End Sub

    'Event handler for receiving updated information on a SystemIntel object
    Private Sub SystemStateChanged(sender As Object, e As SystemStateChangedEventArgs)
        ' The False flags tell the radar and tactical map that this is a single system's state
        ' change, not a full rerender or a path change. The event is then passed on to
        ' StateChanged subscribers with the original sender.
        _renderer.TryUpdateRadar(sender, e, False)
        _tacticalMap.UpdateTacticalMapState(sender, e, False, False)

        RaiseEvent StateChanged(sender, e)
    End Sub

    'Event handler for updating the ships in the current session
    Private Sub SystemReceivedShipUpdate(sender As Object, e As ReceivedShipUpdateEventArgs)
        ' Ship updates raised by any SystemIntel go to both the current-session ship list and the
        ' last-known-ship record.
        _nigs.UpdateShipsInCurrentSession(e)
        _nigs.UpdateLastKnownShip(e)
    End Sub

    'System Intel UserSettings - Home System changed event
    Private Sub _userSettings_HomeSystemChanged(sender As Object, e As PropertyChangedExtEventArgs(Of IntelSolarSystem)) Handles _userSettings.HomeSystemChanged
        InitiateRerender()
    End Sub

    'System Intel UserSettings - RadarJumpRadius changed event
    Private Sub _userSettings_RadarJumpRadiusChanged(sender As Object, e As RadarJumpRadiusChangedEventArgs) Handles _userSettings.RadarJumpRadiusChanged
        ' Refreshes are queued on the UI dispatcher after the rerender, because the "Radar"
        ' filters of both views depend on which systems the newly generated radar covers.
        InitiateRerender()

        Application.Current.Dispatcher.BeginInvoke(
            New Action(
                Sub()
                    _historyView.Refresh()
                    _systemIntelView.Refresh()
                End Sub)
            )
    End Sub

    'System Intel UserSettings - RadarRepresentations changed event
    Private Sub _userSettings_RadarRepresentationChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Enums.RadarRepresentations)) Handles _userSettings.RadarRepresentationChanged
        InitiateRerender()
    End Sub

    'System Intel UserSettings - RadarRenderMode changed event
    Private Sub _userSettings_RadarRenderModeChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Enums.RadarRenderModes)) Handles _userSettings.RadarRenderModeChanged
        ' The new mode is pushed to every existing entry before rerendering. Entries created later
        ' get it from their constructor argument.
        For Each si In _intelCollection
            si.RenderMode = _userSettings.CurrentRadarRenderMode
        Next

        InitiateRerender()
    End Sub

    'System Intel UserSettings - Travel Mode changed event
    Private Sub _userSettings_TravelModeChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.TravelModeChanged
        ' Switching travel mode moves the radar origin between the local system and the home
        ' system, which changes radar coverage. That is why both views are refreshed afterwards.
        InitiateRerender()

        Application.Current.Dispatcher.BeginInvoke(
            New Action(
                Sub()
                    _historyView.Refresh()
                    _systemIntelView.Refresh()
                End Sub)
            )
    End Sub

    'System Intel UserSettings - ShowConnectedSystemLines changed event
    Private Sub _userSettings_ShowConnectedSystemLinesChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.ShowConnectedSystemLinesChanged
        ' The first opacity argument follows the connected-lines setting and the second follows
        ' the arc-lines setting. Arc lines show only when connected lines are also on: (1,1),
        ' (1,0), or (0,0) when the lines are off.
        If _userSettings.ShowConnectedSystemsLines Then
            If _userSettings.ShowConnectedSystemsArcLines Then
                _renderer.SetGateConnectionOpacity(1.0, 1.0)
            Else
                _renderer.SetGateConnectionOpacity(1.0, 0.0)
            End If
        Else
            _renderer.SetGateConnectionOpacity(0.0, 0.0)
        End If
    End Sub

    'System Intel UserSettings - RadarFixedNode changed event
    Private Sub _userSettings_RadarFixedNodeChanged(sender As Object, e As Object) Handles _userSettings.RadarFixedNodeChanged
        InitiateRerender()
    End Sub

    'Initiates a rerender based on the current travel mode.
    Private Sub InitiateRerender(Optional onPathVisualizing As Boolean = False)
        ' In travel mode the origin is the local system, and nothing happens until one is known.
        ' Otherwise the home system is looked up by name on every call.
        If _userSettings.TravelMode Then
            If CurrentLocalSystem IsNot Nothing Then RerenderIntel(CurrentLocalSystem, onPathVisualizing)
        Else
            Dim hs As Essence.Tables.Map.SolarSystem = Nothing
            If Not _myCore.Browser.TryFindSolarSystemByName(_userSettings.HomeSystem.Name, hs) Then
                Log($"Couldn't find: {_userSettings.HomeSystem.Name}")
            End If
            If hs IsNot Nothing Then RerenderIntel(hs, onPathVisualizing)
        End If
    End Sub

    'Returns the SystemIntel object associated with the specified system.
    Public Function GetSystemIntel(systemName As String, Optional createNewInstance As Boolean = True) As SystemIntel
        Dim index As Integer
        ' An existing entry is returned as it is. A new one is created and added only when
        ' createNewInstance is True and the name resolves to a solar system. Otherwise Nothing is
        ' returned.
        If IntelCollectionContainsSystem(systemName, index) Then
            Return _intelCollection(index)
        ElseIf createNewInstance Then
            Dim sol As Essence.Tables.Map.SolarSystem = Nothing
            If _myCore.Browser.TryFindSolarSystemByName(systemName, sol) Then
                If sol Is Nothing Then
                    Log($"Couldn't find a system with name '{systemName}'")
                    Return Nothing
                Else
                    ' Without a region, the entry is built from name and security status only. It
                    ' is still added and returned, so the region-name filter later sees whatever
                    ' RegionName that object defaults to.
                    If sol.Region Is Nothing Then
                        Log($"Couldn't find the region for a system with name '{systemName}'")

                        Dim newSys = New SystemIntel(New IntelSolarSystem() With {.Name = sol.Name, .SecurityStatus = sol.SecurityStatus}, _userSettings.CurrentRadarRenderMode, _stpm)
                        AddHandler newSys.StateChanged, AddressOf SystemStateChanged
                        AddHandler newSys.ReceivedShipUpdate, AddressOf SystemReceivedShipUpdate
                        _intelCollection.Add(newSys)
                        Return newSys
                    Else
                        Dim newSys = New SystemIntel(New IntelSolarSystem(sol.Name, sol.SecurityStatus, sol.Region.Name), _userSettings.CurrentRadarRenderMode, _stpm)
                        AddHandler newSys.StateChanged, AddressOf SystemStateChanged
                        AddHandler newSys.ReceivedShipUpdate, AddressOf SystemReceivedShipUpdate
                        _intelCollection.Add(newSys)
                        Return newSys
                    End If
                End If
            Else
                Log($"Couldn't find a system with name '{systemName}'")
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    'Event handler for the opening of the tooltips on the radar, to add the rendering information.
    Private Sub _renderer_ToolTipOpening(sender As Object, e As Controls.ToolTipEventArgs) Handles _renderer.ToolTipOpening
        Dim rss As RadarSimpleSystem = sender
        ' createNewInstance keeps its default of True, so opening a tooltip over a system that has
        ' no intel yet adds an empty entry for it to the collection.
        Dim sysI = GetSystemIntel(rss.Id)
        rss.SetToolTip(sysI)
    End Sub

    'Event handler for refreshing the system intel collection view
    Private Sub _userSettings_RefreshSystemIntelCollection(sender As Object, e As Object) Handles _userSettings.RefreshSystemIntelCollection
        If _systemIntelView IsNot Nothing Then
            _systemIntelView.Refresh()
        End If
    End Sub

    'Filters the sytem intel collection view
    Private Function FilterSystemIntel(item As Object) As Boolean
        Dim intel = DirectCast(item, SystemIntel)
        ' Unknown filter-type strings fall through the Select and hide every item.
        Select Case _userSettings.CurrentSystemIntelCollectionFilterType
            Case "None" 'None
                Return True
            Case "Character Name" 'Character Name
                If Not String.IsNullOrWhiteSpace(_userSettings.CurrentFilterStrCharacterName) AndAlso
                    intel.EnemiesCollection.FirstOrDefault(Function(x) x.Name.ToLowerInvariant.Contains(_userSettings.CurrentFilterStrCharacterName.ToLowerInvariant) AndAlso x.Valid) Is Nothing Then
                    Return False
                End If
                Return True
            Case "System Name" 'System Name
                If Not String.IsNullOrWhiteSpace(_userSettings.CurrentFilterStrSystemName) AndAlso
                    Not intel.SystemName.ToLowerInvariant.Contains(_userSettings.CurrentFilterStrSystemName.ToLowerInvariant) Then
                    Return False
                End If
                Return True
            Case "Region Name" 'Region Name
                ' Entries with no System are hidden by this filter even when the region filter
                ' string is blank.
                If intel.System Is Nothing OrElse
                    (Not String.IsNullOrWhiteSpace(_userSettings.CurrentFilterStrRegionName) AndAlso Not intel.System.RegionName.ToLowerInvariant.Contains(_userSettings.CurrentFilterStrRegionName.ToLowerInvariant)) Then
                    Return False
                End If
                Return True
            Case "Radar" 'Radar coverage
                Return _renderer.RadarContainsSystem(intel.SystemName)
            Case "Last Activity" 'LastActivity
                If String.IsNullOrWhiteSpace(_userSettings.CurrentFilterStrLastActivity) Then Return True
                Try
                    ' The filter text is a whole number of minutes. "30" keeps systems whose last
                    ' intel arrived within the past 30 minutes. Text CInt cannot convert is logged
                    ' and hides the item.
                    Dim time = New TimeSpan(0, CInt(_userSettings.CurrentFilterStrLastActivity), 0)
                    If DateTime.Now - intel.LastReceivedIntelTimeStamp <= time Then
                        Return True
                    Else
                        Return False
                    End If
                Catch ex As Exception
                    Log($"LastActivity value parse error: {ex.Message}")
                    Return False
                End Try
        End Select

        Return False
    End Function


    'Event handler for resetting the sort of the system intel collection view
    Private Sub _userSettings_ResetSortSystemIntelCollection(sender As Object, e As Object) Handles _userSettings.ResetSortSystemIntelCollection
        Using _systemIntelView.DeferRefresh()
            ' SortDescriptions is cleared first so a previous name sort does not remain alongside
            ' a newly chosen comparer. DeferRefresh applies the change with one refresh.
            _systemIntelView.SortDescriptions.Clear()
            If _userSettings.SortOnActivity Then
                _systemIntelView.CustomSort = New SystemIntelStatusComparer()
            ElseIf _userSettings.SortOnLastActivity Then
                _systemIntelView.CustomSort = New SystemIntelLastActivityComparer()
            Else
                _systemIntelView.CustomSort = Nothing
                _systemIntelView.SortDescriptions.Add(New ComponentModel.SortDescription("SystemName", System.ComponentModel.ListSortDirection.Ascending))
            End If
        End Using
    End Sub


    'Event handler for refreshing the history collection view
    Private Sub _userSettings_RefreshHistoryCollection(sender As Object, e As Object) Handles _userSettings.RefreshHistoryCollection
        If _historyView IsNot Nothing Then
            _historyView.Refresh()
        End If
    End Sub

    'Filters the history
    Private Function FilterHistory(item As Object) As Boolean
        Dim intel = DirectCast(item, Intel)
        ' Only "None", "Radar" and "Last Activity" are handled. Any other filter type hides every
        ' history item.
        Select Case _userSettings.CurrentHistoryCollectionFilterType
            Case "None" 'None
                Return True
            Case "Radar" 'Radar coverage
                Return _renderer.RadarContainsSystem(intel.SystemName)
            Case "Last Activity" 'LastActivity
                If String.IsNullOrWhiteSpace(_userSettings.CurrentHistoryFilterStrLastActivity) Then Return True
                Try
                    Dim time = New TimeSpan(0, CInt(_userSettings.CurrentHistoryFilterStrLastActivity), 0)
                    ' Measured against the report's TimeStamp, not IntelTimeStamp, with the same
                    ' minutes-based parsing as the system filter.
                    If DateTime.Now - intel.TimeStamp <= time Then
                        Return True
                    Else
                        Return False
                    End If
                Catch ex As Exception
                    Log($"LastActivity value parse error: {ex.Message}")
                    Return False
                End Try
        End Select

        Return False
    End Function

    'Logs the message using the logger
    Private Sub Log(msg As String)
        ' Blank messages and a missing logger are ignored silently, so callers never need a null
        ' check.
        If _logger IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(msg) Then _logger.Log(msg, 15, 3)
    End Sub

    'Rerenders the radar and the intel states around the specified origin system
    Public Async Sub RerenderIntel(Optional originSystem As Essence.Tables.Map.SolarSystem = Nothing, Optional onPathVisualizing As Boolean = False)
        ' Without an explicit origin the previous radar origin is reused. If neither exists,
        ' nothing is rendered.
        If originSystem Is Nothing AndAlso _currentSystem Is Nothing Then Exit Sub
        If originSystem Is Nothing Then originSystem = _currentSystem

        _renderer.GenerateRadar(originSystem, _userSettings.RadarJumpRadius)
        ' Generation runs on the calling thread, while rendering is queued on the UI dispatcher
        ' and awaited before states are re-pushed. The states are therefore applied to the newly
        ' rendered radar.
        Await Application.Current.Dispatcher.BeginInvoke(Sub() _renderer.RenderRadar())

        RerenderStates(onPathVisualizing)

        Dim oldSystem = _currentSystem
        ' Raises a CurrentSystem change notification only when the origin is a different instance.
        CurrentSystem = originSystem

        If Not IntelCollectionContainsSystem(originSystem.Name) Then
            Dim originIntelSystem As IntelSolarSystem = Nothing
            ' The origin gets a SystemIntel entry only if it appears among the user's configured
            ' systems. The loop does not stop early, so the last matching entry is the one cloned.
            For Each iss In _userSettings.Systems
                If iss.Name = originSystem.Name Then
                    originIntelSystem = iss.Clone
                End If
            Next
            If originIntelSystem IsNot Nothing Then
                Dim sysi = New SystemIntel(originIntelSystem, _userSettings.CurrentRadarRenderMode, _stpm)
                AddHandler sysi.StateChanged, AddressOf SystemStateChanged
                AddHandler sysi.ReceivedShipUpdate, AddressOf SystemReceivedShipUpdate
                _intelCollection.Add(sysi)
            End If
        End If

        ' Carries the previous origin, which may be Nothing on the first render, together with the
        ' new one.
        RaiseEvent OriginSystemChanged(Me, New PropertyChangedExtEventArgs(Of Essence.Tables.Map.SolarSystem)(oldSystem, _currentSystem, "RerenderIntel"))

        ' Both views are refreshed on the UI dispatcher after the rerender, because their radar
        ' and activity filters depend on the new coverage. The null checks cover calls made before
        ' Initialize has built the views.
        Await Application.Current.Dispatcher.BeginInvoke(
            Sub()
                If _historyView IsNot Nothing Then _historyView.Refresh()
                If _systemIntelView IsNot Nothing Then _systemIntelView.Refresh()
            End Sub)
    End Sub

    'System Intel UserSettings - RadarOnRadarSettings changed event
    Private Async Sub _userSettings_RadarOnRadarSettingsChanged(sender As Object, e As Object) Handles _userSettings.RadarOnRadarSettingsChanged
        ' Task.Delay yields for 25 ms before rerendering. When started on the UI thread, execution
        ' resumes there.
        Await Task.Delay(25)
        InitiateRerender()
    End Sub

End Class
End Namespace
