' Builds the stargate network for the tactical map from the ESI universe endpoints, fetches recent
' kill mails at a single gate from zKillboard, and defines the abstract base for map items stored
' as XML. Gate retrieval runs in two passes. The first asks each non-wormhole system for its gate
' ids and counts them. The second resolves each gate to its two ends and fills the shared _gates
' and _systemGates lookups before saving them. Both passes report progress through the Sg*
' properties and the StargateOperationInProgress flag, and stop when the token is cancelled.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Xml.Serialization
Imports Near.Controls.TacticalMap
Imports Near.EventArguments
Imports Near.Models.TacticalMap
Imports Essence.Tables.Enums
Imports Essence.Tables.Map
Imports Near.Core.Entities.EntityControllers
Imports Near.Core.Entities.KillBoardEntities
Imports Near.Models.TacticalMap.WarpPlanning
Imports Near.Controls.Miscellaneous
Imports Talmedor.Controls
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers
Imports Talmedor.Util
Imports Near.Core.Entities.PilotEntities
Imports Near.Core.Helpers
Imports Near.Core.Entities.WatchListEntities
Imports System.Windows.Controls.Primitives
Imports Near.Core.Entities.Bases
Imports System.Windows.Threading

Namespace Models.TacticalMap

    Partial Public Class TacticalMap
        Inherits NotifyPropertyChangedExtObject

        ''' <summary>
        ''' Handler signatures for events of this class; the info events carry a loose object array
        ''' or a string rather than typed event arguments.
        ''' </summary>
        Public Delegate Sub SetInfoEventHandler(ByVal sender As Object, ByVal e As Object())

        Public Delegate Sub ClearInfoEventHandler(ByVal sender As Object, ByVal e As String)


        Public Delegate Sub ShowExtendedInformationEventHandler(ByVal sender As Object, ByVal e As ShowExtendedInfoEventArgs)
        Public Delegate Sub WorkSpaceItemPropertyEditedEventHandler(ByVal sender As Object, ByVal e As WorkSpaceItemPropertyEditedEventArgs)
        Public Delegate Sub SetDestinationEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        Public Delegate Sub AddWaypointEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        Public Delegate Sub OpenRegionMapEventHandler(ByVal sender As Object, ByVal e As EventArgs)

        Public Delegate Sub OpenRegionMapByRegionNameEventHandler(ByVal sender As Object, ByVal e As EventArgs)

