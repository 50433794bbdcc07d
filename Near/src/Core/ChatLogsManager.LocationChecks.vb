' Keeps listener characters' in-game positions current by polling the ESI location endpoint on a
' self-rescheduling timer, and records which characters the online endpoint reports as offline. A
' change to a listener's subscribed logs that yields an invalid log starts a fresh log search,
' after cancelling and awaiting any search already running. Each poll gathers eligible listeners,
' refreshes expired tokens, sends all requests together, then matches each response back to its
' listener by position. Located systems are passed to the intel manager. Both checks report
' failure by returning False instead of throwing, and the timer uses that result to back off.
Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Threading
Imports Essence.Core.Enums
Imports Essence.Tables.Map
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.NigsEntities
Imports Near.ESI.Api
Imports Near.ESI.Client
Imports Near.ESI.Model
Imports Talmedor.Util.EventArguments
Imports Talmedor.Util.FileIO.EventArguments
Imports Talmedor.Util.FileIO.FileUtility
Imports Near.Core.Entities.Enums
Imports Near.ESI

Namespace Core
Partial Public Class ChatLogsManager
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject

#Region "Log Search"

    ''' <summary>
    ''' Acts only when SubscribedLogs changed to a non-null value on a valid listener and the new
    ''' log info is Invalid; every other property change is ignored.
    ''' </summary>
    Private Async Sub _listeners_ListenerChanged(ByVal sender As Entities.Listener, ByVal e As PropertyChangedExtEventArgs(Of Entities.ChannelLogFileInfo)) Handles _listeners.ListenerChanged
        If e.PropertyName = NameOf(sender.SubscribedLogs) AndAlso e.NewValue IsNot Nothing AndAlso sender.IsListenerValid Then
            If e.NewValue.State = ChannelLogFileInfoStates.Invalid Then
                If _logSearchInProgress Then
                    Log($"Cancelling previous log search.")
                    ' Setting the flag asks the running search to stop, and WaitForCancel is
                    ' awaited on a pool thread so this UI-side handler is not blocked. The new
                    ' search begins only after that wait completes.
                    _cancelLogSearch = True
                    Await Task.Run(AddressOf WaitForCancel)
                End If

                Await DoLogSearch()
            End If
        End If
    End Sub

    Public Delegate Sub LogSearchCompleteEventHandler(ByVal sender As Object, ByVal e As LogSearchEventArgs)

#End Region

#Region "Log Analysis"

    Public Delegate Sub LogAnalysisInitializationEventHandler(ByVal sender As Object, ByVal e As LogAnalysisEventArgs)
    Public Delegate Sub LogAnalysisStartEventHandler(ByVal sender As Object, ByVal e As LogAnalysisEventArgs)
    Public Delegate Sub LogAnalyzedEventHandler(ByVal sender As Object, ByVal e As LogAnalysisEventArgs)
    Public Delegate Sub LogAnalysisCompleteEventHandler(ByVal sender As Object, ByVal e As LogAnalysisEventArgs)

