' Builds a list of per-system sovereignty records from ESI and declares the event-handler delegate
' signatures used by the partial Nigs class. The query runs in three phases on a thread-pool task.
' It fetches the faction list once, then the sovereignty map, then resolves each alliance and
' corporation id on first sight through dictionaries that live only for one call. Failures inside
' each phase are logged rather than rethrown. The caller receives whatever records were built:
' possibly none, or some with empty names.
Imports System.Data.Entity
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Threading
Imports Near.Core.Entities
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.EveVariant
Imports Near.ESI.Api
Imports Near.ESI.Model
Imports Near.Models
Imports Near.Models.TacticalMap
Imports Talmedor.Util
Imports Talmedor.Util.EventArguments

Namespace Core
    Partial Public Class Nigs
        Inherits NotifyPropertyChangedExtObject

        ''' <summary>
        ''' Delegate signatures for the class's events. Only ActiveCharacterChanged carries typed
        ''' arguments (the old and new NigsCharacter through PropertyChangedExtEventArgs); the rest
        ''' pass plain EventArgs.
        ''' </summary>
        Public Delegate Sub ActiveCharacterChangedEventHandler(sender As Object, e As PropertyChangedExtEventArgs(Of NigsCharacter))
        Public Delegate Sub AddKnownNameCompletedEventHandler(sender As Object, e As EventArgs)
        Public Delegate Sub LastActivityDbQueryCompletedEventHandler(sender As Object, e As EventArgs)
        Public Delegate Sub NewSessionLocationEventHandler(sender As Object, e As EventArgs)
        Public Delegate Sub SearchForCharacterCompletedEventHandler(sender As Object, e As EventArgs)
        Public Delegate Sub ShowNisEventHandler(sender As Object, e As EventArgs)

        ''' <summary>
        ''' Task.Run unwraps the async lambda, so the caller awaits a Task(Of List) directly, and
        ''' all ESI calls and name resolution run off the calling thread.
        ''' </summary>
        Private Function QueryEsiSovereignty() As Task(Of List(Of TacticalSystemStatisticsSovereignty))
            Return Task.Run(Async Function()
                                Dim result As New List(Of TacticalSystemStatisticsSovereignty)()
                                Dim lastModified As DateTime
                                ' Starts as an empty list rather than Nothing, so the count in the
                                ' log below and the lookup checks still work when the faction
                                ' request fails.
                                Dim factions As New List(Of GetUniverseFactions200Ok)

                                ' Caches scoped to this call. Many systems share one owner, so
                                ' each alliance or corporation is fetched once after a successful
                                ' response. An id whose fetch failed is never cached, so it is
                                ' requested again for every later system that names it.
                                Dim alliances As New Dictionary(Of Long, GetAlliancesAllianceIdOk)
                                Dim corporations As New Dictionary(Of Long, GetCorporationsCorporationIdOk)

                                Dim sw As New Stopwatch()
                                sw.Start()

                                ' The outer Try catches a failure while constructing the API
                                ' client, and the inner Try catches the request itself. Both only
                                ' log, so the sovereignty phase runs even without faction names.
                                Try
                                    Dim universeApi As New UniverseApi(EsiHelper.Config)
                                    Try
                                        Dim res = Await universeApi.GetUniverseFactionsAsyncWithHttpInfo()
                                        ' A non-200 status leaves factions as the empty list, and
                                        ' every record then gets an empty FactionName.
                                        If res.StatusCode <> 200 Then
                                            Log("Failed to query ESI for faction information.")
                                        Else
                                            factions = res.Data
                                        End If

                                        ' Runs after a non-200 response too, reporting a count of
                                        ' 0.
                                        Log($"Retrieved faction information ({factions.Count}) from ESI in {sw.ElapsedMilliseconds} ms.")
                                    Catch ex As Exception
                                        Log($"Failed to query ESI for faction information: {ex.Message}")
                                    End Try
                                Catch ex As Exception
                                    Log($"Failed to query ESI for faction information: {ex.Message}")
                                End Try

                                ' The sovereignty timing starts here. It includes every alliance
                                ' and corporation request made inside the loop below, not just the
                                ' map download.
                                sw.Restart()

                                Try
                                    Dim api As New SovereigntyApi(EsiHelper.Config)
                                    Try
                                        Dim res = Await api.GetSovereigntyMapAsyncWithHttpInfo()
                                        If res.StatusCode <> 200 Then
                                            Log("Failed to query ESI for sovereignty information.")
                                        Else
                                            lastModified = DateTime.MinValue
                                            ' Header names are compared case-insensitively and the
                                            ' first last-modified header wins. If it fails to
                                            ' parse, TryParse leaves lastModified at MinValue.
                                            For Each h As KeyValuePair(Of String, String) In res.Headers
                                                Select Case h.Key.ToLowerInvariant()
                                                    Case "last-modified"
                                                        DateTime.TryParse(h.Value, lastModified)
                                                        Exit For
                                                End Select
                                            Next

                                            ' Fallback when the header is absent or unparsable.
                                            ' Every record from this run shares one DataTime:
                                            ' either the server's Last-Modified value or the local
                                            ' time of this check.
                                            If lastModified = DateTime.MinValue Then
                                                lastModified = DateTime.Now
                                            End If

                                            ' One record per map entry, in the order returned. If
                                            ' an entry has no SystemId, .Value throws, and the
                                            ' inner Catch below returns only the records added
                                            ' before it.
                                            For Each item In res.Data
                                                Dim sovereignty As New TacticalSystemStatisticsSovereignty With
                                                  {
                                                      .SystemId = item.SystemId.Value,
                                                      .DataTime = lastModified,
                                                      .FactionId = IIf(item.FactionId.HasValue, item.FactionId, 0),
                                                      .AllianceId = IIf(item.AllianceId.HasValue, item.AllianceId, 0),
                                                      .CorporationId = IIf(item.CorporationId.HasValue, item.CorporationId, 0)
                                                  }

                                                ' Linear search of the faction list for each system.
                                                ' The name is empty when the id is 0, the faction
                                                ' list is empty, or no faction matches.
                                                If sovereignty.FactionId > 0 AndAlso factions IsNot Nothing AndAlso factions.Count > 0 Then
                                                    Dim faction = factions.FirstOrDefault(Function(f) f.FactionId = item.FactionId)
                                                    If faction IsNot Nothing Then
                                                        sovereignty.FactionName = faction.Name
                                                    Else
                                                        sovereignty.FactionName = String.Empty
                                                    End If
                                                Else
                                                    sovereignty.FactionName = String.Empty
                                                End If

                                                If sovereignty.AllianceId > 0 Then
                                                    ' Cache hit: name and ticker come from the response
                                                    ' fetched for an earlier system in this same run.
                                                    If alliances.ContainsKey(sovereignty.AllianceId) Then
                                                        sovereignty.AllianceName = alliances(sovereignty.AllianceId).Name
                                                        sovereignty.AllianceTicker = alliances(sovereignty.AllianceId).Ticker
                                                    Else
                                                        Try
                                                            Dim alliancesApi As New AllianceApi(EsiHelper.Config)
                                                            Try
                                                                ' Awaited inside the loop, so lookups are
                                                                ' sequential. A map with N distinct unseen alliances
                                                                ' costs N round trips before the method returns.
                                                                Dim response = Await alliancesApi.GetAlliancesAllianceIdAsyncWithHttpInfo(sovereignty.AllianceId)
                                                                If response.StatusCode <> 200 Then
                                                                    Log("Failed to query ESI for alliance information.")
                                                                Else
                                                                    ' Only a 200 response is cached. The ContainsKey
                                                                    ' check above guarantees the key is absent, so Add
                                                                    ' cannot hit a duplicate.
                                                                    alliances.Add(sovereignty.AllianceId, response.Data)
                                                                End If
                                                            Catch ex As Exception
                                                                Log($"Failed to query ESI for alliance information: {ex.Message}")
                                                            End Try
                                                        Catch ex As Exception
                                                            Log($"Failed to query ESI for alliance information: {ex.Message}")
                                                        End Try

                                                        ' Checks again after the fetch attempt, because the
                                                        ' cache only holds the id if the request succeeded.
                                                        ' On failure only the name is set to empty; the
                                                        ' ticker keeps the value it had when the record was
                                                        ' created.
                                                        If alliances.ContainsKey(sovereignty.AllianceId) Then
                                                            sovereignty.AllianceName = alliances(sovereignty.AllianceId).Name
                                                            sovereignty.AllianceTicker = alliances(sovereignty.AllianceId).Ticker
                                                        Else
                                                            sovereignty.AllianceName = String.Empty
                                                        End If
                                                    End If
                                                Else
                                                    ' Ticker is not assigned on this path either; only
                                                    ' the name is set to empty.
                                                    sovereignty.AllianceName = String.Empty
                                                End If

                                                If sovereignty.CorporationId > 0 Then
                                                    ' Same cache-then-fetch pattern as alliances, with
                                                    ' its own dictionary. An id that appears as both an
                                                    ' alliance and a corporation is therefore looked up
                                                    ' separately in each.
                                                    If corporations.ContainsKey(sovereignty.CorporationId) Then
                                                        sovereignty.CorporationName = corporations(sovereignty.CorporationId).Name
                                                        sovereignty.CorporationTicker = corporations(sovereignty.CorporationId).Ticker
                                                    Else
                                                        Try
                                                            Dim corporationApi As New CorporationApi(EsiHelper.Config)
                                                            Try
                                                                ' Sequential like the alliance lookup. Each distinct
                                                                ' corporation id adds one awaited request for its
                                                                ' first system, and another for every later system
                                                                ' if that request keeps failing.
                                                                Dim response = Await corporationApi.GetCorporationsCorporationIdAsyncWithHttpInfo(sovereignty.CorporationId)
                                                                If response.StatusCode <> 200 Then
                                                                    Log("Failed to query ESI for corporation information.")
                                                                Else
                                                                    corporations.Add(sovereignty.CorporationId, response.Data)
                                                                End If
                                                            Catch ex As Exception
                                                                Log($"Failed to query ESI for corporation information: {ex.Message}")
                                                            End Try
                                                        Catch ex As Exception
                                                            Log($"Failed to query ESI for corporation information: {ex.Message}")
                                                        End Try


                                                        ' As with alliances, a failed lookup leaves
                                                        ' CorporationName empty and the ticker unassigned.
                                                        ' The record is still added to the result.
                                                        If corporations.ContainsKey(sovereignty.CorporationId) Then
                                                            sovereignty.CorporationName = corporations(sovereignty.CorporationId).Name
                                                            sovereignty.CorporationTicker = corporations(sovereignty.CorporationId).Ticker
                                                        Else
                                                            sovereignty.CorporationName = String.Empty
                                                        End If
                                                    End If
                                                Else
                                                    sovereignty.CorporationName = String.Empty
                                                End If

                                                ' Each record is added even when some of its names
                                                ' could not be resolved, so the result keeps one
                                                ' entry per processed map item.
                                                result.Add(sovereignty)
                                            Next
                                        End If

                                        ' The elapsed time covers the map download plus all owner
                                        ' lookups. The count is 0 when the map request returned a
                                        ' non-200 status.
                                        Log($"Retrieved sovereignty information ({result.Count}) from ESI in {sw.ElapsedMilliseconds} ms.")
                                        Return result
                                    Catch ex As Exception
                                        ' Request or per-item failure: returns the records
                                        ' completed before the exception, which may be a partial
                                        ' list rather than an empty one.
                                        Log($"Failed to query ESI for sovereignty information: {ex.Message}")
                                        Return result
                                    End Try
                                Catch ex As Exception
                                    ' Reached only if constructing the SovereigntyApi client
                                    ' fails. In that case result is still empty.
                                    Log($"Failed to query ESI for sovereignty information: {ex.Message}")
                                    Return result
                                End Try
                            End Function)
        End Function
    End Class
End Namespace
