' Stand-in for ESI, the game's JSON web API (https://esi.evetech.net/latest): names to ids,
' character, corporation and alliance info, character location and online state (with the
' character's SSO access token), system kills and jumps, factions, sovereignty, server status,
' universe systems, stargates and structures, killmails by id and hash, and the autopilot waypoint.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Answers the ESI routes, under any version prefix ("/latest", "/v1", ...), from the data the test
''' hands in, written in ESI's JSON names. Successful GETs carry Last-Modified (DataTime) and Expires
''' (DataTime plus CacheSeconds). Errors are ESI's {"error": ...} with its status codes: 400 bad
''' input, 401 no token, 403 a token not issued or not the character's, 404 unknown id or route,
''' 422 a killmail hash that doesn't fit, 503 while the server is closed.
''' </summary>
Public Class EsiServer
    Inherits StubServer

#Region "Properties"
    ''' <summary>
    ''' Character info by id (name, corporation_id, alliance_id, birthday, ...).
    ''' </summary>
    Public Property Characters As New Dictionary(Of Long, JObject)

    ''' <summary>
    ''' Corporation info by id (name, ticker, alliance_id, ...).
    ''' </summary>
    Public Property Corporations As New Dictionary(Of Long, JObject)

    ''' <summary>
    ''' Alliance info by id (name, ticker, ...).
    ''' </summary>
    Public Property Alliances As New Dictionary(Of Long, JObject)

    ''' <summary>
    ''' Solar systems by id (name, stargates, security_status, ...).
    ''' </summary>
    Public Property Systems As New Dictionary(Of Long, JObject)

    ''' <summary>
    ''' Stargates by id (name, system_id, destination{stargate_id, system_id}, ...).
    ''' </summary>
    Public Property Stargates As New Dictionary(Of Long, JObject)

    ''' <summary>
    ''' Structures by id (name, owner_id, solar_system_id, type_id, position); any issued token reads them.
    ''' </summary>
    Public Property Structures As New Dictionary(Of Long, JObject)

    ''' <summary>
    ''' Factions (faction_id, name, ...).
    ''' </summary>
    Public Property Factions As New List(Of JObject)

    ''' <summary>
    ''' Sovereignty rows (system_id, alliance_id, corporation_id, faction_id).
    ''' </summary>
    Public Property Sovereignty As New List(Of JObject)

    ''' <summary>
    ''' Kills of the last hour by system (system_id, ship_kills, npc_kills, pod_kills).
    ''' </summary>
    Public Property SystemKills As New List(Of JObject)

    ''' <summary>
    ''' Jumps of the last hour by system (system_id, ship_jumps).
    ''' </summary>
    Public Property SystemJumps As New List(Of JObject)

    ''' <summary>
    ''' Kills in zKillboard's shape (killmail_id, killmail_time, victim, attackers, zkb with hash),
    ''' e.g. a ZkbServer's Kills; a killmail is answered without its zkb part.
    ''' </summary>
    Public Property Killmails As New List(Of JObject)

    ''' <summary>
    ''' Location of each character (solar_system_id, station_id, structure_id).
    ''' </summary>
    Public Property Locations As New Dictionary(Of Long, JObject)

    ''' <summary>
    ''' Online state of each character (online, last_login, last_logout, logins).
    ''' </summary>
    Public Property OnlineStates As New Dictionary(Of Long, JObject)

    ''' <summary>
    ''' Access tokens and the character each was issued to, e.g. an SsoServer's Tokens.
    ''' </summary>
    Public Property Tokens As IDictionary(Of String, Long) = New Dictionary(Of String, Long)

    ''' <summary>
    ''' Autopilot route of each character, as set through the waypoint route.
    ''' </summary>
    Public ReadOnly Property Waypoints As New Dictionary(Of Long, List(Of Long))

    ''' <summary>
    ''' False while the game server is closed: the status route answers 503.
    ''' </summary>
    Public Property ServerOpen As Boolean = True
    Public Property Players As Integer
    Public Property ServerVersion As String = "1"
    Public Property StartTime As Date = Date.UtcNow.Date.AddHours(11)

    ''' <summary>
    ''' When the data was last changed (UTC), sent as Last-Modified; Expires lies CacheSeconds after it.
    ''' </summary>
    Public Property DataTime As Date = Date.UtcNow
    Public Property CacheSeconds As Integer = 3600
#End Region

#Region "Methods"
    Protected Overrides Function Answer(request As HttpListenerRequest) As Reply
        Dim segments = request.Url.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        If segments.Count > 0 AndAlso Regex.IsMatch(segments(0), "^(latest|legacy|dev|v\d+)$") Then segments.RemoveAt(0)
        Dim ids = segments.Where(Function(s) Long.TryParse(s, Nothing)).Select(Function(s) Long.Parse(s)).ToList()
        If request.HttpMethod = "GET" AndAlso segments.Count = 3 AndAlso segments(0) = "killmails" AndAlso Long.TryParse(segments(1), Nothing) Then
            Return FindKillmail(Long.Parse(segments(1)), segments(2))
        End If
        Select Case request.HttpMethod & " " & String.Join("/", segments.Select(Function(s) If(Long.TryParse(s, Nothing), "#", s)))
            Case "POST universe/ids" : Return ResolveNames(request.InputStream)
            Case "GET characters/#" : Return Find(Characters, ids(0), "Character not found")
            Case "GET corporations/#" : Return Find(Corporations, ids(0), "Corporation not found")
            Case "GET alliances/#" : Return Find(Alliances, ids(0), "Alliance not found")
            Case "GET characters/#/location" : Return If(Refuse(TokenOwner(request), ids(0)), Find(Locations, ids(0), "Character not found"))
            Case "GET characters/#/online" : Return If(Refuse(TokenOwner(request), ids(0)), Find(OnlineStates, ids(0), "Character not found"))
            Case "GET universe/systems/#" : Return Find(Systems, ids(0), "Solar system not found")
            Case "GET universe/stargates/#" : Return Find(Stargates, ids(0), "Stargate not found")
            Case "GET universe/structures" : Return Data(New JArray(Structures.Keys))
            Case "GET universe/structures/#" : Return If(Refuse(TokenOwner(request), 0), Find(Structures, ids(0), "Structure not found"))
            Case "GET universe/system_kills" : Return Data(New JArray(SystemKills))
            Case "GET universe/system_jumps" : Return Data(New JArray(SystemJumps))
            Case "GET universe/factions" : Return Data(New JArray(Factions))
            Case "GET sovereignty/map" : Return Data(New JArray(Sovereignty))
            Case "GET status"
                If Not ServerOpen Then Return ErrorReply(503, "The datasource tranquility is temporarily unavailable")
                Return Data(New JObject From {{"players", Players}, {"server_version", ServerVersion},
                                              {"start_time", StartTime.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture)}})
            Case "POST ui/autopilot/waypoint"
                Dim owner = TokenOwner(request)
                Return If(Refuse(owner, 0), SetWaypoint(owner, request.QueryString))
        End Select
        Return ErrorReply(404, "Not found")
    End Function

    ''' <summary>
    ''' POST /universe/ids/: the exact names (any case) among characters, corporations, alliances,
    ''' systems and factions, each group only when it has a match.
    ''' </summary>
    Private Function ResolveNames(body As Stream) As Reply
        Dim names As JArray
        Try
            Using reader As New StreamReader(body)
                names = JArray.Parse(reader.ReadToEnd())
            End Using
        Catch ex As JsonReaderException
            Return ErrorReply(400, "Invalid body: " & ex.Message)
        End Try
        If names.Count = 0 OrElse names.Count > 500 Then Return ErrorReply(400, $"{names.Count} names given, 1 to 500 allowed")

        Dim wanted As New HashSet(Of String)(names.Select(Function(n) CStr(n)), StringComparer.OrdinalIgnoreCase)
        Dim result As New JObject
        For Each group In {("alliances", Alliances), ("characters", Characters), ("corporations", Corporations), ("systems", Systems),
                           ("factions", Factions.ToDictionary(Function(f) CLng(f("faction_id"))))}
            Dim found As New JArray(group.Item2.Where(Function(e) wanted.Contains(CStr(e.Value("name")))).
                                    Select(Function(e) New JObject From {{"id", e.Key}, {"name", e.Value("name")}}))
            If found.Count > 0 Then result(group.Item1) = found
        Next
        Return Data(result)
    End Function

    ''' <summary>
    ''' GET /killmails/{id}/{hash}/: the kill with both, without its zkb part.
    ''' </summary>
    Private Function FindKillmail(id As Long, hash As String) As Reply
        Dim kill = Killmails.FirstOrDefault(Function(k) CLng(k("killmail_id")) = id AndAlso CStr(k("zkb")?("hash")) = hash)
        If kill Is Nothing Then Return ErrorReply(422, "Invalid killmail_id and/or killmail_hash")
        Dim killmail = CType(kill.DeepClone(), JObject)
        killmail.Remove("zkb")
        Return Data(killmail)
    End Function

    ''' <summary>
    ''' POST /ui/autopilot/waypoint/: clears the character's route if asked, then puts the destination
    ''' at its start or end.
    ''' </summary>
    Private Function SetWaypoint(characterId As Long, query As NameValueCollection) As Reply
        Dim destination As Long
        If Not Long.TryParse(query("destination_id"), destination) OrElse query("add_to_beginning") Is Nothing OrElse
            query("clear_other_waypoints") Is Nothing Then Return ErrorReply(400, "Missing or invalid parameters")
        SyncLock Waypoints
            Dim route As List(Of Long) = Nothing
            If Not Waypoints.TryGetValue(characterId, route) OrElse query("clear_other_waypoints") = "true" Then
                route = New List(Of Long)
                Waypoints(characterId) = route
            End If
            route.Insert(If(query("add_to_beginning") = "true", 0, route.Count), destination)
        End SyncLock
        Return New Reply(204, "application/json", String.Empty)
    End Function

    Private Function Find(table As Dictionary(Of Long, JObject), id As Long, notFound As String) As Reply
        Dim item As JObject = Nothing
        If table.TryGetValue(id, item) Then Return Data(item)
        Return ErrorReply(404, notFound)
    End Function

    ''' <summary>
    ''' The character of the request's Bearer token: 0 without a token, -1 for one not issued.
    ''' </summary>
    Private Function TokenOwner(request As HttpListenerRequest) As Long
        Dim header = request.Headers("Authorization")
        If header Is Nothing OrElse Not header.StartsWith("Bearer ") Then Return 0
        Dim owner As Long
        Return If(Tokens.TryGetValue(header.Substring(7), owner), owner, -1)
    End Function

    ''' <summary>
    ''' The error for a token that may not read the character's data (characterId 0: anyone's), or Nothing.
    ''' </summary>
    Private Shared Function Refuse(owner As Long, characterId As Long) As Reply
        If owner = 0 Then Return ErrorReply(401, "authorization not provided")
        If owner < 0 Then Return ErrorReply(403, "token is expired or not valid")
        If characterId <> 0 AndAlso owner <> characterId Then Return ErrorReply(403, "token not valid for character")
        Return Nothing
    End Function

    Private Function Data(json As JToken) As Reply
        Dim result As New Reply(200, "application/json; charset=UTF-8", json.ToString(Formatting.None))
        result.Headers("Last-Modified") = DataTime.ToString("r", CultureInfo.InvariantCulture)
        result.Headers("Expires") = DataTime.AddSeconds(CacheSeconds).ToString("r", CultureInfo.InvariantCulture)
        Return result
    End Function

    Private Shared Function ErrorReply(status As Integer, message As String) As Reply
        Return New Reply(status, "application/json; charset=UTF-8", New JObject From {{"error", message}}.ToString(Formatting.None))
    End Function
#End Region
End Class
