' Builds stargate lookups from a bundled file once, links each two-system gate on the tactical map
' to its stargate pair, then fetches kill mails for each side of every linked gate to flag it as
' camped. The first run fills _gates (keyed by either gate id) and _systemGates (keyed by either
' system id); later runs reuse them. Matching must finish before kill retrieval, because
' GateNeedsToBeFiltered and RetrieveGateKills read the Gate1 and Gate2 objects set during
' matching. Progress goes to the Sg* properties, and _gateCampCheckInProgress marks a running
' check.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Entity
Imports System.IO
Imports System.Threading
Imports System.Windows.Threading
Imports Essence.Canvas.Shapes
Imports Essence.Canvas.Shapes.Abstract
Imports Essence.Canvas.Shapes.Interface
Imports Near.Core
Imports Near.Enums
Imports Near.Models.AggregateStats
Imports Near.Models.PlayerStatistics
Imports Near.Models.TacticalMap.GateCamp
Imports Near.Util
Imports Newtonsoft.Json
Imports Talmedor.Controls
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers
Imports Talmedor.FileSystem
Imports Talmedor.Util
Imports System.Windows
Imports Near.Models.Essence.Kahn
Imports Near.Models.TacticalMap.Helper
Imports Near.Models.TacticalMap.ZKillBoard
Imports Near.Models.NearManager
Imports Near.Models.TacticalMap.SOV
Imports Essence.Util
Imports Essence.Canvas
Imports Near.Views.TacticalMap
Imports Near.Helper
Imports Near.Core.Entities.KillBoardEntities
Imports Near.Models.Essence
Imports Near.Models.Essence.Connector
Imports Near.Views.SystemControls
Imports Near.Views.TacticalMap.Ships
Imports Near.Views.TacticalMap.Planetary
Imports Near.Views.TacticalMap.Towers
Imports Near.Views.TacticalMap.Combat
Imports Near.Models.TacticalMap.MapData
Imports Near.Models.TacticalMap.Planetary
Imports Near.Models.TacticalMap.Wormholes
Imports Near.Models.TacticalMap.Routes
Imports Near.Models.TacticalMap.Towers
Imports Near.Models.TacticalMap.FleetOperations
Imports Near.Models.TacticalMap.Search
Imports Near.Models.TacticalMap.Combat
Imports System.Threading.Tasks
Imports System.Speech.Synthesis
Imports Near.Models.TacticalMap.MassRelocatorIntel

