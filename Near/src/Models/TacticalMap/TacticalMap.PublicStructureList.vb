' Builds and refreshes the collection of public structures in `_publicStructures` and starts the
' gate camp check. `UpdatePublicStructureList` first waits for the listener manager and data core
' to be ready and picks an authorized listener. It then queries the universe structures endpoint
' for each unknown ID and appends the results in one batch. `RemoveOldStructures` drops stored
' structures whose IDs are no longer in the given list. Both methods report through the shared
' `StructuresProgressMessage` and `Ps*` progress properties and honour the same optional
' cancellation token. `StartGateCampCheckInternal` cancels any check still running before starting
' a new one with a fresh token source.
Imports System.Net.Http
Imports System.ServiceModel
Imports System.Threading
Imports Near.Models.NearUi
Imports Near.Services.Core.Models.ESI.Universe
Imports System.Windows
Imports Essence.Core
Imports Essence.Tables.Map
Imports Essence.Tables.Inventory
Imports Near.Core.Entities
Imports Near.Core
Imports Near.ESI.Api
Imports Near.ESI.Client
Imports Near.Util
Imports Near.Views.Base
Imports Talmedor.Module
Imports Talmedor.Util
Imports System.Threading.Thread
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers

Namespace Models.TacticalMap
Partial Public Class TacticalMap
    Inherits NotifyPropertyChangedExtObject

