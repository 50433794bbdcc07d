' Handles the tactical map's structure and stargate commands and its start-up, as one part of the
' TacticalMap class. The two public-structure commands follow the same sequence: stop the
' structures reset timer, put a new token source in the shared _ct field, await
' RetrievePublicStructureInfo, restart the timer, then call
' StartUpdateTacticalMapStructures(False). Adding the current private structure asks ESI for the
' active character's location and then for that structure. It resolves the system and type names
' from local tables, fills NewPrivateStructure and passes it to
' AddPrivateStructureCommand_Execute. Initialize stores the managers those commands rely on, and
' in release builds it also loads the saved private structures and fetches the public ones.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Net
Imports System.Threading
Imports System.Windows.Controls
Imports Essence.Core.Interfaces
Imports Essence.Tables.Map
Imports Near.Core.Time
Imports Near.Models.TacticalMap.GateCamp
Imports Near.Services.Core.Helpers
Imports Near.Services.Core.Interfaces
Imports Near.Services.Core.Models.ESI.Death
Imports Near.Services.Core.Models.ESI.Universe
Imports Near.Services.Core.Models.Map
Imports Talmedor.Attributes.Lookups
Imports Talmedor.Collections
Imports Talmedor.Controls.ControlHelpers
Imports Talmedor.Converters
Imports Talmedor.Helpers
Imports Talmedor.Util
Imports Essence.Tables.Inventory
Imports Essence.Tables.Universe
Imports Near.Core.Entities
Imports Near.Services.Core.Models.ESI.Character
Imports Near.Models.Evictions
Imports Near.Specifics.WpfLibrary
Imports Near.Core.Configuration
Imports Near.Services.Core.Models.ESI
Imports Near.Helpers
Imports Essence.Tables.Inventory.Interfaces
Imports Essence.Tables.Universe.Attributes
Imports Essence.Tables.Universe.Enums.UniverseNames
Imports Near.ESI.Model
Imports Near.ESI.Client
Imports Near.ESI.Api
Imports Near.Services.Common.Helpers
Imports Near.Services.Common.Models.ESI.Search

Namespace Models.TacticalMap
Partial Public Class TacticalMap
    Inherits NotifyPropertyChangedExtObject

#Region "Fields"



#End Region

#Region "Commands"

    Private Async Sub RefreshPublicStructuresCommand_Execute()

        ' The reset timer stays stopped while the retrieval is awaited and is started again only
        ' after it finishes.
        If _resetStructuresUserInterfaceTimer IsNot Nothing Then _resetStructuresUserInterfaceTimer.Stop()

        ' Each run gets its own token source, which replaces the one a previous run left in the
        ' shared _ct field.
        _ct = New CancellationTokenSource()

        ' The only difference from the recreate command is in these two flags: True, False here
        ' and False, True there.
        Await RetrievePublicStructureInfo(_ct.Token, True, False)

        _resetStructuresUserInterfaceTimer.Start()

        StartUpdateTacticalMapStructures(False)

    End Sub

    Private Async Sub RecreatePublicStructuresCommand_Execute()

        ' The recreate command calls StartUpdateTacticalMapStructures twice, with True before the
        ' retrieval and with False after it.
        StartUpdateTacticalMapStructures(True)

        If _resetStructuresUserInterfaceTimer IsNot Nothing Then _resetStructuresUserInterfaceTimer.Stop()

        _ct = New CancellationTokenSource()

        Await RetrievePublicStructureInfo(_ct.Token, False, True)

        _resetStructuresUserInterfaceTimer.Start()

        StartUpdateTacticalMapStructures(False)

    End Sub

    Private Async Sub AddCurrentPrivateStructureCommand_Execute()

        Dim listener = _nearManager.Listeners.ActiveListener

        ' With no active listener there is no character to query, so the command does nothing.
        If listener Is Nothing Then Exit Sub

        'Shouldn't occur, but just in case
        If listener.Authorization.HasExpired = True Then

            ' If the refresh fails, the command stops, because both ESI calls below need this
            ' listener's access token.
            Dim success = Await listener.RefreshToken(250)

            If success = False Then

                Log(String.Format("Could not refresh authorization token for '{0}' to get " &
                                                    "current structure info.",
                                                    listener.CharacterName))

                Exit Sub
            End If

        End If

        Try

            'Use ESI and the character's location API to get the citadel info
            Dim locationApi As New LocationApi(EsiHelper.Config)
            ' The character id is narrowed with CInt, and the listener's bearer token authorizes
            ' the location request.
            Dim location As ApiResponse(Of GetCharactersCharacterIdLocationOk) = Await locationApi.GetCharactersCharacterIdLocationAsyncWithHttpInfo(CInt(listener.CharacterId),
                                                             Nothing, Nothing, listener.Authorization.AccessToken.AccessToken)

            ' Any status other than 200 ends the command after the failure is logged.
            If location.StatusCode <> 200 Then

                Log(String.Format("Get current location info for '{0}' failed!",
                                  listener.CharacterName))

                Exit Sub
            End If

            ' This station check has to run before the deep-space check, because a station
            ' location also matches the deep-space condition (no structure id and a nonzero
            ' system).
            If location.Data.StructureId.GetValueOrDefault() = 0 AndAlso
               location.Data.SolarSystemId <> 0 AndAlso
               location.Data.StationId <> 0 Then

                Log(String.Format("Get current location info for '{0}' - character is in a station!",
                                  listener.CharacterName))

                Exit Sub
            End If

            ' For example, structure id Nothing, system 30000142 and station 0 is reported as deep
            ' space. When the system id is 0, neither check applies and execution continues.
            If location.Data.StructureId.GetValueOrDefault() = 0 AndAlso
               location.Data.SolarSystemId <> 0 Then

                Log(String.Format("Get current location info for '{0}' - character is in deep space!",
                                  listener.CharacterName))

                Exit Sub
            End If

            Dim solarSystem As SolarSystem = Nothing

            ' The system is looked up in the local table only to get its name. A miss clears the
            ' private-structure values before exiting.
            If _myCore.Browser.TryFind(Essence.Core.Enums.DataTables.SolarSystems,
                                       location.Data.SolarSystemId,
                                       solarSystem) = False Then

                Log(String.Format("Get current location info for '{0}' - could not find solar system: {1}!",
                                  listener.CharacterName, location.Data.SolarSystemId))

                ResetPrivateStructureValues()

                Exit Sub
            End If

            'Shouldn't occur, but just in case
            If listener.Authorization.HasExpired = True Then

                ' The token is checked again because time has passed during the awaited location
                ' call.
                Dim success = Await listener.RefreshToken(250)

                If success = False Then

                    Log(String.Format("Could not refresh authorization token for '{0}' to get " &
                                                        "current structure info.",
                                                        listener.CharacterName))

                    Exit Sub
                End If

            End If

            Dim universeApi As New UniverseApi(EsiHelper.Config)
            ' This is called only when the location reported a nonzero structure id, and it
            ' returns that structure's name, type, system and position.
            Dim universeStructure = Await universeApi.GetUniverseStructuresStructureIdAsyncWithHttpInfo(location.Data.StructureId,
                                                             Nothing, Nothing, listener.Authorization.AccessToken.AccessToken)

            If universeStructure.StatusCode <> 200 Then

                Log(String.Format("Get current structure info for '{0}' failed!",
                                  listener.CharacterName))

                Exit Sub
            End If

            Dim myType As ProductType = Nothing

            ' A type id with no match in the local table clears the private-structure values, the
            ' same as a missing system.
            If _myCore.Browser.TryFind(Essence.Core.Enums.DataTables.ProductTypes,
                                       universeStructure.Data.TypeId,
                                       myType) = False Then

                Log(String.Format("Get current structure info for '{0}' - could not find type: {1}!",
                                  listener.CharacterName, universeStructure.Data.TypeId))

                ResetPrivateStructureValues()

                Exit Sub
            End If

            ' The id is taken from the location response and the other fields from the structure
            ' response. Each nullable value is read with .Value, and IsPublic is set to False to
            ' mark the entry as private.
            NewPrivateStructure = New Services.Core.Models.ESI.Universe.StructureInfo With {
                .StructureId = location.Data.StructureId.Value,
                .Name = universeStructure.Data.Name,
                .SolarSystemId = universeStructure.Data.SolarSystemId.Value,
                .TypeId = universeStructure.Data.TypeId.Value,
                .Position = New Vector3 With {
                    .X = universeStructure.Data.Position.X.Value,
                    .Y = universeStructure.Data.Position.Y.Value,
                    .Z = universeStructure.Data.Position.Z.Value
                },
                .SolarSystemName = solarSystem.Name,
                .TypeName = myType.Name,
                .IsPublic = False
            }

            ' Adding the structure is left to the general add command, which picks up
            ' NewPrivateStructure.
            AddPrivateStructureCommand_Execute()

        Catch ex As Exception

            ' Only the exception message is logged. Because this is an Async Sub, the error is not
            ' passed on to the caller.
            Log(String.Format("Get current structure info exception: {0}.",
                              ex.Message))

        End Try

    End Sub