#End Region

    Public Delegate Sub LogSearchStartEventHandler(ByVal sender As Object, ByVal e As LogSearchEventArgs)

    Public Delegate Sub LogSearchCancelledEventHandler(ByVal sender As Object, ByVal e As LogSearchEventArgs)

    Private Async Sub _locationCheckTimer_Tick(sender As Object, e As EventArgs) Handles _locationCheckTimer.Tick
        ' Stopping first keeps ticks from piling up while the awaited check is in flight; the
        ' timer is restarted at the end with the newly chosen interval.
        _locationCheckTimer.Stop()

        Dim hasError As Boolean = Not Await CheckLocations()

        If hasError Then
            ' The interval is computed before the count is incremented, so it grows by 5 seconds
            ' per consecutive failure and is capped at 30. Error counts 0, 1, 2, 3, 4, 5 give
            ' waits of 6, 11, 16, 21, 26 and 30 seconds.
            _locationCheckTimer.Interval = TimeSpan.FromSeconds(Math.Min(6 + 5 * _errorCount, 30))
            _errorCount += 1
        Else
            ' Any successful check returns to 6-second polling and clears the failure streak.
            _locationCheckTimer.Interval = TimeSpan.FromSeconds(6)
            _errorCount = 0
        End If

        _locationCheckTimer.Start()
    End Sub

    ''' <summary>
    ''' Checks the locations of listeners.
    ''' </summary>
    Private Async Function CheckLocations() As Task(Of Boolean)
        ' Returns True only if every queried listener got a 200 response carrying a solar system
        ' id. If no listener qualifies, nothing is sent and the result is True.
        Dim locationApi As New LocationApi(Models.EsiHelper.Config)
        ' t and listenersToCheck are appended in lockstep, and Task.WhenAll keeps input order, so
        ' response i belongs to listener i.
        Dim t As New List(Of Task(Of ApiResponse(Of GetCharactersCharacterIdLocationOk)))
        Dim listenersToCheck As New List(Of Entities.Listener)
        Dim hasError As Boolean = False

        Try
            For Each listener In _listeners.Listeners
                ' Unauthorized listeners, invalid listeners and listeners with no active channels
                ' are not polled.
                If Not listener.Authorization.IsAuthorized Then Continue For
                If Not listener.IsListenerValid Then Continue For
                If Not listener.HasActiveChannels Then Continue For

                If listener.Authorization.HasExpired Then
                    ' A failed token refresh only skips this listener; it does not mark the check
                    ' as failed.
                    If Not Await listener.RefreshToken(250) Then
                        Log($"Location check - Could not refresh authorization token for '{listener.CharacterName}'.")
                        Continue For
                    End If
                End If

                t.Add(
                    locationApi.GetCharactersCharacterIdLocationAsyncWithHttpInfo(listener.CharacterId, Nothing, Nothing,
                                                                                      listener.Authorization.
                                                                                      AccessToken.
                                                                                      AccessToken))
                listenersToCheck.Add(listener)
            Next

            ' If any request faults, WhenAll rethrows and the catch below turns the whole check
            ' into a failure, discarding the responses that did succeed.
            Dim responses As IEnumerable(Of ApiResponse(Of GetCharactersCharacterIdLocationOk)) = Await Task.WhenAll(t)

            For i As Integer = 0 To responses.Count - 1
                Dim response As ApiResponse(Of GetCharactersCharacterIdLocationOk) = responses(i)
                If response.StatusCode <> 200 Then
                    Log($"Location check completed with error status {response.StatusCode} for '{listenersToCheck(
                           i).CharacterName}'.")
                    hasError = True
                Else
                    Dim thisListener As Entities.Listener
                    Dim system As SolarSystem
                    ' A 200 response without a system id still counts as an error, so the timer
                    ' backs off.
                    If response.Data Is Nothing OrElse Not response.Data.SolarSystemId.HasValue Then
                        Log($"Location check didn't find a location for '{listenersToCheck(
                                i).CharacterName}'.")
                        hasError = True
                    Else
                        thisListener = listenersToCheck(i)
                        system = Nothing
                        ' An id not found in the SolarSystems table is skipped silently and is not
                        ' treated as an error.
                        If _myCore.Browser.TryFind(DataTables.SolarSystems, response.Data.SolarSystemId.Value, system) Then

                            ' Only the active listener moves the local channel. Every located
                            ' listener gets a position update flagged with whether it is the
                            ' active one.
                            If thisListener Is _listeners.ActiveListener Then
                                _intelMngr.ChangeLocal(system, thisListener)
                            End If

                            _intelMngr.UpdateCharacterPosition(New Models.CharacterPosition(system.Name, thisListener.CharacterName, thisListener Is _listeners.ActiveListener))
                        End If
                    End If

                End If
            Next

            Return Not hasError

        Catch ex As Exception
            ' Exceptions are logged and reported as False so the timer's backoff applies.
            Log($"Location check failed: {ex.Message}")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Follows the same gather, refresh, send and pair-by-index pattern as CheckLocations, but does
    ''' not require active channels. It returns True only if every response carried an online
    ''' status.
    ''' </summary>
    Private Async Function CheckOnlineStatus() As Task(Of Boolean)
        Dim locationApi As New LocationApi(Models.EsiHelper.Config)
        Dim t As New List(Of Task(Of ApiResponse(Of GetCharactersCharacterIdOnlineOk)))
        Dim listenersToCheck As New List(Of Entities.Listener)
        Dim hasError As Boolean = False

        Try
            For Each listener In _listeners.Listeners
                If Not listener.Authorization.IsAuthorized Then Continue For
                If Not listener.IsListenerValid Then Continue For

                ' Characters already recorded offline are not queried again. This method only adds
                ' to _offlineMembers and never removes entries.
                If _offlineMembers.ContainsKey(listener.CharacterName) Then Continue For

                If listener.Authorization.HasExpired Then
                    If Not Await listener.RefreshToken(250) Then
                        Log($"Online check - Could not refresh authorization token for '{listener.CharacterName}'.")
                        Continue For
                    End If
                End If

                t.Add(
                    locationApi.GetCharactersCharacterIdOnlineAsyncWithHttpInfo(listener.CharacterId, Nothing, Nothing,
                                                                                    listener.Authorization.
                                                                                    AccessToken.
                                                                                    AccessToken))
                listenersToCheck.Add(listener)
            Next

            Dim responses As IEnumerable(Of ApiResponse(Of GetCharactersCharacterIdOnlineOk)) = Await Task.WhenAll(t)

            For i As Integer = 0 To responses.Count - 1
                Dim response As ApiResponse(Of GetCharactersCharacterIdOnlineOk) = responses(i)
                If response.StatusCode <> 200 Then
                    Log($"Online check completed with error status {response.StatusCode} for '{listenersToCheck(
                           i).CharacterName}'.")
                    hasError = True
                Else
                    Dim thisListener As Entities.Listener
                    If response.Data Is Nothing OrElse Not response.Data.Online.HasValue Then
                        Log($"Online check didn't find a status for '{listenersToCheck(
                               i).CharacterName}'.")
                        hasError = True
                    Else
                        thisListener = listenersToCheck(i)
                        ' Only a definite False records the character. TryAdd leaves any existing
                        ' entry under the same name unchanged.
                        If response.Data.Online.Value = False Then
                            _offlineMembers.TryAdd(thisListener.CharacterName, thisListener)
                        End If
                    End If

                End If
            Next

            Return Not hasError

        Catch ex As Exception
            ' Any exception ends the check as a failure, and results gathered before it are not
            ' reported.
            Log($"Online check failed: {ex.Message}")
            Return False
        End Try
    End Function
End Class
End Namespace