#Region "Public Structures List"

    Private Async Function UpdatePublicStructureList(data As List(Of Long?),
                                                     Optional ct As CancellationToken = Nothing) As Task(Of Long)
        ' Times the whole update for the summary log written just before the final return.
        Dim persistentSw As New Stopwatch
        persistentSw.Start()
        ' One API client is built from the shared ESI config and reused for every structure
        ' request in the loop.
        Dim api As New UniverseApi(EsiHelper.Config)
        If _nearManager.Listeners Is Nothing OrElse Not _nearManager.Listeners.Initialized OrElse
           _nearManager.Listeners.ValidListenersView Is Nothing Then
            ' Blocks the current thread for up to 30 × 250 ms = 7.5 s, polling until the listener
            ' manager reports `Initialized`.
            For i = 0 To 29
                Sleep(250)
                If _nearManager.Listeners IsNot Nothing AndAlso _nearManager.Listeners.Initialized Then
                    Exit For
                End If
            Next
            ' The valid-listeners view is checked again here because the wait loop above only
            ' watched `Initialized`.
            If _nearManager.Listeners Is Nothing OrElse Not _nearManager.Listeners.Initialized OrElse
               _nearManager.Listeners.ValidListenersView Is Nothing Then
                Log("Could not create public structures update list because the listener manager isn't loaded yet.")
                Return 0
            End If
        End If
        If _nearManager.Core Is Nothing OrElse _nearManager.Core.ModificationInProgress Then
            ' Waits up to another 7.5 s for core modification to end. After the wait, a missing
            ' CacheManager or core, or a modification still in progress, stops the update.
            For i = 0 To 29
                Sleep(250)
                If _nearManager.Core IsNot Nothing AndAlso Not _nearManager.Core.ModificationInProgress Then
                    Exit For
                End If
            Next
            If _nearManager.CacheManager Is Nothing OrElse _nearManager.Core Is Nothing OrElse
               _nearManager.Core.ModificationInProgress Then
                Log("Could not create public structures update list as the data core isn't loaded yet.")
                Return 0
            End If
        End If
        Dim listener As Listener = Nothing
        Dim activeListener As Listener = _nearManager.Listeners.ActiveListener
        ' Only a thrown exception causes another pass, up to six in all, and the sixth failure
        ' returns 0. Finding no authorized listener returns at once.
        For a = 0 To 5
            Try
                ' The active listener is preferred if it is valid and authorized; otherwise the
                ' first authorized listener in the valid view is used.
                If activeListener IsNot Nothing AndAlso activeListener.IsListenerValid AndAlso activeListener.Authorization.IsAuthorized Then
                    listener = activeListener
                End If
                If listener Is Nothing Then
                    For Each l As Listener In _nearManager.Listeners.ValidListenersView
                        If l.Authorization.IsAuthorized Then
                            listener = l
                            Exit For
                        End If
                    Next
                End If
                If listener Is Nothing Then
                    Log("Could not create public structures update list because no authorized listener could be found.")
                    Return 0
                Else
                    Exit For
                End If
            Catch ex As Exception
                Log($"Could not create public structures update list: {ex.Message}")
                If a = 5 Then Return 0
            End Try
        Next
        ' Exceptions while refreshing are only logged, and the update goes on with the listener as
        ' it is.
        Try
            If listener.Authorization.HasExpired Then
                StructuresProgressMessage =
                    $"Refreshing authorization for '{listener.CharacterName}'..."
                Log($"Refreshing authorization for '{listener.CharacterName}'...")
                Dim refreshResult = Await listener.RefreshToken
                If Not refreshResult Then
                    Log(
                        $"Could not create public structures update list because something went wrong trying to refresh the access token of the listener '{listener.CharacterName}'.")
                    Return 0
                Else
                    StructuresProgressMessage =
                        "Re-authorization complete, delaying..."
                    ' Waits 5 s after a successful token refresh before any structure is queried.
                    Await Task.Delay(5000)
                End If
            End If
        Catch e As Exception
            Log(
                $"Authorization exception: {e.Message}")
        End Try
        'OK, get the info from the list
        Dim eligibleStructures As New List(Of StructureInfo)
        ' The maximum counts every entry, null IDs included. Null entries advance the bar but are
        ' otherwise skipped.
        PsProgressBarIndeterminate = False
        PsMaxValue = data.Count
        For Each structureId In data
            ' The message is built before the increment, so it shows the count of items already
            ' passed rather than this one.
            StructuresProgressMessage =
                $"Processing structure: {structureId} - {PsCurrentValue} / {data.Count}"
            PsCurrentValue += 1
            If structureId IsNot Nothing Then
                Try
                    ' The token is checked again for each structure, since a long list can outlast
                    ' it. A failed refresh returns 0 without adding the structures gathered so
                    ' far.
                    If listener.Authorization.HasExpired Then
                        StructuresProgressMessage =
                            $"Refreshing authorization for '{listener.CharacterName}'..."
                        Log($"Refreshing authorization for '{listener.CharacterName}'...")
                        Dim refreshResult = Await listener.RefreshToken
                        If Not refreshResult Then
                            Log(
                                $"Could not create public structures update list because something went wrong trying to refresh the access token of the listener '{listener.CharacterName}'.")
                            Return 0
                        Else
                            StructuresProgressMessage =
                                "Re-authorization complete, delaying..."
                            Await Task.Delay(5000)
                        End If
                    End If
                Catch e As Exception
                    Log(
                            $"Authorization exception: {e.Message}")
                End Try
                ' Passing no token compares equal to Nothing and skips this check. On cancellation
                ' the structures found so far are still appended, and their count is returned.
                If ct <> Nothing AndAlso ct.IsCancellationRequested Then
                    If eligibleStructures.Count > 0 Then _publicStructures.AddRange(eligibleStructures)
                    StructuresProgressMessage = "Operation cancelled!"
                    Return eligibleStructures.Count
                End If
                ' IDs already stored in `_publicStructures` fall into the empty branch, so no
                ' request is sent for them.
                If _publicStructures.FirstOrDefault(Function(x) x.StructureId = structureId) IsNot Nothing Then
                Else
                    Dim response As ApiResponse(Of Near.ESI.Model.GetUniverseStructuresStructureIdOk) = Nothing
                    Try
                        ' The request is sent only with an authorized listener and an access
                        ' token. Otherwise `response` stays Nothing and the authorization warning
                        ' below is logged.
                        If listener.Authorization.IsAuthorized AndAlso
                           listener.Authorization IsNot Nothing AndAlso
                           listener.Authorization.AccessToken IsNot Nothing Then
                            If listener.Authorization.HasExpired Then
                                Await listener.RefreshToken()
                            End If
                            response =
                                    Await _
                                        api.GetUniverseStructuresStructureIdAsyncWithHttpInfo(
                                            structureId, Nothing, Nothing,
                                            listener.Authorization.AccessToken.AccessToken)
                        End If
                    Catch ex As Exception
                        Log(
                            $"Public Structure ID ({structureId}) query response error: '{ex.Message}'")
                    End Try
                    ' A missing response or a 403 logs the warning. Any status other than 200 adds
                    ' nothing.
                    If response Is Nothing OrElse response.StatusCode = 403 Then
                        Log($"The listener '{listener.CharacterName}' might be wrongly authorized.")
                    ElseIf response IsNot Nothing AndAlso response.StatusCode = 200 Then
                        Dim solarSystemSource As SolarSystem = Nothing
                        Dim solarSystemName As String = String.Empty
                        Dim type As ProductType = Nothing
                        Dim typeName As String = String.Empty
                        ' Names are looked up in the core's SolarSystems and ProductTypes tables.
                        ' A miss leaves the name empty but the structure is still added.
                        If _nearManager.Core.Browser.TryFind(Essence.Core.Enums.DataTables.SolarSystems,
                                                             response.Data.SolarSystemId, solarSystemSource) Then
                            solarSystemName = solarSystemSource.Name
                        Else
                            Log($"Could not find solar system with id '{response.Data.SolarSystemId}'.")
                        End If
                        If _nearManager.Core.Browser.TryFind(Essence.Core.Enums.DataTables.ProductTypes, response.Data.TypeId,
                                                             type) Then
                            typeName = type.Name
                        Else
                            Log($"Could not find type with id '{response.Data.TypeId}'.")
                        End If
                        eligibleStructures.Add(
                                New StructureInfo _
                                    With {.StructureId = structureId,
                                          .Name = response.Data.Name,
                                          .SolarSystemId = response.Data.SolarSystemId,
                                          .TypeId = response.Data.TypeId,
                                          .Position =
                                                    New Vector3 _
                                                        With {.X = response.Data.Position.X,
                                                              .Y = response.Data.Position.Y,
                                                              .Z = response.Data.Position.Z},
                                          .SolarSystemName = solarSystemName, .TypeName = typeName,
                                          .IsPublic = True})
                    End If
                End If
            End If
        Next
        ' Results go into the shared collection in one batch at the end. For example, 5 IDs with 2
        ' already known and 3 answered with 200 add 3 and return 3.
        If eligibleStructures.Count > 0 Then _publicStructures.AddRange(eligibleStructures)
        Log($"Updated the public structures list with {eligibleStructures.Count} in {persistentSw.ElapsedMilliseconds}ms.")
        Return eligibleStructures.Count
    End Function

    Private Function RemoveOldStructures(data As List(Of Long?),
                                         Optional ct As CancellationToken = Nothing) As Task(Of Long)
        ' Runs on the thread pool and returns the number of entries removed.
        Return Task.Run(
            Function() As Long
                ' Entries are collected first and removed after the loop, so `_publicStructures`
                ' is not changed while it is being enumerated.
                Dim toRemove As New List(Of StructureInfo)
                PsProgressBarIndeterminate = True
                StructuresProgressMessage = "Removing old items"
                For Each structureInfo As StructureInfo In _publicStructures
                    ' On cancellation the entries already marked are still removed, and their
                    ' count is returned.
                    If ct <> Nothing AndAlso ct.IsCancellationRequested Then
                        If toRemove.Count > 0 Then _publicStructures.RemoveRange(toRemove)
                        StructuresProgressMessage = "Operation cancelled!"
                        Return toRemove.Count
                    End If
                    ' An entry is removed when its ID is absent from `data`. For example, with
                    ' `data` {1, 2} and stored IDs 1, 2 and 3, only 3 is removed and 1 is
                    ' returned.
                    If Not data.Contains(structureInfo.StructureId) Then
                        toRemove.Add(structureInfo)
                    End If
                Next
                If toRemove.Count > 0 Then _publicStructures.RemoveRange(toRemove)
                PsProgressBarIndeterminate = False
                ' Fills the bar to the maximum set by the previous update, marking the run as
                ' finished.
                PsCurrentValue = PsMaxValue
                StructuresProgressMessage = $"Removed {toRemove.Count} old public structures!"
                Return toRemove.Count
            End Function)
    End Function