Namespace Models.TacticalMap
    Partial Public Class TacticalMap
        Inherits NotifyPropertyChangedExtObject

        ''' <summary>
        ''' Returns False when the map is loading, no gate data could be loaded, or the token was
        ''' cancelled at one of its checkpoints; otherwise True, even when an exception ended kill
        ''' gathering early.
        ''' </summary>
        Private Async Function StartGateCampCheck(Optional ct As CancellationToken = Nothing) As Task(Of Boolean)
            ' This exit comes before _gateCampCheckInProgress is set, so a map load leaves the
            ' flag as it was.
            If _loadingMap Then
                Return False
            End If

            ' Each return after this point clears the flag again.
            _gateCampCheckInProgress = True

            Dim sw As Stopwatch = New Stopwatch()
            sw.Start()

            ' Emptied at the start of every run, whichever statistics branch runs later.
            _statsDic.Clear()

            ' Gate tables are built only while _gates is empty, so the file is read on the first
            ' run and skipped afterwards.
            If _gates.Count = 0 Then

                ' File cannot be found
                If Not _nearManager.KnownCfis("StarGateInformations").Exists Then
                    ' Unpacks the bundled resource to its known path, so the cache load below
                    ' finds a file.
                    _nearManager.ExtractResource(_nearManager.KnownCfis("StarGateInformations").NameAndExtension,
                                                 _nearManager.KnownCfis("StarGateInformations").FullPath)
                End If

                SgCurrentValue = 0
                SgMaxValue = 0
                SgProgressBarIndeterminate = True
                SgProgressVisibility = Visibility.Visible
                SgProgressMessage = "Loading star gate information from file..."

                ' A Nothing result becomes an empty list, so the loop adds nothing and
                ' _systemGates stays empty, which sends the run to the failure exit below.
                Dim gwiList As StargateInformationList = If(Await Task.Run(AddressOf GetStarGates), New StargateInformationList)

                ' Each entry describes one gate pair; it is indexed under both gate ids and listed
                ' under both systems, so a pair between systems A and B can be found from either A
                ' or B.
                For Each info As TacticalGateInformation In gwiList.TacticalGateInformations

                    ' Duplicate gate ids keep the first entry seen.
                    If Not _gates.ContainsKey(info.GateId1) Then
                        _gates.TryAdd(info.GateId1, info)
                    End If

                    If Not _gates.ContainsKey(info.GateId2) Then
                        _gates.TryAdd(info.GateId2, info)
                    End If

                    If Not _systemGates.ContainsKey(info.SystemId1) Then
                        _systemGates.TryAdd(info.SystemId1, New List(Of TacticalGateInformation) From {info})
                    Else
                        ' Prevents the same pair from being listed twice for one system when it
                        ' appears again in the file.
                        If Not _systemGates(info.SystemId1).Contains(info) Then
                            _systemGates(info.SystemId1).Add(info)
                        End If
                    End If

                    If Not _systemGates.ContainsKey(info.SystemId2) Then
                        _systemGates.TryAdd(info.SystemId2, New List(Of TacticalGateInformation) From {info})
                    Else
                        If Not _systemGates(info.SystemId2).Contains(info) Then
                            _systemGates(info.SystemId2).Add(info)
                        End If
                    End If

                Next

                Log(
                    $"Loaded {gwiList.TacticalGateInformations.Count} star gate information from file in {sw.ElapsedMilliseconds}ms!")

                SgProgressMessage =
                    $"Loaded {gwiList.TacticalGateInformations.Count} star gate information from file in {sw.ElapsedMilliseconds}ms!"


                ' Restarted so the next logged time covers only the matching phase.
                sw.Restart()

            End If

            ' Also reached on later runs if earlier loads produced gates but no system lists.
            If _systemGates.Count = 0 Then
                SgProgressMessage = "Failed to load necessary gate information!"
                Log("Failed to load necessary gate information!")
                _gateCampCheckInProgress = False
                Return False
            End If

            ' Cancellation is checked only here, after matching, and after each successful kill
            ' retrieval.
            If ct.IsCancellationRequested Then
                SgProgressMessage = "Gate Camp check cancelled!"
                Log("Gate Camp check cancelled!")
                _gateCampCheckInProgress = False

                Return False
            End If

            SgCurrentValue = 0
            SgMaxValue = 0
            SgProgressBarIndeterminate = True
            SgProgressVisibility = Visibility.Visible
            SgProgressMessage = "Filling Tactical Map Gates with pre-data..."

            ' Receives only the map gates that matched a stargate pair, and only these are queried
            ' for kills.
            Dim tacGatesList As List(Of TacticalGate) = New List(Of TacticalGate)

            For Each wItem As WorkSpaceItem In _tacticalMapItems

                Dim filledGate As TacticalGate = TryCast(wItem, TacticalGate)

                ' Jump bridges and routes are left out, as are gates without exactly two
                ' connections.
                If filledGate IsNot Nothing AndAlso Not TypeOf filledGate Is TacticalJumpBridge AndAlso
                   Not TypeOf filledGate Is TacticalRoute AndAlso filledGate.ConnectedItems.Count = 2 Then

                    ' Uses the first item of each connection; a missing system or statistics
                    ' object yields 0. CType throws if that item is not a TacticalSystem.
                    Dim system1Id = If(CType(filledGate.ConnectedItems(0).Item2(0), TacticalSystem)?.SystemStatistics?.SystemId, 0)
                    Dim system2Id = If(CType(filledGate.ConnectedItems(1).Item2(0), TacticalSystem)?.SystemStatistics?.SystemId, 0)

                    ' Zero is the marker for a missing system id, so such gates are logged and
                    ' skipped.
                    If system1Id = 0 Then
                        Log($"Gate '{filledGate.ItemName}' misses the first system connection.")
                        Continue For
                    End If

                    If system2Id = 0 Then
                        Log($"Gate '{filledGate.ItemName}' misses the second system connection.")
                        Continue For
                    End If

                    Dim gwi As TacticalGateInformation = Nothing

                    ' A pair matches in either order. AndAlso binds tighter than OrElse, so a map
                    ' gate between systems 5 and 7 matches a stored pair with SystemId1 = 7 and
                    ' SystemId2 = 5.
                    If _systemGates.ContainsKey(system1Id) Then
                        For Each gi As TacticalGateInformation In _systemGates(system1Id)

                            If gi.SystemId2 = system1Id AndAlso gi.SystemId1 = system2Id OrElse
                               gi.SystemId1 = system1Id AndAlso gi.SystemId2 = system2Id Then

                                gwi = gi

                                Exit For
                            End If

                        Next
                    End If

                    ' Fallback for when the first system has no list or its list held no match.
                    If _systemGates.ContainsKey(system2Id) AndAlso gwi Is Nothing Then
                        For Each gi As TacticalGateInformation In _systemGates(system2Id)

                            If gi.SystemId2 = system1Id AndAlso gi.SystemId1 = system2Id OrElse
                               gi.SystemId1 = system1Id AndAlso gi.SystemId2 = system2Id Then

                                gwi = gi

                                Exit For
                            End If

                        Next
                    End If

                    If gwi Is Nothing Then
                        Log($"Gate '{filledGate.ItemName}' could not find gate information.")
                        Continue For
                    End If

                    ' Gate1 and Gate2 follow the stored pair's order, not the order of the map
                    ' gate's connections.
                    filledGate.Gate1 = New GateKills(gwi.GateId1, gwi.SystemId1, gwi.SystemName1)
                    filledGate.Gate2 = New GateKills(gwi.GateId2, gwi.SystemId2, gwi.SystemName2)

                    tacGatesList.Add(filledGate)

                End If

            Next

            Log($"{tacGatesList.Count} Tactical Map Gates filed with pre-data in {sw.ElapsedMilliseconds}ms!")
            SgProgressMessage =
                $"{tacGatesList.Count} Tactical Map Gates filed with pre-data in {sw.ElapsedMilliseconds}ms!"

            sw.Restart()

            If ct.IsCancellationRequested Then
                SgProgressMessage = "Gate Camp check cancelled!"
                _gateCampCheckInProgress = False

                Return False
            End If

            ' Counts gate sides, two per map gate, so 10 gates can give a processed count of 20.
            Dim tacGatesProcessed = 0
            Dim errors = 0
            Dim skipped = 0

            ' Filled only in the branch where map statistics are disabled; otherwise
            ' GateNeedsToBeFiltered gets it empty.
            Dim allStatsDic As Dictionary(Of Long, TacticalSystemStatisticsKills) =
                    New Dictionary(Of Long, TacticalSystemStatisticsKills)

            Try
                If _userSettings.IsMapStatisticsEnabled Then
                    ' Check for currently running map statistics of the dotlan extractor
                    If Not AreMapStatisticsLoaded() Then
                        SgProgressBarIndeterminate = True
                        SgProgressMessage = "Waiting for map statistics to load..."
                        Log("Waiting for map statistics to load...")

                        Dim tries = 0

                        ' Polls every 250 ms for at most 180 tries, which is a 45-second ceiling.
                        Do
                            Thread.Sleep(250)
                            tries += 1
                        Loop Until tries = 180 OrElse AreMapStatisticsLoaded()

                        ' The division uses /, so the result is fractional; 3 tries logs 0.75
                        ' seconds.
                        Log(
                            $"Waited for map statistics to load - retried {tries} times over {(tries * 250) / 1000} seconds...")

                        If AreMapStatisticsLoaded() Then

                            ' Extra half-second pause, only when the statistics did finish
                            ' loading.
                            Await Task.Delay(500)

                        End If

                    End If

                    ' Runs even if the wait above timed out.
                    CreateStatsDictionary()

                Else

                    SgProgressBarIndeterminate = True
                    SgProgressMessage = "Preparing map statistics..."
                    Log("Preparing map statistics...")

                    ' Dictionary.Add throws on a repeated SystemId, which lands in the Catch and
                    ' skips the whole kill gathering.
                    Dim systemKills As List(Of TacticalSystemStatisticsKills) =
                            Await _nearManager.NigSystem.QueryEsiKills()

                    For Each kills As TacticalSystemStatisticsKills In systemKills
                        allStatsDic.Add(kills.SystemId, kills)
                    Next

                End If

                SgCurrentValue = 0
                ' The bar advances once per map gate, not once per gate side.
                SgMaxValue = tacGatesList.Count
                SgProgressBarIndeterminate = False
                SgProgressVisibility = Visibility.Visible
                SgProgressMessage = "Gathering gate kill information from zKillBoard..."

                For Each tacticalGate As TacticalGate In tacGatesList
                    SgCurrentValue = SgCurrentValue + 1
                    SgProgressMessage = $"Gathering gate kill information: {SgCurrentValue} / {tacGatesList.Count}"

                    ' Checked before each gate. Errors count per side, so the loop stops at the
                    ' first gate after the 11th failed retrieval.
                    If errors > 10 Then
                        SgProgressMessage = "Error limit reached, cancelling retrieval of gate kills..."
                        Exit For
                    End If

                    ' A side flagged by GateNeedsToBeFiltered is counted as skipped and not
                    ' queried.
                    If Not GateNeedsToBeFiltered(tacticalGate.Gate1, allStatsDic, tacticalGate) Then

                        ' A Nothing result counts as an error; an empty list counts as success
                        ' with no kills.
                        Dim gateKills As List(Of KillMail) = Await RetrieveGateKills(tacticalGate.Gate1.GateId)

                        If gateKills IsNot Nothing Then

                            'Add the Gate Kills
                            tacticalGate.Gate1.AddKills(gateKills)
                            tacGatesProcessed += 1

                            ' Cancelling during a skipped or failed side is only noticed after a
                            ' later successful retrieval.
                            If ct.IsCancellationRequested Then
                                SgProgressMessage = "Gate Camp check cancelled!"
                                Log("Gate Camp check cancelled!")
                                _gateCampCheckInProgress = False

                                Return False
                            End If

                        Else
                            errors += 1
                            tacGatesProcessed += 1
                        End If

                    Else
                        skipped += 1
                        tacGatesProcessed += 1
                    End If

                    ' Same handling as Gate1, applied to the opposite side of the pair.
                    If Not GateNeedsToBeFiltered(tacticalGate.Gate2, allStatsDic, tacticalGate) Then
                        Dim gateKills As List(Of KillMail) = Await RetrieveGateKills(tacticalGate.Gate2.GateId)

                        If gateKills IsNot Nothing Then

                            tacticalGate.Gate2.AddKills(gateKills)
                            tacGatesProcessed += 1

                            If ct.IsCancellationRequested Then
                                SgProgressMessage = "Gate Camp check cancelled!"
                                Log("Gate Camp check cancelled!")
                                _gateCampCheckInProgress = False

                                Return False
                            End If
                        Else
                            errors += 1
                            tacGatesProcessed += 1
                        End If
                    Else
                        skipped += 1
                        tacGatesProcessed += 1
                    End If

                    ' One kill on either side is enough to mark the map gate as camped.
                    tacticalGate.IsGateCamped = tacticalGate.Gate2.Kills.Count > 0 OrElse
                                                tacticalGate.Gate1.Kills.Count > 0

                    ' Both sides' kills are appended to the map gate's own list, Gate1 first, then
                    ' Gate2.
                    If tacticalGate.Gate1.Kills.Count > 0 Then
                        For Each killMail As KillMail In tacticalGate.Gate1.Kills
                            tacticalGate.Kills.Add(killMail)
                        Next
                    End If

                    If tacticalGate.Gate2.Kills.Count > 0 Then
                        For Each killMail As KillMail In tacticalGate.Gate2.Kills
                            tacticalGate.Kills.Add(killMail)
                        Next
                    End If

                Next

                Log(
                    $"Gathered {tacGatesProcessed} gate kill information ({errors} errors/ {skipped} skipped) for {tacGatesList.Count} gates in {sw.ElapsedMilliseconds}ms!")
                SgProgressMessage =
                    $"Gathered {tacGatesProcessed} gate kill information ({errors} errors/ {skipped} skipped) for {tacGatesList.Count} gates in {sw.ElapsedMilliseconds}ms!"

            Catch ex As Exception
                ' Any exception ends gathering, but the method still goes on to clear the flag and
                ' return True.
                Log($"Gate Camp error: {ex.Message}")

            End Try

            ' Awaiting an empty delegate returns only after the dispatcher has run the work queued
            ' ahead of it.
            Await Application.Current.Dispatcher.BeginInvoke(
                Sub()

                End Sub)

            ' Cleared on the normal path as well, so a later check can start.
            _gateCampCheckInProgress = False

            Return True
        End Function
    End Class
End Namespace
