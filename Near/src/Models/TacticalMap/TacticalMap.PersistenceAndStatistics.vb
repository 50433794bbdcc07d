' Loads and saves a tactical map and its cached structure lists, keeps the structures and
' statistics shown on the map's systems current, and tracks where characters are. Load rebuilds
' workspace items from an XML file in two passes, attaches statistics, then pushes structures and
' statistics to the systems and starts the gate camp check. Several methods poll shared state on
' the calling thread in 250 ms steps, up to 30 times (about 7.5 seconds): the cache manager
' appearing, a previous structure update clearing _updateStructuresOnMap, or _loadingMap turning
' False. _loadingMap stays True while Load runs, and the statistic and structure methods either
' return early or wait while it is set.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports Essence.Core
Imports Essence.Tables.Map
Imports Near.Core
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.IntelEntities
Imports Near.Services.Core.Models.ESI.Universe
Imports Near.Util
Imports Talmedor.Collections
Imports Talmedor.Controls
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers
Imports Talmedor.Util

Namespace Models.TacticalMap
    Partial Public Class TacticalMap
        Inherits NotifyPropertyChangedExtObject



        ''' <summary>
        ''' Returns the cached public structure list, or Nothing if no cache entry exists, the cache
        ''' manager never appears, or TryLoad fails. Failures are only logged, so callers must
        ''' handle Nothing.
        ''' </summary>
        Private Function LoadPublicStructures() As StructureInfosList
            Dim localPublicStructures As StructureInfosList = Nothing

            ' The existence check comes first, so when there is nothing cached the method returns
            ' at once without waiting for the cache manager.
            If _nearManager.KnownCfis("PublicStructures").Exists Then
                If _nearManager.CacheManager Is Nothing Then
                    Dim count As Integer = 0
                    ' Blocks the calling thread for up to 30 × 250 ms = 7.5 s while the cache
                    ' manager is still Nothing.
                    Do
                        Thread.Sleep(250)
                        count += 1
                    Loop Until (_nearManager.CacheManager IsNot Nothing OrElse count = 30)
                    If _nearManager.CacheManager Is Nothing Then
                        Log("Could not load Public Structures from file as the cache store is not loaded yet.")
                        Return localPublicStructures
                    End If
                End If
                ' TryLoad fills localPrivate/Public variable by reference. On failure the variable
                ' may still be Nothing, and that is what gets returned.
                If Not _nearManager.CacheManager.TryLoad(_nearManager.KnownCfis("PublicStructures").Identifier, localPublicStructures) Then
                    Log("Failed to load Public Structures!")
                End If
            End If

            Return localPublicStructures
        End Function

        ''' <summary>
        ''' Writes a snapshot of _publicStructures to the cache under the "PublicStructures"
        ''' identifier. It uses the same 7.5 s wait for the cache manager, and it logs failures
        ''' instead of throwing.
        ''' </summary>
        Private Sub SavePublicStructures()
            If _nearManager.CacheManager Is Nothing Then
                Dim count As Integer = 0
                Do
                    Thread.Sleep(250)
                    count += 1
                Loop Until (_nearManager.CacheManager IsNot Nothing OrElse count = 30)
                If _nearManager.CacheManager Is Nothing Then
                    Log("Could not save Public Structures to file as the cache store is not loaded yet.")
                    Return
                End If
            End If
            ' ToList copies the current entries into a new list, so the saved StructureInfosList
            ' is a separate list from the live collection.
            If Not _nearManager.CacheManager.TrySave(_nearManager.KnownCfis("PublicStructures").Identifier, New StructureInfosList With {
                                                     .StructureInfos = _publicStructures.ToList()}) Then
                Log("Failed to save Public Structures!")
            End If
        End Sub

        ''' <summary>
        ''' Mirrors LoadPublicStructures for the "PrivateStructures" cache entry, with the same
        ''' wait, the same Nothing-on-failure result and the same logging.
        ''' </summary>
        Private Function LoadPrivateStructures() As StructureInfosList
            Dim localPrivateStructures As StructureInfosList = Nothing

            If _nearManager.KnownCfis("PrivateStructures").Exists Then
                If _nearManager.CacheManager Is Nothing Then
                    Dim count As Integer = 0
                    Do
                        Thread.Sleep(250)
                        count += 1
                    Loop Until (_nearManager.CacheManager IsNot Nothing OrElse count = 30)
                    If _nearManager.CacheManager Is Nothing Then
                        Log("Could not load Private Structures from file as the cache store is not loaded yet.")
                        Return localPrivateStructures
                    End If
                End If
                If Not _nearManager.CacheManager.TryLoad(_nearManager.KnownCfis("PrivateStructures").Identifier, localPrivateStructures) Then
                    Log("Failed to load Private Structures!")
                End If
            End If

            Return localPrivateStructures
        End Function

        ''' <summary>
        ''' Mirrors SavePublicStructures, but snapshots _privateStructures under the
        ''' "PrivateStructures" identifier.
        ''' </summary>
        Private Sub SavePrivateStructures()
            If _nearManager.CacheManager Is Nothing Then
                Dim count As Integer = 0
                Do
                    Thread.Sleep(250)
                    count += 1
                Loop Until (_nearManager.CacheManager IsNot Nothing OrElse count = 30)
                If _nearManager.CacheManager Is Nothing Then
                    Log("Could not save Private Structures to file as the cache store is not loaded yet.")
                    Return
                End If
            End If
            If Not _nearManager.CacheManager.TrySave(_nearManager.KnownCfis("PrivateStructures").Identifier, New StructureInfosList With {
                                                     .StructureInfos = _privateStructures.ToList()}) Then
                Log("Failed to save Private Structures!")
            End If
        End Sub

        ''' <summary>
        ''' Runs once per start: it stops itself immediately, then hides the structure progress
        ''' message and bar and zeroes their current and maximum values.
        ''' </summary>
        Private Sub _resetStructuresUserInterfaceTimer_Tick(sender As Object, e As EventArgs) Handles _resetStructuresUserInterfaceTimer.Tick
            _resetStructuresUserInterfaceTimer.Stop()
            StructuresProgressMessage = String.Empty
            StructuresProgressVisibility = Visibility.Collapsed
            PsCurrentValue = 0
            PsMaxValue = 0
        End Sub

        ''' <summary>
        ''' Cancels any running structure update before starting a new one, so that only one
        ''' CancellationTokenSource is held in _updateStructuresOnMap. The remove flag is passed
        ''' through and selects clearing instead of updating.
        ''' </summary>
        Private Sub StartUpdateTacticalMapStructures(Optional remove As Boolean = False)
            If _updateStructuresOnMap IsNot Nothing Then
                _updateStructuresOnMap.Cancel(False)
                ' UpdateTacticalMapStructures sets _updateStructuresOnMap to Nothing when it
                ' finishes. This loop waits up to 7.5 s for that, and if it never happens it gives
                ' up without starting a new update.
                If _updateStructuresOnMap IsNot Nothing Then
                    Dim count As Integer = 0
                    Do
                        Thread.Sleep(250)
                        count += 1
                    Loop Until (_updateStructuresOnMap Is Nothing OrElse count = 30)
                    If _updateStructuresOnMap IsNot Nothing Then
                        Log("Could not update map with structures as the update operation does not cancel.")
                        Return
                    End If
                End If
            End If
            ' The new source is stored before the call, so a later
            ' StartUpdateTacticalMapStructures can cancel this run through the field.
            _updateStructuresOnMap = New CancellationTokenSource
            UpdateTacticalMapStructures(_updateStructuresOnMap.Token, remove)
        End Sub
        ''' <summary>
        ''' Visits every TacticalSystem on the map and either hands it the current public and
        ''' private structure collections or removes its structures. It stops early on cancellation
        ''' or when a map load begins, and it always clears _updateStructuresOnMap at the end, which
        ''' releases the wait in StartUpdateTacticalMapStructures.
        ''' </summary>
        Public Sub UpdateTacticalMapStructures(Optional ct As CancellationToken = Nothing, Optional remove As Boolean = False)
            ' If a load is in progress, it waits up to 7.5 s for it to finish. On timeout it
            ' clears the field before returning, so later starts are not blocked.
            If _loadingMap Then
                Dim count As Integer = 0
                Do
                    Thread.Sleep(250)
                    count += 1
                Loop Until (Not _loadingMap OrElse count = 30)
                If _loadingMap Then
                    Log("Could not update map as it's still loading.")
                    _updateStructuresOnMap = Nothing
                    Return
                End If
            End If
            Try

                For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                    ' Cancellation and _loadingMap are checked both before and after each item, so
                    ' at most one system is processed after a stop is requested.
                    If ct.IsCancellationRequested OrElse _loadingMap Then
                        Exit For
                    End If
                    Dim item As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                    If item IsNot Nothing Then
                        If Not remove Then
                            item.UpdateStructures(_publicStructures, _privateStructures)
                        Else
                            item.RemoveStructures()
                        End If
                    End If
                    If ct.IsCancellationRequested OrElse _loadingMap Then
                        Exit For
                    End If
                Next
            Catch ex As Exception
                Log($"Update tactical map: {ex.Message}")
            End Try
            _updateStructuresOnMap = Nothing
        End Sub

        ''' <summary>
        ''' Filter predicate for SystemsView. Nothing matches until at least two non-blank
        ''' characters are typed. After that it matches a case-insensitive substring: the filter
        ''' "ab" accepts the name "XABy" but not "XAy".
        ''' </summary>
        Public Function SystemsFilter(item As IntelSolarSystem) As Boolean
            If String.IsNullOrWhiteSpace(_currentSystemFilter) OrElse _currentSystemFilter.Length < 2 Then
                Return False
            Else
                Return item.Name.ToLowerInvariant().Contains(_currentSystemFilter.ToLowerInvariant())
            End If


        End Function

        ''' <summary>
        ''' Copies fresh statistics onto the map's systems. When no list is passed, it asks
        ''' NigSystem for one. A Nothing or empty list leaves the map unchanged and skips the
        ''' display refresh.
        ''' </summary>
        Public Sub UpdateSystemStatistics(Optional systemStatistics As List(Of TacticalSystemStatisticsFull) = Nothing)
            If _loadingMap Then
                Return
            End If
            If systemStatistics Is Nothing Then
                systemStatistics = _nearManager.NigSystem.GetStatistics()
            End If
            If systemStatistics Is Nothing OrElse systemStatistics.Count = 0 Then
                Return
            End If
            For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                Dim item As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                ' Only systems that CreateSystemStatisticsForMap gave a statistics object take
                ' part. Their SystemId is the key used to pick a matching entry from the new list.
                If item IsNot Nothing AndAlso item.SystemStatistics IsNot Nothing Then
                    Dim stats As TacticalSystemStatisticsFull = systemStatistics.FirstOrDefault(Function(a) a.SystemId = item.SystemStatistics.SystemId)

                    ' Systems with no matching entry keep their previous statistics object, not an
                    ' empty one.
                    If stats IsNot Nothing Then
                        item.SystemStatistics = stats
                    End If
                End If
            Next
            ' The refresh runs once after all replacements, rather than once per system.
            UpdateShownStatistic()
        End Sub

        ''' <summary>
        ''' Triggers an update for statistics shown in the Map
        ''' </summary>
        Private Sub UpdateShownStatistic()
            ' Each system re-renders using the statistic type currently chosen in user settings
            ' and the configured retention. Systems without statistics are skipped.
            For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                Dim item As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                If item IsNot Nothing AndAlso item.SystemStatistics IsNot Nothing Then
                    item.UpdateStatistics(_userSettings.CurrentTsStatisticType, _userSettings.StatisticsRetention)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Drops kill and jump entries older than 24 hours, measured against local DateTime.Now,
        ''' from every system's statistics, then refreshes the display.
        ''' </summary>
        Public Sub CleanSystemStatistics()
            If _loadingMap Then
                Return
            End If

            For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                Dim item As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                If item IsNot Nothing AndAlso item.SystemStatistics IsNot Nothing Then
                    ' Old entries are collected first and removed in a second loop, because
                    ' removing items from Kills while iterating over it with For Each would throw.
                    Dim list As New List(Of TacticalSystemStatisticsKills)
                    For Each kills As TacticalSystemStatisticsKills In item.SystemStatistics.Kills
                        ' CompareTo < 0 means strictly older than the cutoff. At 12:00 now, an
                        ' entry from 11:59 the previous day is removed and one from 12:01 is kept.
                        If kills.DataTime.CompareTo(DateTime.Now.Subtract(TimeSpan.FromHours(24))) < 0 Then
                            list.Add(kills)
                        End If
                    Next
                    For Each kills As TacticalSystemStatisticsKills In list
                        item.SystemStatistics.Kills.Remove(kills)
                    Next

                    ' Jumps get the same two-pass removal and the same 24 hour cutoff as kills.
                    Dim list2 As New List(Of TacticalSystemStatisticsJumps)
                    For Each jump As TacticalSystemStatisticsJumps In item.SystemStatistics.Jumps
                        If jump.DataTime.CompareTo(DateTime.Now.Subtract(TimeSpan.FromHours(24))) < 0 Then
                            list2.Add(jump)
                        End If
                    Next
                    For Each jump As TacticalSystemStatisticsJumps In list2
                        item.SystemStatistics.Jumps.Remove(jump)
                    Next
                End If
            Next
            UpdateShownStatistic()
        End Sub

        ''' <summary>
        ''' Empties the kill and jump lists of every system that has statistics. The statistics
        ''' objects themselves stay attached, so later UpdateSystemStatistics calls still find them
        ''' by SystemId.
        ''' </summary>
        Public Sub ClearSystemStatistics()
            If _loadingMap Then
                Return
            End If
            For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                Dim item As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                If item IsNot Nothing AndAlso item.SystemStatistics IsNot Nothing Then
                    item.SystemStatistics.Jumps.Clear()
                    item.SystemStatistics.Kills.Clear()
                End If
            Next
            UpdateShownStatistic()
        End Sub

        ''' <summary>
        ''' Re-renders every system when the user picks another statistic type. The change is
        ''' ignored during a load, because Load refreshes statistics itself once it completes.
        ''' </summary>
        Private Sub _userSettings_TacticalMapStatisticsChanged(sender As Object, e As Talmedor.Util.EventArguments.PropertyChangedExtEventArgs(Of Near.Models.Enums.TacticalSystemStatisticTypes)) Handles _userSettings.TacticalMapStatisticsChanged
            If _loadingMap Then
                Return
            End If
            UpdateShownStatistic()
        End Sub

        ''' <summary>
        ''' Creates SystemStatistics for current Systems on Map;
        ''' Loop through Systems and SolarSystems and Connect
        ''' </summary>
        Private Sub CreateSystemStatisticsForMap()
            ' Map systems are grouped by ItemName, because the same solar system can be placed on
            ' the map more than once and each placement needs its own statistics object.
            Dim currentSystems As New Dictionary(Of String, List(Of TacticalSystem))
            For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                Dim item As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                If item IsNot Nothing Then
                    If currentSystems.ContainsKey(item.ItemName) Then
                        currentSystems(item.ItemName).Add(item)
                    Else
                        currentSystems.Add(item.ItemName, New List(Of TacticalSystem) From {item})
                    End If
                End If
            Next
            ' Each solar system known to _myCore is matched by Name. Every placement of a matching
            ' name gets a fresh TacticalSystemStatisticsFull keyed by that system's ItemId.
            For Each item As SolarSystem In _myCore.SolarSystems
                If currentSystems.ContainsKey(item.Name) Then
                    For Each tacticalSolarSystem As TacticalSystem In currentSystems(item.Name)
                        tacticalSolarSystem.SystemStatistics = New TacticalSystemStatisticsFull(item.ItemId)
                    Next
                    ' Matched names are removed so that the loop can stop as soon as every map
                    ' system has been resolved. Names that never match keep whatever
                    ' SystemStatistics they had.
                    currentSystems.Remove(item.Name)
                End If
                If currentSystems.Count = 0 Then
                    Exit Sub
                End If
            Next
        End Sub

        ''' <summary>
        ''' True as soon as any system on the map holds at least one jump or kill entry. It returns
        ''' False for an empty map or one whose statistics are all empty.
        ''' </summary>
        Private Function AreMapStatisticsLoaded() As Boolean
            For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                Dim item As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                If item IsNot Nothing AndAlso item.SystemStatistics IsNot Nothing Then
                    If item.SystemStatistics.Jumps.Count > 0 OrElse item.SystemStatistics.Kills.Count > 0 Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Function

        Private Sub _userSettings_InitializationComplete(sender As Object, e As EventArgs) Handles _userSettings.InitializationComplete
            ' Two separate views are built over the same _userSettings.Systems collection, so the
            ' system list and the find list can each filter independently while both sort by Name.
            _systemsView = New ListCollectionView(_userSettings.Systems)
            _systemsView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            _systemsView.Filter = Function(a) SystemsFilter(a)
            ' The change notification tells bindings that SystemsView now refers to a new view
            ' instance.
            OnPropertyChanged("SystemsView")
            _systemsToFindView = New ListCollectionView(_userSettings.Systems)
            _systemsToFindView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            _systemsToFindView.Filter = Function(a) SystemToFindFilter(a)
            OnPropertyChanged("SystemsToFindView")

        End Sub
        ''' <summary>
        ''' Replaces the current map with the items read from the XML file at fullPath. It returns
        ''' False if reading fails or no workspace is attached, and in both cases _loadingMap is
        ''' reset first.
        ''' </summary>
        Public Function Load(fullPath As String) As Boolean


            ' _loadingMap is set before Clear, so the statistic handlers ignore events and running
            ' structure updates stop while items are torn down and rebuilt.
            _loadingMap = True
            Clear()
            _animationDictionary.Clear()

            Dim items As List(Of TacticalMapItemDataBase)
            Try
                items = XmlSerialization.ReadFromXmlFile(Of List(Of TacticalMapItemDataBase))(fullPath)
            Catch ex As Exception
                _loadingMap = False
                Return False
            End Try

            ' The largest X and Y over all items set the size the workspace must grow to. For
            ' example, items at (100, 900) and (700, 50) expand it to fit 700 × 900.
            Dim maxX As Double = 0
            Dim maxY As Double = 0
            For Each item As TacticalMapItemDataBase In items
                If item.X > maxX Then
                    maxX = item.X
                End If
                If item.Y > maxY Then
                    maxY = item.Y
                End If
            Next

            If _ws Is Nothing Then
                Log("WorkSpace element not loaded yet!")
                _loadingMap = False
                Return False
            End If

            ' Undo recording is turned off while items are recreated, and turned back on after the
            ' connections and expansion matrix are restored.
            _ws.DisableUndo()

            _ws.ExpandToFit(maxX, maxY)

            If items IsNot Nothing Then
                ' First pass: each saved data record is turned into its matching workspace item by
                ' its exact runtime type. Records of any other type are skipped.
                For Each item As TacticalMapItemDataBase In items
                    Select Case item.GetType
                        Case GetType(TacticalSystemData)
                            Dim tsd As TacticalSystemData = DirectCast(item, TacticalSystemData)
                            ' The system's position is stored on the item record, so it is copied
                            ' into the settings object that the TacticalSystem constructor
                            ' receives.
                            tsd.Settings.X = item.X
                            tsd.Settings.Y = item.Y
                            _tacticalMapItems.Add(New TacticalSystem(item.Id, item.ItemName, tsd.Settings))
                        Case GetType(TacticalGateData)
                            Dim gateData As TacticalGateData = DirectCast(item, TacticalGateData)
                            _tacticalMapItems.Add(New TacticalGate(item.Id, item.ItemName, New Point(item.X, item.Y), New Point(gateData.X2, gateData.Y2), gateData.LineThickness))
                        Case GetType(TacticalJumpBridgeData)
                            Dim jumpBridgeData As TacticalJumpBridgeData = DirectCast(item, TacticalJumpBridgeData)
                            _tacticalMapItems.Add(New TacticalJumpBridge(item.Id, item.ItemName, New Point(item.X, item.Y), New Point(jumpBridgeData.X2, jumpBridgeData.Y2), jumpBridgeData.LineThickness))
                        Case GetType(TacticalRouteData)
                            Dim routeData As TacticalRouteData = DirectCast(item, TacticalRouteData)
                            ' A route saved without a pattern gets the {4, 4} default.
                            If routeData.DashArray Is Nothing Then routeData.DashArray = New DoubleCollection() From {4, 4}
                            _tacticalMapItems.Add(New TacticalRoute(item.Id, item.ItemName, New Point(item.X, item.Y), New Point(routeData.X2, routeData.Y2), routeData.LineThickness, routeData.DashArray))
                    End Select
                Next
            End If

            ' Second pass: connections are made only after every item exists, because a connection
            ' can point to an item that appears later in the file. Connections whose target id is
            ' not found are skipped.
            If items IsNot Nothing Then
                For Each item As TacticalMapItemDataBase In items
                    Dim res As WorkSpaceItem = FindTacticalMapItem(item.Id)
                    For Each tacticalConnection As TacticalConnection In item.Connections
                        Dim target As WorkSpaceItem = FindTacticalMapItem(tacticalConnection.ConnectedItemId)
                        If target IsNot Nothing Then
                            res.Connect(target, tacticalConnection.ConnectionPoint)
                        End If
                    Next
                Next
            End If

            _ws.UpdateExpansionMatrixAfterLoad(_tacticalMapItems.ToList())
            _ws.EnableUndo()

            ' Statistics objects are attached before _loadingMap is cleared, so the
            ' UpdateSystemStatistics call below can match them by SystemId.
            CreateSystemStatisticsForMap()

            ' _loadingMap must be False before the structure update starts; otherwise
            ' UpdateTacticalMapStructures would wait the full 7.5 s and then give up.
            _loadingMap = False

            StartUpdateTacticalMapStructures()
            UpdateSystemStatistics()
            StartGateCampCheckInternal()
            Return True
        End Function

        ''' <summary>
        ''' Serializes the list built by CreateSaveList to fullPath. Any exception from writing
        ''' reaches the caller, unlike Load, which catches read errors.
        ''' </summary>
        Public Sub Save(fullPath As String)
            XmlSerialization.WriteToXmlFile(fullPath, CreateSaveList(), False)
        End Sub

        ''' <summary>
        ''' Detaches the event handlers from every item before removing it. If no workspace is bound
        ''' to the items, the collection is emptied directly; otherwise the workspace performs the
        ''' clearing.
        ''' </summary>
        Public Sub Clear()

            For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                RemoveEventHandlers(workSpaceItem)
            Next
            If _ws Is Nothing OrElse _ws.ItemsSource Is Nothing Then
                _tacticalMapItems.Clear()
            Else
                _ws.ClearWorkSpace()
            End If

        End Sub

        ''' <summary>
        ''' Returns the first stored position flagged as active listener, or Nothing if there is
        ''' none.
        ''' </summary>
        Public Function GetActiveListenerPosition() As CharacterPosition
            For Each position As CharacterPosition In _characterPositions
                If position.IsActiveListener Then
                    Return position
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Resolves the active listener's system name to a SolarSystem through the browser. It uses
        ''' the passed position if one is given, and returns Nothing when there is no listener or
        ''' the name is unknown.
        ''' </summary>
        Public Function GetActiveListenerSolarSystem(Optional cp As CharacterPosition = Nothing) As SolarSystem
            If cp Is Nothing Then
                cp = GetActiveListenerPosition()
            End If

            If cp Is Nothing Then
                Return Nothing
            End If

            Dim resSystem As SolarSystem = Nothing
            If _myCore.Browser.TryFindSolarSystemByName(cp.SystemName, resSystem) Then
                Return resSystem
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' True only if some TacticalSystem on this map has an ItemName exactly equal to the
        ''' listener's SystemName. It is False when there is no active listener.
        ''' </summary>
        Public Function IsActiveListenerOnCurrentTacticalMap(Optional cp As CharacterPosition = Nothing) As Boolean
            If cp Is Nothing Then
                cp = GetActiveListenerPosition()
            End If

            If cp Is Nothing Then
                Return False
            End If

            Return _tacticalMapItems.Any(Function(a) TypeOf a Is TacticalSystem AndAlso DirectCast(a, TacticalSystem).ItemName = cp.SystemName)
        End Function

        ''' <summary>
        ''' Merges an incoming character position into _characterPositions and then redraws the
        ''' affected markers. It enforces that only the incoming character stays flagged as active
        ''' listener.
        ''' </summary>
        Public Sub UpdateCharacterPosition(cp As CharacterPosition)
            Dim oldCP As CharacterPosition = Nothing
            For Each ccp As CharacterPosition In _characterPositions
                If ccp.CharacterName = cp.CharacterName Then
                    ' The old state is cloned because the stored entry is changed in place below.
                    ' oldCP stays Nothing for a character seen for the first time.
                    oldCP = ccp.Clone()
                    Exit For
                End If
            Next

            Dim oldActiveCP As CharacterPosition = Nothing
            Dim newActiveCP As CharacterPosition = Nothing
            ' Other characters lose the active flag. The clone keeps their previous state, and the
            ' reference is taken as their new state for the second map update.
            If cp.IsActiveListener Then
                For Each ccp As CharacterPosition In _characterPositions
                    If ccp.IsActiveListener AndAlso ccp.CharacterName <> cp.CharacterName Then
                        oldActiveCP = ccp.Clone()
                        ccp.IsActiveListener = False
                        newActiveCP = ccp
                    End If
                Next

                Dim system As SolarSystem = Nothing
                If _myCore.Browser.TryFindSolarSystemByName(cp.SystemName, system) Then
                    ' Becoming the active listener also asks for the region map of the character's
                    ' current system to be opened. Nothing happens if the system name cannot be
                    ' resolved.
                    RaiseEvent OpenRegionMapByRegionName(system.Region.Name, Nothing)
                End If
            End If

            Dim isKnownCharacter As Boolean = False
            For Each ccp As CharacterPosition In _characterPositions
                If ccp.CharacterName = cp.CharacterName Then
                    ccp.IsActiveListener = cp.IsActiveListener
                    ccp.SystemName = cp.SystemName
                    isKnownCharacter = True
                    Exit For
                End If
            Next
            If Not isKnownCharacter Then
                ' A clone is stored, so later changes to the caller's object do not alter the
                ' list.
                _characterPositions.Add(cp.Clone())
            End If

            ' The moved character is redrawn from its old state to its new state. A demoted
            ' listener, if there was one, is then redrawn separately.
            UpdateCharacterPositionOnTacticalMap(oldCP, cp)
            If oldActiveCP IsNot Nothing Then
                UpdateCharacterPositionOnTacticalMap(oldActiveCP, newActiveCP)
            End If
        End Sub

    End Class

End Namespace
