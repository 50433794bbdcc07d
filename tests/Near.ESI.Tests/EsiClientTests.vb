Imports System.IO
Imports Exceptionless
Imports Exceptionless.Logging
Imports Near.ESI.Api
Imports Near.ESI.Client
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Stubs
Imports Xunit

''' <summary>
''' Each test runs a LocalEsiServer whose handler builds its reply from the incoming request, so a
''' test can check both what the generated client sent and how it read the answer. The Using block
''' disposes the server when the test ends.
''' </summary>
Public Class EsiClientTests
    <Fact>
    Public Sub GetSendsPathQueryAndTokenAndReadsModelAndHeaders()
        ' The server writes what it received into the name and adds the cache headers Nigs reads.
        Using server As New LocalEsiServer(Function(rq)
                                               ' Method, path with query, and Authorization header
                                               ' are echoed into the name field, so one string
                                               ' assertion covers all three.
                                               Dim reply As New StubServer.Reply(200, "application/json", JsonConvert.SerializeObject(New With {
                                                   .name = $"{rq.HttpMethod} {rq.Url.PathAndQuery} {rq.Headers("Authorization")}",
                                                   .solar_system_id = 30000142, .type_id = 35832,
                                                   .position = New With {.x = 1.5, .y = -2.0, .z = 300000000000.0}}))
                                               ' These literal values are compared with r.Headers
                                               ' below, so the client must pass header values
                                               ' through unchanged.
                                               reply.Headers.Add("Expires", "Tue, 15 Dec 2026 12:05:00 GMT")
                                               reply.Headers.Add("Last-Modified", "Tue, 15 Dec 2026 12:00:00 GMT")
                                               Return reply
                                           End Function)
            ' LocalEsiServer sets BasePath to its base address plus "/latest", which is why the
            ' echoed path starts with /latest/.
            Dim api As New UniverseApi(New Configuration With {.BasePath = server.BasePath})
            ' The echoed name shows how the arguments are sent: the id goes into the path,
            ' "tranquility" into the datasource query, and "tok" into the header as "Bearer tok".
            ' Nothing as the third argument adds no query value. .Result blocks until the call
            ' completes.
            Dim r = api.GetUniverseStructuresStructureIdAsyncWithHttpInfo(1035466617946L, "tranquility", Nothing, "tok").Result

            Assert.Equal(200, r.StatusCode)
            Assert.Equal("GET /latest/universe/structures/1035466617946/?datasource=tranquility Bearer tok", r.Data.Name)
            Assert.Equal(30000142, r.Data.SolarSystemId)
            Assert.Equal(35832, r.Data.TypeId)
            ' The large Z value checks that a coordinate far beyond Int32 range survives as a
            ' Double.
            Assert.Equal(300000000000.0, r.Data.Position.Z)
            Assert.Equal("Tue, 15 Dec 2026 12:05:00 GMT", r.Headers("Expires"))
            Assert.Equal("Tue, 15 Dec 2026 12:00:00 GMT", r.Headers("Last-Modified"))
        End Using
    End Sub

    <Fact>
    Public Sub PostSendsNamesAsJsonAndWaypointFlagsAsLowerCaseQuery()
        Using server As New LocalEsiServer(Function(rq)
                                               ' Waypoint calls are recognised by path, and every
                                               ' other request is treated as the ids lookup. The
                                               ' 204 needs all three query values to match exactly,
                                               ' so booleans sent as "False" or "True" would get
                                               ' 400.
                                               If rq.Url.AbsolutePath.EndsWith("/ui/autopilot/waypoint/") Then
                                                   ' ESI answers 204 without body when the flags are understood.
                                                   Return New StubServer.Reply(If(rq.HttpMethod = "POST" AndAlso rq.QueryString("add_to_beginning") = "false" AndAlso
                                                                                  rq.QueryString("clear_other_waypoints") = "true" AndAlso
                                                                                  rq.QueryString("destination_id") = "30000142", 204, 400), "application/json", String.Empty)
                                               End If
                                               ' The body is a JSON array of names, and each name
                                               ' gets id 90000001 plus its index. "Pilot Two", at
                                               ' index 1, therefore gets 90000002.
                                               Dim names = JArray.Parse(New StreamReader(rq.InputStream).ReadToEnd())
                                               Return New StubServer.Reply(200, "application/json", JsonConvert.SerializeObject(New With {
                                                   .characters = names.Select(Function(n, i) New With {.id = 90000001 + i, .name = CStr(n)})}))
                                           End Function)
            ' One configuration object serves both API classes, so both talk to the same server.
            Dim config As New Configuration With {.BasePath = server.BasePath}
            Dim ids = New UniverseApi(config).PostUniverseIdsAsyncWithHttpInfo(New List(Of String) From {"Pilot One", "Pilot Two"}).Result

            Assert.Equal(200, ids.StatusCode)
            Assert.Equal({"Pilot One", "Pilot Two"}, ids.Data.Characters.Select(Function(c) c.Name))
            Assert.Equal(90000002, ids.Data.Characters(1).Id)

            ' Passing False, True and 30000142 gives 204 only if they arrive as
            ' add_to_beginning=false, clear_other_waypoints=true and destination_id=30000142.
            Dim waypoint = New UserInterfaceApi(config).PostUiAutopilotWaypointAsyncWithHttpInfo(False, True, 30000142L, Nothing, "tok").Result
            Assert.Equal(204, waypoint.StatusCode)
            ' An empty 204 body yields Nothing as Data rather than an exception.
            Assert.Null(waypoint.Data)
        End Using
    End Sub

    <Fact>
    Public Sub ErrorStatusIsReturnedWithoutData()
        ' The callers branch on StatusCode (ServerStatusInfo shows 503 as "Offline").
        Using server As New LocalEsiServer(Function(rq) New StubServer.Reply(503, "application/json",
                                                                             "{""error"":""The datasource tranquility is temporarily unavailable""}"))
            ' Every request to this server gets a 503 with a JSON error body.
            Dim r = New StatusApi(New Configuration With {.BasePath = server.BasePath}).GetStatusAsyncWithHttpInfo(Nothing, Nothing).Result

            Assert.Equal(503, r.StatusCode)
            ' Data stays Nothing even though a body was sent, so the error JSON is not parsed into
            ' the status model.
            Assert.Null(r.Data)
        End Using
    End Sub
End Class

Public Class ExceptionlessStandInTests
    <Fact>
    Public Sub SubmittedLogsRaiseSubmittedEventAsLogEvents()
        ' The application handles SubmittedEvent and shuts down only on events of type "error".
        Dim submitted As New List(Of Models.Event)
        ' The handler is attached only around the single Submit and removed afterwards, so other
        ' submissions on the shared default client stay out of this list. The assertions that
        ' follow rely on the event being raised before Submit returns.
        Dim handler As EventHandler(Of EventSubmittedEventArgs) = Sub(s, e) submitted.Add(e.Event)
        AddHandler ExceptionlessClient.Default.SubmittedEvent, handler
        ExceptionlessClient.Default.CreateLog("N.E.A.R. 2", "Match timed out", LogLevel.Debug).Submit()
        RemoveHandler ExceptionlessClient.Default.SubmittedEvent, handler

        ' Assert.Single checks that exactly one event was recorded and returns it.
        Dim ev = Assert.Single(submitted)
        ' The log's source and message come from CreateLog's first two arguments, and the Debug
        ' level does not stop the submission.
        Assert.Equal("log", ev.Type)
        Assert.Equal("N.E.A.R. 2", ev.Source)
        Assert.Equal("Match timed out", ev.Message)
    End Sub
End Class
