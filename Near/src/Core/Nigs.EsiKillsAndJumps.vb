' Fetches per-system kill and jump statistics from the ESI universe endpoints and turns them into
' the tactical-map statistics models, each stamped with the response's Last-Modified time. Both
' functions take the same path: run on a pool thread, call the API, read the headers, map the
' records, then create a new DispatcherTimer on the UI dispatcher whose interval follows the
' Expires header. Each function owns one timer field, which it replaces rather than reuses.
' Callers await the returned task and get the list, which is empty when the request or its status
' failed.
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports Near.Models
Imports Near.Models.TacticalMap

Namespace Core
Partial Public Class Nigs
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject


    ''' <summary>
    ''' Task.Run with an Async lambda yields a task of the list itself, so the HTTP wait and the
    ''' mapping stay off the calling thread. Request errors are logged and the list is still
    ''' returned.
    ''' </summary>
    Friend Function QueryEsiKills() As Task(Of List(Of TacticalSystemStatisticsKills))
        Return Task.Run(Async Function()
                            Dim kills As New List(Of TacticalSystemStatisticsKills)
                            ' The stopwatch is read only when logging success, so it covers the
                            ' request, the mapping and the dispatcher round trip.
                            Dim sw = New Stopwatch
                            sw.Start()
                            Try
                                ' Errors in creating the client land in the outer handler, which
                                ' only logs, so no re-query timer is created in that case.
                                Dim api As New ESI.Api.UniverseApi(EsiHelper.Config)
                                Try
                                    ' The WithHttpInfo variant returns the status code and headers
                                    ' along with the data, and the timing logic below depends on
                                    ' both.
                                    Dim killsResponse = Await api.GetUniverseSystemKillsAsyncWithHttpInfo(Nothing, Nothing)
                                    ' Any other status leaves the list empty, but the Expires
                                    ' header is still read so the timer follows the server's
                                    ' schedule.
                                    If killsResponse.StatusCode = 200 Then
                                        Dim lastModified As DateTime = Nothing                ' Last evaluation of data into Near's data structure
                                        ' The header name is lowercased so any casing matches, and
                                        ' the first match wins.
                                        For Each h In killsResponse.Headers
                                            If h.Key.ToLowerInvariant = "last-modified" Then
                                                Date.TryParse(
                                                        h.Value,
                                                        lastModified)
                                                Exit For
                                            End If
                                        Next
                                        ' A DateTime of Nothing is DateTime.MinValue, and TryParse
                                        ' also leaves MinValue when it fails, so this catches both
                                        ' a missing and an unparsable header and falls back to the
                                        ' local current time.
                                        If lastModified = Nothing Then
                                            lastModified = Date.Now
                                        End If
                                        ' Each nullable field is read with .Value, so a record
                                        ' missing one throws. That is caught below, and the
                                        ' re-query timer is then scheduled for one hour.
                                        kills.AddRange(killsResponse.Data.Select(Function(sk)
                                                                          Return New TacticalSystemStatisticsKills With {
                                                                              .SystemId = sk.SystemId.Value,
                                                                              .NpcKills = sk.NpcKills.Value,
                                                                              .PodKills = sk.PodKills.Value,
                                                                              .ShipKills = sk.ShipKills.Value,
                                                                              .DataTime = lastModified
                                                                          }
                                                                      End Function
                                                      ))
                                    Else
                                        ' A non-success status is only logged here; the function
                                        ' still schedules the timer and returns the empty list.
                                        Log("Failed to query ESI for universe kill information.")
                                    End If
                                    ' The interval comes from the Expires header so the next query
                                    ' lines up with when the server has fresh data; one hour is
                                    ' the fallback.
                                    Dim requeryInterval As TimeSpan
                                    Dim expires As DateTime = Nothing                 ' Time of next evaluation of data in ESI
                                    For Each h In killsResponse.Headers
                                        If h.Key.ToLowerInvariant = "expires" Then
                                            Date.TryParse(
                                                    h.Value,
                                                    expires)
                                            Exit For
                                        End If
                                    Next
                                    If expires = Nothing Then
                                        requeryInterval = TimeSpan.FromHours(1.0)
                                    Else
                                        ' Example: Expires at 12:30:00 and now at 12:25:30 give
                                        ' 4.5 minutes. A span of exactly zero passes the check
                                        ' below unchanged.
                                        requeryInterval = expires - Date.Now
                                    End If
                                    ' An Expires time already past gives a negative span; two
                                    ' minutes late gives -120 seconds, which is replaced by one
                                    ' hour.
                                    If requeryInterval.TotalSeconds < 0 Then
                                        requeryInterval = TimeSpan.FromHours(1.0)
                                    End If
                                    ' A DispatcherTimer raises its ticks on the dispatcher of the
                                    ' thread that creates it, so it is built on the UI dispatcher
                                    ' rather than on this pool thread. Awaiting the operation
                                    ' makes the timer exist before the success log.
                                    Await Application.Current.Dispatcher.BeginInvoke(
                                        Sub()
                                            ' A fresh timer object is assigned to the field on
                                            ' each call, rather than the interval of an existing
                                            ' one being changed.
                                            _statRetrieveKillsTimer = New System.Windows.Threading.DispatcherTimer With {
                                                .Interval = requeryInterval
                                            }
                                            _statRetrieveKillsTimer.Start()
                                        End Sub)
                                    ' Rounding to two decimals logs 270 seconds as 4.5m.
                                    Log($"Retrieved universe kill information ({kills.Count}) from ESI in {sw.ElapsedMilliseconds} ms and scheduled re-query in {Math.Round(requeryInterval.TotalMinutes, 2)}m.")
                                Catch ex As Exception
                                    ' Reached for a thrown request or a record missing a value.
                                    ' The timer gets a fixed hour without reading headers, because
                                    ' the response may not exist.
                                    Log($"Failed to query ESI for universe kill information: {ex.Message}")
                                    ' This dispatcher call is not awaited, so the function returns
                                    ' the list without waiting for the timer to be created.
                                    Application.Current.Dispatcher.BeginInvoke(
                                        Sub()
                                            _statRetrieveKillsTimer = New System.Windows.Threading.DispatcherTimer With {
                                                .Interval = TimeSpan.FromHours(1.0)
                                            }
                                            _statRetrieveKillsTimer.Start()
                                        End Sub)
                                End Try
                            Catch ex As Exception
                                ' Failures outside the inner block, such as creating the client,
                                ' end here and only log, without scheduling a re-query.
                                Log($"Failed to query ESI for universe kill information: {ex.Message}")
                            End Try
                            ' Every record from one response carries the same DataTime, and the
                            ' list is empty on any failure before mapping.
                            Return kills
                        End Function)
    End Function


    ''' <summary>
    ''' Mirrors QueryEsiKills for the jumps endpoint, storing ShipJumps as Jumps and using its own
    ''' timer field, so changes to the header or timer logic belong in both.
    ''' </summary>
    Private Function QueryEsiJumps() As Task(Of List(Of TacticalSystemStatisticsJumps))
        Return Task.Run(Async Function()
                            Dim jumps As New List(Of TacticalSystemStatisticsJumps)
                            Dim sw = New Stopwatch
                            sw.Start()
                            Try
                                Dim api As New ESI.Api.UniverseApi(EsiHelper.Config)
                                Try
                                    ' As with kills, the HTTP info variant supplies the status and
                                    ' headers that drive DataTime and the re-query interval.
                                    Dim jumpsResponse = Await api.GetUniverseSystemJumpsAsyncWithHttpInfo(Nothing, Nothing)
                                    If jumpsResponse.StatusCode = 200 Then
                                        Dim lastModified As DateTime = Nothing
                                        For Each h In jumpsResponse.Headers
                                            If h.Key.ToLowerInvariant = "last-modified" Then
                                                Date.TryParse(
                                                        h.Value,
                                                        lastModified)
                                                Exit For
                                            End If
                                        Next
                                        ' MinValue here means the Last-Modified header was absent
                                        ' or failed to parse, so the records get the local current
                                        ' time.
                                        If lastModified = Nothing Then
                                            lastModified = Date.Now
                                        End If
                                        ' A record missing SystemId or ShipJumps throws here, so
                                        ' the handler below schedules the timer for one hour.
                                        jumps.AddRange(jumpsResponse.Data.Select(Function(j)
                                                                          Return New TacticalSystemStatisticsJumps With {
                                                                              .SystemId = j.SystemId.Value,
                                                                              .Jumps = j.ShipJumps.Value,
                                                                              .DataTime = lastModified
                                                                          }
                                                                      End Function
                                                      ))
                                    Else
                                        ' The list stays empty, but the Expires-based schedule
                                        ' below still runs.
                                        Log("Failed to query ESI for universe jump information.")
                                    End If
                                    Dim requeryInterval As TimeSpan
                                    Dim expires As DateTime = Nothing
                                    For Each h In jumpsResponse.Headers
                                        If h.Key.ToLowerInvariant = "expires" Then
                                            Date.TryParse(
                                                    h.Value,
                                                    expires)
                                            Exit For
                                        End If
                                    Next
                                    If expires = Nothing Then
                                        requeryInterval = TimeSpan.FromHours(1.0)
                                    Else
                                        ' Example: an Expires ten minutes ahead gives a 10-minute
                                        ' interval. A past time gives a negative span, which
                                        ' becomes one hour below.
                                        requeryInterval = expires - Date.Now
                                    End If
                                    If requeryInterval.TotalSeconds < 0 Then
                                        requeryInterval = TimeSpan.FromHours(1.0)
                                    End If
                                    ' Built on the UI dispatcher so the timer ticks there, and
                                    ' awaited so the log follows its creation.
                                    Await Application.Current.Dispatcher.BeginInvoke(
                                        Sub()
                                            _statRetrieveJumpsTimer = New System.Windows.Threading.DispatcherTimer With {
                                                .Interval = requeryInterval
                                            }
                                            _statRetrieveJumpsTimer.Start()
                                        End Sub)
                                    Log($"Retrieved universe jump information ({jumps.Count}) from ESI in {sw.ElapsedMilliseconds} ms and scheduled re-query in {Math.Round(requeryInterval.TotalMinutes, 2)}m.")
                                Catch ex As Exception
                                    Log($"Failed to query ESI for universe jump information: {ex.Message}")
                                    ' Not awaited, as in the kills handler. The fixed hour avoids
                                    ' depending on a response that may not exist.
                                    Application.Current.Dispatcher.BeginInvoke(
                                        Sub()
                                            _statRetrieveJumpsTimer = New System.Windows.Threading.DispatcherTimer With {
                                                .Interval = TimeSpan.FromHours(1.0)
                                            }
                                            _statRetrieveJumpsTimer.Start()
                                        End Sub)
                                End Try
                            Catch ex As Exception
                                ' Reached when the client cannot be created. No jumps timer is
                                ' created here, so nothing schedules a re-query from this path.
                                Log($"Failed to query ESI for universe jump information: {ex.Message}")
                            End Try
                            ' Returned empty when the request or status failed, so callers need no
                            ' null check.
                            Return jumps
                        End Function)
    End Function
End Class
End Namespace
