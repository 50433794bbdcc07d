' Keeps the tactical map's system items in step with character positions and system intel states,
' and scrolls the workspace to follow the active listener or systems whose state changed.
' Character moves go through UpdateCharacterPositionOnTacticalMap, which moves a character between
' TacticalSystem items matched by ItemName and, for the active listener, calls
' TryFollowActiveListener. State changes go through UpdateTacticalMapState into
' UpdateTacticalSystemState, which stops and starts storyboards kept per item and state in
' _animationDictionary, may scroll toward the item, and arms a timer that later runs
' ReturnAfterFollow. All scroll helpers work in content coordinates taken from the workspace
' offset minus its content margin. The remaining members filter gate kills and kill mails against
' user settings and save or load stargate information through the cache manager.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Near.Core
Imports Near.Core.Entities
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Util.Filters
Imports Near.Models.TacticalMap.GateCamp
Imports Talmedor.Collections
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers
Imports Talmedor.Util
Imports Talmedor.Util.EventArguments
Imports EventStopWatch = Talmedor.Util.Performance.EventStopWatch

Namespace Models.TacticalMap
    Partial Public Class TacticalMap
        Inherits NotifyPropertyChangedExtObject

#Region "private vars"

#End Region

#Region "private functions"

        ''' <summary>
        ''' Items are matched by ItemName against every TacticalSystem in _tacticalMapItems, so
        ''' several items with the same name all receive the change. newCp must not be Nothing,
        ''' while oldCp being Nothing means the character had no earlier position. Each branch scans
        ''' the whole item list, so the cost grows with the number of map items.
        ''' </summary>
        Private Sub UpdateCharacterPositionOnTacticalMap(oldCp As CharacterPosition, newCp As CharacterPosition)
            ' For a move between systems, the old position is removed from the old system's items
            ' before the new position is added to the new system's items.
            If oldCp IsNot Nothing AndAlso oldCp.SystemName <> newCp.SystemName Then

                'remove from old system
                For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                    Dim tacticalSystem As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                    If tacticalSystem IsNot Nothing AndAlso tacticalSystem.ItemName = oldCp.SystemName Then
                        tacticalSystem.RemoveCharacter(oldCp)
                    End If
                Next

                'add to new system
                For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                    Dim tacticalSystem As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                    If tacticalSystem IsNot Nothing AndAlso tacticalSystem.ItemName = newCp.SystemName Then
                        tacticalSystem.AddCharacter(newCp)
                    End If
                Next
            ElseIf oldCp Is Nothing Then
                ' For a first sighting there is nothing to remove, so the character is only added
                ' to the items named after its current system.
                For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                    Dim tacticalSystem As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                    If tacticalSystem IsNot Nothing AndAlso tacticalSystem.ItemName = newCp.SystemName Then
                        tacticalSystem.AddCharacter(newCp)
                    End If
                Next
            ElseIf oldCp.SystemName = newCp.SystemName
                'Update the character system intel
                For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                    ' No removal happens on this path, so AddCharacter receives a character that
                    ' the system item may already hold.
                    Dim tacticalSystem As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                    If tacticalSystem IsNot Nothing AndAlso tacticalSystem.ItemName = newCp.SystemName Then
                        tacticalSystem.AddCharacter(newCp)
                    End If
                Next
            End If

            ' Following runs after the items are updated, and it runs for every update of the
            ' active listener, including same-system updates. FollowActiveListener still applies
            ' the user's settings.
            If newCp.IsActiveListener Then TryFollowActiveListener()
        End Sub

        ''' <summary>
        ''' Adds every recorded position whose SystemName equals the item's name, so a character
        ''' with several entries for this system is passed to AddCharacter once per entry.
        ''' </summary>
        Private Sub UpdateTacticalSystemCharacters(ts As TacticalSystem)
            For Each ch As CharacterPosition In _characterPositions
                If ch.SystemName = ts.ItemName Then
                    ts.AddCharacter(ch)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Removes every recorded position for the given character name, then clears that name from
        ''' the map items of each system those positions were in.
        ''' </summary>
        Sub RemoveCharacterLocations(name As String)
            Dim systemNames As New List(Of String)
            ' Walks backwards so RemoveAt does not shift entries that have not been visited yet.
            ' For example, with matches at indexes 2 and 5, removing 5 first leaves index 2 in
            ' place.
            For index As Integer = _characterPositions.Count - 1 To 0 Step -1
                If _characterPositions(index).CharacterName = name Then
                    systemNames.Add(_characterPositions(index).SystemName)
                    _characterPositions.RemoveAt(index)
                End If
            Next

            ' systemNames can contain the same system twice if the character had several positions
            ' there, so RemoveCharacter may run more than once on the same item.
            For Each systemName As String In systemNames

                For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                    Dim tacticalSystem As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                    If tacticalSystem IsNot Nothing AndAlso tacticalSystem.ItemName = systemName Then
                        tacticalSystem.RemoveCharacter(name)
                    End If
                Next

            Next

        End Sub
        
        ''' <summary>
        ''' Follows the system of the first position flagged IsActiveListener. If no position is
        ''' flagged, nothing happens. Passing findRequest as True makes FollowActiveListener scroll
        ''' even when tactical map behaviours are disabled.
        ''' </summary>
        Public Sub TryFollowActiveListener(Optional findRequest As Boolean = False)
            Dim activeListener As CharacterPosition = Nothing
            For Each characterPosition As CharacterPosition In _characterPositions
                If characterPosition.IsActiveListener Then
                    activeListener = characterPosition
                    Exit For
                End If
            Next

            If activeListener IsNot Nothing Then

                'find the tactical system with connected items the user currently is in, first
                Dim withConnectedItems As TacticalSystem = Nothing
                Dim matching As New List(Of TacticalSystem)
                ' The scan stops at the first matching item that has connected items. Matching
                ' items without connections that appear before it are collected as fallbacks.
                For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                    Dim tacticalSystem As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                    If tacticalSystem IsNot Nothing AndAlso tacticalSystem.ItemName = activeListener.SystemName AndAlso tacticalSystem.HasConnectedItems Then
                        withConnectedItems = tacticalSystem
                        Exit For
                    ElseIf tacticalSystem IsNot Nothing AndAlso tacticalSystem.ItemName = activeListener.SystemName
                        matching.Add(tacticalSystem)
                    End If
                Next

                'follow the tactical system with items first if i can find one with items
                If withConnectedItems IsNot Nothing
                    ' Returns right away so the fallback below cannot issue a second scroll.
                    FollowActiveListener(withConnectedItems, findRequest)
                    Return
                End If
                'follow one without items if all there is is empty
                If matching.Count <> 0 Then FollowActiveListener(matching(0), findRequest)
            End If
        End Sub


        ''' <summary>
        ''' Scrolls so that ts is centred or just brought into view, as the active-listener follow
        ''' setting selects. Any other setting value scrolls nothing. The method does nothing unless
        ''' findRequest is set or tactical map behaviours are enabled.
        ''' </summary>
        Private Sub FollowActiveListener(ts As TacticalSystem, findRequest As Boolean)
            If Not (findRequest OrElse _userSettings.TacticalMapBehavioursEnabled) Then Return

            Select Case _userSettings.CurrentFollowListenerOnTacticalMapBehavior
                Case ActiveListenerFollowBehaviors.BringToCentre
                    ' The offset is the visible midpoint minus the item's midpoint. The scroll is
                    ' skipped when the item already overlaps the square around the midpoint tested
                    ' by IsWorkSpaceItemAtMidPoint.
                    If Not IsWorkSpaceItemAtMidPoint(ts) Then Ws.ScrollToOffset(GetWorkSpaceContentMidPoint() - ts.GetMidPoint(), _userSettings.UseScrollingAnimations)
                Case ActiveListenerFollowBehaviors.BringIntoView
                    ' Tries the centring offset in tenths and scrolls by the smallest fraction
                    ' that makes the item fully visible. For example, an offset of (300, -100) is
                    ' tested as (30, -10), then (60, -20), and so on. If the view shifted by (90,
                    ' -30) first contains the item, that offset is used. If even the full offset
                    ' does not fit the item, no scroll happens.
                    If Not IsWorkSpaceItemCompletelyVisible(ts, GetVisibleContentBounds()) Then
                        Dim offset As Point = GetWorkSpaceContentMidPoint() - ts.GetMidPoint()
                        For i As Integer = 1 To 10
                            Dim testBounds As Rect = GetVisibleContentBounds()
                            testBounds.X -= i * (offset.X / 10)
                            testBounds.Y -= i * (offset.Y / 10)
                            If IsWorkSpaceItemCompletelyVisible(ts, testBounds) Then
                                offset.X = i * (offset.X / 10)
                                offset.Y = i * (offset.Y / 10)
                                Ws.ScrollToOffset(offset, _userSettings.UseScrollingAnimations)
                                Exit For
                            End If
                        Next
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Attaches intel only to matching items that have none yet, so whichever SystemIntel
        ''' arrives first, here or in UpdateTacticalMapState, is the one that stays.
        ''' </summary>
        Public Sub SetSystemForPathVisualization(s As SystemIntel)
            For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                Dim tacticalSystem As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                If tacticalSystem IsNot Nothing AndAlso tacticalSystem.ItemName = s.SystemName Then
                    'Set the system intel, but be aware! The intel system is now set
                    'if the first state change arrives, so call this before the first
                    'state change arrives
                    If tacticalSystem.IntelSystem Is Nothing Then
                        tacticalSystem.IntelSystem = s
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Attaches the intel to matching items if they have none, then applies the state change to
        ''' each of them with onItemLoad False.
        ''' </summary>
        Sub UpdateTacticalMapState(systemIntelligence As SystemIntel, stateChanges As SystemStateChangedEventArgs,
                                   Optional onPathVisualizing As Boolean = False, Optional isRerender As Boolean = False)
            For Each workSpaceItem As WorkSpaceItem In _tacticalMapItems
                Dim tacticalSystem As TacticalSystem = TryCast(workSpaceItem, TacticalSystem)
                If tacticalSystem IsNot Nothing AndAlso tacticalSystem.ItemName = systemIntelligence.SystemName Then
                    If tacticalSystem.IntelSystem Is Nothing
                        tacticalSystem.IntelSystem = systemIntelligence
                    End If
                    UpdateTacticalSystemState(tacticalSystem, stateChanges, False, onPathVisualizing, isRerender)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Stops the storyboards of removed states and starts the storyboards of added states on
        ''' the item's PART_SelectionBorder. Each started storyboard is recorded in
        ''' _animationDictionary under its item and state so it can be stopped later. ts.IntelSystem
        ''' must be set before any state is added, because it is read for every added state.
        ''' </summary>
        Private Sub UpdateTacticalSystemState(ts As TacticalSystem, stateChanges As SystemStateChangedEventArgs,
                                              Optional onItemLoad As Boolean = False, Optional onPathVisualizing As Boolean = False,
                                              Optional isRerender As Boolean = False)
            Dim selectionBorder As Object = ts.Template?.FindName("PART_SelectionBorder", ts)
            ' Without an applied template there is nothing to animate, so the whole update is
            ' skipped, including any scroll.
            If selectionBorder Is Nothing Then Return

            If _animationDictionary.ContainsKey(ts) Then
                Dim storyboardDictionary As Dictionary(Of SystemStates, Storyboard) = _animationDictionary(ts)
                For Each removedState As SystemStates In stateChanges.RemovedStates
                    ' A removed state that has its own storyboard stops only that storyboard.
                    ' Removing Default when it has no storyboard entry stops and forgets every
                    ' storyboard of the item.
                    If storyboardDictionary.ContainsKey(removedState) Then
                        storyboardDictionary(removedState).Stop(selectionBorder)
                        storyboardDictionary.Remove(removedState)
                    ElseIf removedState = SystemStates.Default Then
                        'Stop all animations
                        For Each animation As KeyValuePair(Of SystemStates, Storyboard) In storyboardDictionary
                            animation.Value.Stop(selectionBorder)
                        Next
                        ' Clearing after the loop avoids changing the dictionary while it is being
                        ' enumerated.
                        storyboardDictionary.Clear()
                    End If
                Next
            End If

            For Each addedState As SystemStates In stateChanges.AddedStates
                ' The storyboard depends on the state, the time the intel has spent in that state,
                ' and the radar render mode. A Nothing result starts and records nothing.
                Dim sb As Storyboard = AnimationHelper.GetTacticalSystemStoryboard(addedState, ts.IntelSystem.GetStateElapsedTime(addedState), _userSettings.CurrentRadarRenderMode, ts.IntelSystem)

                Try
                    If sb IsNot Nothing Then
                        ' Begin is called as controllable, which the Stop(selectionBorder) calls
                        ' above need in order to take effect.
                        sb.Begin(selectionBorder, True)
                        If _animationDictionary.ContainsKey(ts)
                            ' Dictionary.Add throws for a state already recorded for this item, so
                            ' such a case ends in the Catch below.
                            _animationDictionary(ts).Add(addedState, sb)
                        Else
                            Dim dic As New Dictionary(Of SystemStates, Storyboard) From {
                                {addedState, sb}
                            }
                            _animationDictionary.Add(ts, dic)
                        End If
                    End If
                Catch ex As Exception
                    ' Failures are caught per state, so the remaining added states are still
                    ' processed.
                    Log(String.Format("Starting the storyboard for item '{0}' with state '{1}' failed with: '{2}'!", ts.ItemName, addedState, ex.Message))
                End Try
            Next

            ' Scrolls toward the item only for live changes: not while items load, not during path
            ' visualization, and not on rerender. The change must also qualify under
            ' StateChangeBringsIntoView, and intel following must be enabled.
            If _userSettings.CurrentFollowIntelOnTacticalMapBehavior <> IntelligenceFollowBehaviors.DoNotFollow AndAlso _userSettings.TacticalMapBehavioursEnabled AndAlso StateChangeBringsIntoView(stateChanges) AndAlso Not onItemLoad AndAlso Not onPathVisualizing AndAlso Not isRerender Then
                'Scroll to position
                Select Case _userSettings.CurrentFollowIntelOnTacticalMapBehavior
                    Case IntelligenceFollowBehaviors.BringToCentre
                        If Not IsWorkSpaceItemAtMidPoint(ts) Then Ws.ScrollToOffset(GetWorkSpaceContentMidPoint() - ts.GetMidPoint(), _userSettings.UseScrollingAnimations)
                    Case IntelligenceFollowBehaviors.BringIntoView
                        If Not IsWorkSpaceItemCompletelyVisible(ts, GetVisibleContentBounds()) Then
                            Dim offset As Point = GetWorkSpaceContentMidPoint() - ts.GetMidPoint()
                            For i As Integer = 1 To 10
                                Dim testBounds As Rect = GetVisibleContentBounds()
                                testBounds.X -= i * (offset.X / 10)
                                testBounds.Y -= i * (offset.Y / 10)
                                If IsWorkSpaceItemCompletelyVisible(ts, testBounds) Then
                                    offset.X = i * (offset.X / 10)
                                    offset.Y = i * (offset.Y / 10)
                                    Ws.ScrollToOffset(offset, _userSettings.UseScrollingAnimations)
                                    Exit For
                                End If
                            Next
                        End If
                End Select

                ' TacticalMapBehavioursEnabled is already known to be true inside this block, so
                ' only the return setting decides here.
                If _userSettings.TacticalMapBehavioursEnabled AndAlso _userSettings.CurrentReturnAfterFollowTacticalMapBehavior <> IntelligenceFollowReturnBehaviors.DoNotReturn Then
                    ' A default Point means that no position is saved. The first qualifying follow
                    ' records the current midpoint, and later follows leave it alone until
                    ' ReturnAfterFollow resets it.
                    If _previousPosition = New Point Then _previousPosition = GetWorkSpaceContentMidPoint()
                    ' Passes the configured delay, in seconds, and ReturnAfterFollow as the
                    ' callback for the shared return timer.
                    KeepAliveTimer.Nudge(_tryReturnAfterFollowIntelTimer, TimeSpan.FromSeconds(_userSettings.ReturnAfterFollowDelay),
                                         AddressOf ReturnAfterFollow)
                End If

            End If

            ' Removes an item's dictionary once it is empty, for example after a Default removal
            ' cleared it, so ContainsKey only reports items that have recorded storyboards.
            If _animationDictionary.ContainsKey(ts) AndAlso _animationDictionary(ts).Count = 0 Then
                _animationDictionary.Remove(ts)
            End If
        End Sub

        ''' <summary>
        ''' Returns to the active listener or to the saved position when the timer fires. This is
        ''' re-checked against the behaviours setting because the setting may have changed during
        ''' the delay.
        ''' </summary>
        Private Sub ReturnAfterFollow()
            If Not _userSettings.TacticalMapBehavioursEnabled Then Return
            Select Case _userSettings.CurrentReturnAfterFollowTacticalMapBehavior
                Case IntelligenceFollowReturnBehaviors.ReturnToActiveListener
                    TryFollowActiveListener()
                Case IntelligenceFollowReturnBehaviors.ReturnToPreviousPosition
                    ' Uses the same offset convention as the follow scrolls, moving the saved
                    ' point back to the view centre. The point is then reset so the next follow
                    ' records a fresh one.
                    Ws.ScrollToOffset(GetWorkSpaceContentMidPoint() - _previousPosition, _userSettings.UseScrollingAnimations)
                    _previousPosition = New Point
            End Select
        End Sub

        Private Function IsWorkSpaceItemCompletelyVisible(wsi As WorkSpaceItem, r As Rect) As Boolean
            Return wsi.IsContainedIn(r)
        End Function

        ''' <summary>
        ''' True when any part of the item lies in a square with sides of 2 * bounds centred on the
        ''' visible midpoint. With the default of 200, that is a 400 by 400 square.
        ''' </summary>
        Private Function IsWorkSpaceItemAtMidPoint(wsi As WorkSpaceItem, Optional bounds As Double = 200) As Object
            Dim midpoint As Point = GetWorkSpaceContentMidPoint()
            Dim target As New Rect(midpoint.X - bounds, midpoint.Y - bounds, 2 * bounds, 2 * bounds)
            Return wsi.IsPartiallyContainedIn(target)
        End Function

        ''' <summary>
        ''' Gives the visible area in content coordinates. For example, an offset of (500, 300) with
        ''' a left margin of 100, a top margin of 50 and an 800x600 viewport gives Rect(400, 250,
        ''' 800, 600).
        ''' </summary>
        Private Function GetVisibleContentBounds() As Rect
            Dim offset As Point = Ws.GetContentOffset()
            Dim x As Double = offset.X - Ws.ContentMargin.Left
            Dim y As Double = offset.Y - Ws.ContentMargin.Top
            Dim area As Rect = Ws.GetContentViewportDimensions()
            Return New Rect(x, y, area.Width, area.Height)
        End Function

        ''' <summary>
        ''' Continuing that example, the midpoint is (400 + 400, 250 + 300) = (800, 550).
        ''' </summary>
        Private Function GetWorkSpaceContentMidPoint() As Point
            Dim visibleContent As Rect = GetVisibleContentBounds()
            Return New Point(visibleContent.Left + visibleContent.Width / 2, visibleContent.Top + visibleContent.Height / 2)
        End Function

        ''' <summary>
        ''' Decides whether a state change should pull the view to the system. The checks run in
        ''' order, so the narrower exemptions take effect before the final rule that any added state
        ''' counts.
        ''' </summary>
        Private Function StateChangeBringsIntoView(stateChanges As SystemStateChangedEventArgs) As Boolean
            'fast out (helps with @ race route evasion path visualization
            If stateChanges.RemovedStates.Count = 1 AndAlso
               stateChanges.AddedStates.Count = 1 AndAlso
               stateChanges.RemovedStates(0) = SystemStates.Default AndAlso
               stateChanges.AddedStates(0) = SystemStates.Default Then Return False

            'also fast out this transition, because anomReset is only local
            If stateChanges.RemovedStates.Count = 1 AndAlso
               stateChanges.AddedStates.Count = 1 AndAlso
               stateChanges.RemovedStates(0) = SystemStates.RecentActivity AndAlso
               stateChanges.AddedStates(0) = SystemStates.Default Then Return False

            'fast in
            If stateChanges.AddedStates.Count = 1 AndAlso
                stateChanges.AddedStates(0) = SystemStates.RecentActivity Then Return Not _userSettings.DoNotFollowRecentActivityState

            ' Clear on its own never scrolls.
            If stateChanges.AddedStates.Count = 1 AndAlso
                stateChanges.AddedStates(0) = SystemStates.Clear Then Return False

            ' RecentActivity together with Clear, in either order, follows the same setting as
            ' RecentActivity alone. The parentheses keep the two orderings together under the
            ' count check.
            If stateChanges.AddedStates.Count = 2 AndAlso
                (stateChanges.AddedStates(0) = SystemStates.RecentActivity AndAlso
                stateChanges.AddedStates(1) = SystemStates.Clear OrElse
                stateChanges.AddedStates(1) = SystemStates.RecentActivity AndAlso
                stateChanges.AddedStates(0) = SystemStates.Clear) Then Return Not _userSettings.DoNotFollowRecentActivityState

            ' Any other change with at least one added state scrolls. A change that only removes
            ' states does not.
            Return stateChanges.AddedStates.Count > 0
        End Function

    #Region "Gate Camp"
        ''' <summary>
        ''' Reruns the gate camp check. The Tick handler stops the timer before checking, so each
        ''' start of the timer yields one check.
        ''' </summary>
        Private WithEvents _gateCampCheckTimer As DispatcherTimer

        Private Sub _userSettings_TacticalMapGateCampFeatureEnabledChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.TacticalMapGateCampFeatureEnabledChanged
            ' Turning the feature on starts a check immediately. Turning it off does nothing here.
            If e.NewValue Then StartGateCampCheckInternal()
        End Sub

        Private Sub _gateCampCheckTimer_Tick(sender As Object, e As EventArgs) Handles _gateCampCheckTimer.Tick
            _gateCampCheckTimer.Stop()
            StartGateCampCheckInternal()
        End Sub

        ''' <summary>
        ''' Returns False to keep the gate and True to filter it. With statistics enabled and a gate
        ''' joining two items, any ship or pod kill in the newest GateKillsWithinHours entries of a
        ''' connected system whose id matches keeps the gate. Otherwise, the single-entry killsDic
        ''' decides, and it is consulted only for a one-hour window.
        ''' </summary>
        Private Function GateNeedsToBeFiltered(g As GateKills, killsDic As Dictionary(Of Long, TacticalSystemStatisticsKills), gate As TacticalGate) As Boolean
            If _userSettings.IsMapStatisticsEnabled AndAlso gate.ConnectedItems.Count = 2 Then
                'Level 2 Filter
                If Not HasConsecutiveStatsFor(_userSettings.GateKillsWithinHours) Then Return False
                Dim sys0 As TacticalSystem = CType(gate.ConnectedItems(0).Item2(0), TacticalSystem)
                Dim sys1 As TacticalSystem = CType(gate.ConnectedItems(1).Item2(0), TacticalSystem)
                If sys0.SystemStatistics IsNot Nothing AndAlso sys0.SystemStatistics.SystemId = g.SystemId AndAlso sys0.SystemStatistics.Kills.Count >= _userSettings.GateKillsWithinHours Then
                    Dim pods As Integer = 0
                    Dim ships As Integer = 0
                    ' Sums the newest entries. For example, with a 3-hour window and 10 entries,
                    ' it reads indexes 9, 8 and 7.
                    For i As Integer = 1 To _userSettings.GateKillsWithinHours
                        Dim k As TacticalSystemStatisticsKills = sys0.SystemStatistics.Kills(sys0.SystemStatistics.Kills.Count - i)
                        ships += k.ShipKills
                        pods += k.PodKills
                    Next
                    If ships > 0 OrElse pods > 0 Then Return False
                End If
                If sys1.SystemStatistics IsNot Nothing AndAlso sys1.SystemStatistics.SystemId = g.SystemId AndAlso sys1.SystemStatistics.Kills.Count >= _userSettings.GateKillsWithinHours Then
                    Dim pods As Integer = 0
                    Dim ships As Integer = 0
                    For i As Integer = 1 To _userSettings.GateKillsWithinHours
                        Dim k As TacticalSystemStatisticsKills = sys1.SystemStatistics.Kills(sys1.SystemStatistics.Kills.Count - i)
                        ships += k.ShipKills
                        pods += k.PodKills
                    Next
                    If ships > 0 OrElse pods > 0 Then Return False
                End If
            End If
            ' killsDic holds one kills entry per system id, so it is consulted only when the
            ' window is exactly one hour. Any other window keeps the gate.
            If killsDic.Count > 0 AndAlso killsDic.ContainsKey(g.SystemId) Then
                'filter 1 gate kill within an hour
                If _userSettings.GateKillsWithinHours <> 1 Then Return False
                Dim k As TacticalSystemStatisticsKills = killsDic(g.SystemId)
                If k IsNot Nothing Then
                    If k.ShipKills > 0 OrElse k.PodKills > 0 Then Return False
                End If
            End If
            ' Reached only when no check kept the gate, so the gate is filtered.
            Return True
        End Function

    #Region "Event Handler"

        ''' <summary>
        ''' Clears the stargate progress display and stops the timer, so the reset happens once per
        ''' start.
        ''' </summary>
        Private Sub _resetStargateUserInterfaceTimer_Tick(sender As Object, e As EventArgs) Handles _resetStargateUserInterfaceTimer.Tick
            _resetStargateUserInterfaceTimer.Stop()
            SgProgressMessage = String.Empty
            SgProgressVisibility = Visibility.Collapsed
            SgCurrentValue = 0
            SgMaxValue = 0
        End Sub


        ''' <summary>
        ''' Blocks the calling thread for up to 30 waits of 250 ms each, about 7.5 seconds, until
        ''' the cache manager exists. If it never appears, the save is abandoned with a log entry.
        ''' </summary>
        Private Sub SaveStargateInformationList(gates As List(Of TacticalGateInformation))
            If _nearManager.CacheManager Is Nothing Then
                Dim cc = 0
                Do
                    System.Threading.Thread.Sleep(250)
                    cc += 1
                Loop While _nearManager.CacheManager Is Nothing AndAlso cc <> 30
                If _nearManager.CacheManager Is Nothing Then
                    Log("Could not save Star Gate Inforomation to file as the cache store is not loaded yet.")
                    Return
                End If
            End If
            Dim m As New StargateInformationList With {
                .TacticalGateInformations = gates
            }
            ' Saves under the identifier of the known cache entry named StarGateInformations. A
            ' failed save is only logged.
            If Not _nearManager.CacheManager.TrySave(_nearManager.KnownCfis("StarGateInformations").Identifier, m) Then
                Log("Failed to save Star Gate Informations!")
            End If
        End Sub


        ''' <summary>
        ''' Returns Nothing when no stored entry exists, when the cache manager never appears after
        ''' the same 7.5-second wait, or when loading fails. Callers must therefore handle Nothing.
        ''' </summary>
        Private Function LoadStarGates() As StargateInformationList
            Dim info As StargateInformationList = Nothing
            If _nearManager.KnownCfis("StarGateInformations").Exists Then
                If _nearManager.CacheManager Is Nothing Then
                    Dim cc = 0
                    Do
                        System.Threading.Thread.Sleep(250)
                        cc += 1
                    Loop While _nearManager.CacheManager Is Nothing AndAlso cc <> 30
                    If _nearManager.CacheManager Is Nothing Then
                        Log("Could not load Star Gate information from file as the cache store is not loaded yet.")
                        Return info
                    End If
                End If
                If Not _nearManager.CacheManager.TryLoad(_nearManager.KnownCfis("StarGateInformations").Identifier, info) Then
                    Log("Failed to load Star Gates!")
                End If
            End If
            Return info
        End Function

    #End Region
    #End Region

        ''' <summary>
        ''' Returns True to filter the kill mail when the victim's ship type equals a Ship or
        ''' ShipClass entity's TypeId, or belongs to a MarketGroup entity's group. A missing filter
        ''' list is replaced with an empty one, and nothing is filtered.
        ''' </summary>
        Private Function NeedsKillMailToBeFiltered(zkb As Global.Services.zKillBoard.DataEntities.ZkbKill) As Boolean
            If _userSettings.ZkbFilterEntities Is Nothing Then
                _userSettings.ZkbFilterEntities = New SortedObservableCollection(Of KillBoardEntities.ZkbFilterEntity)(Nothing)
                Return False
            Else
                For Each ent As KillBoardEntities.ZkbFilterEntity In _userSettings.ZkbFilterEntities
                    Select Case ent.EntityType
                        Case ZkbFilterEntityTypes.Ship, ZkbFilterEntityTypes.ShipClass
                            ' Ship and ShipClass entities are both compared by TypeId against the
                            ' victim's ship type.
                            If zkb.Victim.ShipTypeId = ent.TypeId Then Return True
                        Case ZkbFilterEntityTypes.MarketGroup
                            ' MarketGroupId is converted with CInt, which throws if the value does
                            ' not fit in an Integer.
                            If _myCore.Browser.ProductTypeBelongsToMarketGroup(zkb.Victim.ShipTypeId, CInt(ent.MarketGroupId), Essence.Core.Enums.MarketGroupItemsFilter.None) Then Return True
                        Case Else
                            ' An entity of any other type is skipped. Entities after it are
                            ' still examined.
                            Continue For
                    End Select
                Next
            End If
            Return False
        End Function
#End Region

    End Class

End Namespace