#End Region

    Private Sub SaveStargates()

        Dim gatesAsList = New List(Of TacticalGateInformation)

        ' ToList takes a snapshot of the dictionary values, so later changes to _gates do not
        ' affect this loop.
        For Each gate In _gates.Values.ToList

            ' Contains compares with Equals, so gates that are equal are saved only once.
            If gatesAsList.Contains(gate) = False Then _
            gatesAsList.Add(gate)
        Next

        SaveStargateInformationList(gatesAsList)

    End Sub

    Private Async Sub RetrieveStargateInformationCommand_Execute()

        If _resetStargateUserInterfaceTimer IsNot Nothing Then _resetStargateUserInterfaceTimer.Stop()

        _ctGates = New CancellationTokenSource()

        ' Gate retrieval runs on a thread-pool thread. It receives the token from the new _ctGates
        ' source, and the reset timer restarts only after it finishes.
        Await Task.Run(Async Function() Await RetrieveGateInformation(_ctGates.Token))

        _resetStargateUserInterfaceTimer.Start()

    End Sub

    Public Async Sub Initialize(intelMngr As Core.IntelManager, nearManager As Core.NearManager)

        _intelMngr = intelMngr
        ' In debug builds everything below is compiled out, so only these two managers are stored.
        _nearManager = nearManager

#If DEBUG = False Then
        ' Loading the saved structures runs off the calling thread. Initialize is an Async Sub, so
        ' callers cannot await it.
        Dim loadedStructures = Await Task.Run(AddressOf LoadPrivateStructures)

        ' The collection is created through the property only when the field is still Nothing, so
        ' any existing entries are kept.
        If _privateStructures Is Nothing Then _
        PrivateStructures = New ThreadSafeObservableCollection(Of Services.Core.Models.ESI.Universe.StructureInfo)

        ' A missing load result or a missing list inside it adds nothing.
        If loadedStructures IsNot Nothing AndAlso
           loadedStructures.StructureInfos IsNot Nothing Then

            _privateStructures.AddRange(loadedStructures.StructureInfos)

        End If

        _ct = New CancellationTokenSource()

        ' Both flags are False at start-up, unlike either command.
        Await RetrievePublicStructureInfo(_ct.Token, False, False)

        _resetStructuresUserInterfaceTimer.Start()
#End If

    End Sub


End Class
End Namespace