#Region "Methods"

        ''' <summary>
        ''' Runs the two passes in order because the second pass needs the gate ids and system names
        ''' from the first. Returns True after saving, or False on cancellation. On cancellation,
        ''' whatever the second pass has already put into _gates and _systemGates stays there.
        ''' </summary>
        Private Async Function RetrieveGateInformation(Optional ByVal ct As CancellationToken = Nothing) As Task(Of Boolean)
            Dim sw = New Stopwatch()
            sw.Start()
            ' Both return paths set this back to False, so it stays True for the whole run.
            StargateOperationInProgress = True

            Dim universeApi = New Near.ESI.Api.UniverseApi(EsiHelper.Config)

            SgCurrentValue = 0
            ' The maximum covers every system, wormholes included, because the counter below
            ' advances before the wormhole skip.
            SgMaxValue = _myCore.SolarSystems.Count
            SgProgressBarIndeterminate = False
            SgProgressVisibility = Visibility.Visible
            SgProgressMessage = "Starting retrieval of system star gate information."

            Dim gates = New Dictionary(Of Long, GateCamp.TacticalSystemGateInformation)()
            Dim sgCount = 0
            Dim systemCount = 0
            For Each solarSystem In _myCore.SolarSystems
                'Raise progress message
                SgCurrentValue += 1
                SgProgressMessage =
                    $"Retrieving star gates of system ({solarSystem.Name}): {SgCurrentValue} / {_myCore.SolarSystems.Count}"

                'Only pochven gate info is iffy (otherwise it is always constant), so we can skip those systems - however, let's keep the count intact for display purposes.
                If solarSystem.SecurityStatus = SecurityStatuses.Wormhole Then
                    Continue For
                End If

                ' Only systems that are actually queried are counted. With 8000 systems of which
                ' 3000 are skipped, the final message reads 5000 / 8000 while the bar reaches
                ' 8000.
                systemCount += 1

                ' A failed request or a non-200 status leaves the system out of gates, so the
                ' second pass never asks for its gates.
                Try
                    'Load system information concerning star gates
                    Dim response =
                            Await _
                        universeApi.GetUniverseSystemsSystemIdAsyncWithHttpInfo(solarSystem.ItemId)

                    'Create a gate camp 
                    If response.StatusCode = 200 Then
                        Dim gateIds = New List(Of Long)()
                        For Each stargateId In response.Data.Stargates
                            ' Null ids are dropped. sgCount counts only the kept ids and becomes
                            ' the maximum of the second pass.
                            If stargateId IsNot Nothing Then
                                gateIds.Add(stargateId)
                                sgCount += 1
                            End If
                        Next

                        ' Keyed by system id; the second pass reads it both for the gate ids and
                        ' for system names without another request.
                        gates.Add(response.Data.SystemId,
                                       New GateCamp.TacticalSystemGateInformation(response.Data.SystemId, response.Data.Name, gateIds))
                    End If
                Catch ex As Exception

                End Try

                'Did the user press cancel? Reset and stop
                If ct.IsCancellationRequested Then
                    ' Cancellation is checked only after the current request finishes, because the
                    ' token is not handed to the API call.
                    SgProgressMessage = "Star gate information retrieval operation cancelled!"
                    SgCurrentValue = SgMaxValue
                    StargateOperationInProgress = False
                    Return False
                End If
            Next

            Call Log($"Gathered star gates for {systemCount} / {_myCore.SolarSystems.Count} systems in {sw.ElapsedMilliseconds}ms!")
            SgProgressMessage =
                $"Gathered star gates for {systemCount} / {_myCore.SolarSystems.Count} systems in {Math.Round(sw.ElapsedMilliseconds / 1000R, 2)}s!"

            'Get the actual gates!
            sw.Restart()
            ' Resets the progress bar for the second pass, whose length is the number of gate ids
            ' found.
            SgCurrentValue = 0
            SgMaxValue = sgCount
            SgProgressMessage = "Starting retrieval of individual star gate information."
            For Each g In gates
                ' Every connection is seen from both sides: gate X in system A points to gate Y in
                ' B, and Y is queried again from B with the ends swapped.
                For Each gateId In g.Value.GateIds
                    SgCurrentValue += 1
                    SgProgressMessage =
                        $"Retrieving information on star gate ({gateId}): {SgCurrentValue} / {sgCount}"

                    'Execute request
                    Try
                        Dim response =
                                Await _
                            universeApi.GetUniverseStargatesStargateIdAsyncWithHttpInfo(CInt(gateId))

                        'Save gate
                        If response.StatusCode = 200 Then
                            Dim gate = New GateCamp.TacticalGateInformation
                            gate.SystemId1 = response.Data.SystemId
                            gate.GateId1 = response.Data.StargateId
                            gate.SystemId2 = response.Data.Destination.SystemId
                            gate.GateId2 = response.Data.Destination.StargateId

                            'Get name information
                            If gates.ContainsKey(gate.SystemId1) Then
                                gate.SystemName1 = gates(gate.SystemId1).SystemName
                            Else
                                Dim system = CType(Nothing, SolarSystem)
                                If _
                                    _myCore.Browser.TryFind(Essence.Core.Enums.DataTables.SolarSystems, gate.SystemId1, system) _
                                    Then
                                    gate.SystemName1 = system.Name
                                Else
                                    Log($"Could not find name for solar system with id: {gate.SystemId1}")
                                End If
                            End If

                            If gates.ContainsKey(gate.SystemId2) Then
                                gate.SystemName2 = gates(gate.SystemId2).SystemName
                            Else
                                Dim system = CType(Nothing, SolarSystem)
                                If _
                                    _myCore.Browser.TryFind(Essence.Core.Enums.DataTables.SolarSystems, gate.SystemId2, system) _
                                    Then
                                    gate.SystemName2 = system.Name
                                Else
                                    Log($"Could not find name for solar system with id: {gate.SystemId2}")
                                End If
                            End If

                            'Save gate
                            If Not _gates.ContainsKey(gate.GateId1) Then
                                _gates.TryAdd(gate.GateId1, gate)
                            End If
                            If Not _gates.ContainsKey(gate.GateId2) Then
                                _gates.TryAdd(gate.GateId2, gate)
                            End If

                            ' Each system on either end gets a list of its connections. The first
                            ' record creates the list and later ones are appended unless Contains
                            ' already reports them.
                            If Not _systemGates.ContainsKey(gate.SystemId1) Then
                                _systemGates.TryAdd(gate.SystemId1, New List(Of GateCamp.TacticalGateInformation) From {gate})
                            Else
                                If Not _systemGates(gate.SystemId1).Contains(gate) Then
                                    _systemGates(gate.SystemId1).Add(gate)
                                End If
                            End If

                            If Not _systemGates.ContainsKey(gate.SystemId2) Then
                                _systemGates.TryAdd(gate.SystemId2, New List(Of GateCamp.TacticalGateInformation) From {gate})
                            Else
                                If Not _systemGates(gate.SystemId2).Contains(gate) Then
                                    _systemGates(gate.SystemId2).Add(gate)
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try

                    'Did the user press cancel? Reset and stop
                    If ct.IsCancellationRequested Then
                        SgProgressMessage = "Star gate information retrieval operation cancelled!"
                        SgCurrentValue = SgMaxValue
                        StargateOperationInProgress = False
                        Return False
                    End If
                Next
            Next

            Call Log($"Gathered information on {sgCount} star gates in {sw.ElapsedMilliseconds}ms!")
            SgProgressMessage =
                $"Gathered information on {sgCount} star gates in {Math.Round(sw.ElapsedMilliseconds / 1000R, 2)}s!"

            ' Saving runs on a thread-pool thread. The in-progress flag is cleared only after it
            ' completes, so the UI shows the operation as running until the data is written.
            Await Task.Run(Sub() SaveStargates())

            StargateOperationInProgress = False
            Return True
        End Function


        ''' <summary>
        ''' Pages through kills at one location within the configured window. Each kill is resolved
        ''' in full, optionally filtered, and its victim names are filled in. Returns the collected
        ''' list, which may be empty. Returns Nothing when retries ran out before any kill was kept,
        ''' so callers can tell a failure from a quiet gate.
        ''' </summary>
        Private Async Function RetrieveGateKills(ByVal gateId As Long) As Task(Of List(Of KillMail))
            Dim kills = New List(Of KillMail)
            Dim restClient = New Global.Services.zKillBoard.ZkbEndPoint()

            ' repeatCount is never reset after a good page, so the whole call allows exactly one
            ' retry. Any second failure, even on a later page, ends the loop.
            Dim repeatCount = 0
            Dim page = 1

            ' Example window: with GateKillsWithinHours = 24, StartTime is the current UTC time
            ' minus 24 hours.
            Do
                'Only load kills within the configured time span
                Dim response = Await restClient.GetKillMailsResponseAsync(
                    New Global.Services.zKillBoard.ZkbSettings With
                    {
                        .FetchType = Global.Services.zKillBoard.Enums.ZkbFetchTypeModifiers.LocationID,
                        .LocationId = gateId,
                        .StartTime = DateTime.UtcNow - TimeSpan.FromHours(_userSettings.GateKillsWithinHours),
                        .Page = page
                    }
                    )

                ' A response with ResponseData present but no Kills list is treated as a time-out.
                ' Otherwise a non-empty Errors list is treated as a rate limit.
                If Not response.Errors.Count = 0 OrElse response.ResponseData.Kills Is Nothing Then
                    'Most likely time-out
                    If (Not response.ResponseData Is Nothing) AndAlso response.ResponseData.Kills Is Nothing Then
                        ' The first failure waits five seconds and loops again for the same page.
                        ' Thread.Sleep blocks the current thread for that time rather than
                        ' yielding.
                        If Not repeatCount = 1 Then
                            Call Log($"zKillboard probably timed out since it didn't return any kills for gate {gateId} - retrying operation!")
                            SgProgressMessage = "zKillboard timed out - retrying in 5s..."
                            Thread.Sleep(5000)
                            repeatCount += 1
                        Else
                            Call Log($"zKillboard probably timed out since it didn't return any kills for gate {gateId} - cancelling operation!")
                            ' A partial list gathered from earlier pages is returned as is; only
                            ' an empty one becomes Nothing.
                            If kills.Count = 0 Then
                                kills = Nothing
                            End If
                            Exit Do
                        End If
                    ElseIf Not response.Errors.Count = 0 Then
                        If Not repeatCount = 1 Then
                            Call Log($"'{response.Errors(0).ErrorMessage}' processing gate {gateId} - retrying operation.")
                            SgProgressMessage = "Most likely zKillboard query limit reached - retrying in 5s..."
                            Thread.Sleep(5000)
                            repeatCount += 1
                        Else
                            Call Log($"'{response.Errors(0).ErrorMessage}' processing gate {gateId} - cancelling operation.")
                            If kills.Count = 0 Then
                                kills = Nothing
                            End If
                            Exit Do
                        End If
                    End If
                Else
                    'Protect from exotic kills..
                    For Each k In response.ResponseData.Kills
                        ' Kills the resolver cannot produce are skipped and do not count toward
                        ' the load limit.
                        Dim killmail = Await _killmailResolver.GetKillmail(k.KillId, k.Zkb.Hash, k.Zkb)
                        If killmail Is Nothing Then Continue For

                        'Run filer here - otherwise we'd need to obtain many costly IDs later on
                        If _userSettings.UseKillMailFilterForGateCamp Then
                            ' Filtering before the name lookup saves those requests for kills that
                            ' would be discarded anyway.
                            If NeedsKillMailToBeFiltered(killmail) Then Continue For
                        End If

                        'Load Name
                        Dim victimNames =
                                Await _nameResolver.GetAllNames(killmail.Victim.CharacterId, killmail.Victim.CorporationId,
                                                                              killmail.Victim.AllianceId, _logger)
                        killmail.Victim.CharacterName = victimNames.CharacterName
                        killmail.Victim.CorporationName = victimNames.CorporationName
                        killmail.Victim.AllianceName = victimNames.AllianceName

                        ' The cap is checked after the names are resolved, so with a limit of 10
                        ' the eleventh kill is still looked up before the loop exits with exactly
                        ' 10.
                        If kills.Count >= _userSettings.GateKillsMaxLoad Then
                            Exit Do
                        End If

                        ' The final-blow character id falls back to 0 when no attacker has
                        ' FinalBlow set or that attacker has no CharacterId.
                        kills.Add(New KillMail(killmail, _myCore, If(killmail.Attackers.FirstOrDefault(Function(a) a.FinalBlow)?.CharacterId, 0)))

                    Next

                    ' A page is treated as the last one when it holds fewer raw entries than the
                    ' limit, counting entries that were skipped or filtered. With a limit of 50
                    ' and a page of 30, the loop ends here.
                    If response.ResponseData.Kills.Count < _userSettings.GateKillsMaxLoad Then
                        Exit Do
                    End If
                    ' The next pass asks for the next page; a retry above asks for the same one.
                    page += 1
                End If
            Loop While kills.Count < _userSettings.GateKillsMaxLoad
            Return kills
        End Function

#End Region
    End Class

    ''' <summary>
    ''' These attributes let XmlSerializer write and read the listed derived types wherever an item
    ''' is declared as this base type.
    ''' </summary>
    <XmlInclude(GetType(TacticalSystemData))>
    <XmlInclude(GetType(TacticalGateData))>
    <XmlInclude(GetType(TacticalJumpBridgeData))>
    <XmlInclude(GetType(TacticalRouteData))>
    Public MustInherit Class TacticalMapItemDataBase
        Inherits NotifyPropertyChangedExtObject


        Public Property Id As Long
            Set(value As Long)
                ' Setters go through the base class SetProperty. The backing fields are Protected,
                ' so derived types and the constructor can assign them directly without going
                ' through the setter.
                SetProperty(_id, value)
            End Set
            Get
                Return _id
            End Get
        End Property
        Protected _id As Long

        Public Property ItemName As String
            Set(value As String)
                SetProperty(_itemName, value)
            End Set
            Get
                Return _itemName
            End Get
        End Property
        Protected _itemName As String

        Public Property X As Double
            Set(value As Double)
                SetProperty(_x, value)
            End Set
            Get
                Return _x
            End Get
        End Property
        Protected _x As Double

        Public Property Y As Double
            Set(value As Double)
                SetProperty(_y, value)
            End Set
            Get
                Return _y
            End Get
        End Property
        Protected _y As Double

        ''' <summary>
        ''' Read-only, yet XmlSerializer can still fill it while reading, because it adds items to
        ''' the existing list instead of replacing it.
        ''' </summary>
        Public ReadOnly Property Connections As List(Of TacticalConnection)
            Get
                Return _connections
            End Get
        End Property
        Protected _connections As New List(Of TacticalConnection)

        ''' <summary>
        ''' XmlSerializer picks this up by its ShouldSerialize naming pattern and leaves out the
        ''' Connections element when the list is empty.
        ''' </summary>
        Public Function ShouldSerializeConnections() As Boolean
            Return Not _connections.Count = 0
        End Function


        ''' <summary>
        ''' Each derived item decides for itself which of its points lies nearest the origin.
        ''' </summary>
        Public MustOverride Function GetPointClosestToOrigin() As Point

        ''' <summary>
        ''' A parameterless constructor is required for XmlSerializer to create instances.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies each ItemConnection into a new TacticalConnection holding the connected id and
        ''' the connection point. An empty list leaves Connections empty, and passing Nothing throws
        ''' in the loop.
        ''' </summary>
        Public Sub New(ByVal id As Long, ByVal n As String, ByVal x As Double, ByVal y As Double,
                           ByVal connections As List(Of ItemConnection))
            _id = id
            _x = x
            _y = y
            _itemName = n

            For Each connection In connections
                _connections.Add(
                    New TacticalConnection(
                        connection.ConnectedItemId, connection.ConnectionPoint
                        )
                    )
            Next
        End Sub
    End Class
End Namespace