#End Region

    Private Sub StartGateCampCheckInternal()
        ' Nothing starts when the feature is disabled. The started task is not awaited here, so
        ' the caller returns at once.
        If _userSettings.IsGateCampFeatureEnabled Then
            Dim check = Task.Run(
                Async Function()
                    ' A check still running is cancelled, then the flag is polled for up to 300 ×
                    ' 50 ms = 15 s. If it never clears, no new check starts and False is returned.
                    If _gateCampCheckInProgress AndAlso _ctGates IsNot Nothing Then
                        _ctGates.Cancel(False)
                        For i = 0 To 299
                            Sleep(50)
                            If Not _gateCampCheckInProgress Then Exit For
                        Next
                        If _gateCampCheckInProgress Then
                            Log(
                            "Gate camp check cancelled as the previous gate camp did not respond to cancellation!")
                            Return False
                        End If
                    End If
                    ' Awaiting an empty dispatcher call waits until the UI thread has processed it
                    ' before the new check begins.
                    Await Application.Current.Dispatcher.BeginInvoke(
                        Sub()
                        End Sub)
                    Log("Starting gate camp check...")
                    ' A fresh token source per run lets the next call cancel this run through
                    ' `_ctGates`.
                    _ctGates = New CancellationTokenSource
                    Dim success = Await StartGateCampCheck(_ctGates.Token)
                    ' Once the check returns, the stop commands and the timer reset run on the UI
                    ' thread, whatever the result.
                    Await Application.Current.Dispatcher.BeginInvoke(
                        Sub()
                            StopKillCheck.Execute(Nothing, Nothing)
                            StopGateCampCheck.Execute(Nothing, Nothing)
                            ResetGateCampTimer()
                        End Sub)
                    Return success
                End Function)
        End If
    End Sub

End Class
End Namespace
