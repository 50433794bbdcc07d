' Stand-in for CREST, the game's public JSON API (https://public-crest.eveonline.com/): the root
' document, industry systems, market prices and market history.
Imports System.Net
Imports Newtonsoft.Json.Linq

''' <summary>
''' Builds each document from the rows the test hands in, for a request whose Accept header names
''' the document's media type (else 406), with Cache-Control max-age CacheSeconds. While Online is
''' False, the root reports the game offline and every other route answers 503. Errors carry
''' CREST's error JSON.
''' </summary>
Public Class CrestServer
    Inherits StubServer

    Public Property ServerName As String = "TRANQUILITY"
    Public Property UserCount As Integer
    Public Property Online As Boolean = True
    Public Property CacheSeconds As Integer = 300
    ''' <summary>
    ''' Rows of {regionID, typeID, date, volume, orderCount, lowPrice, highPrice, avgPrice}.
    ''' </summary>
    Public Property History As New List(Of JObject)
    ''' <summary>
    ''' Rows of {typeID, typeName, averagePrice, adjustedPrice}.
    ''' </summary>
    Public Property Prices As New List(Of JObject)
    ''' <summary>
    ''' Rows of {solarSystemID, solarSystemName, activityID, activityName, costIndex}.
    ''' </summary>
    Public Property CostIndices As New List(Of JObject)

    Protected Overrides Function Answer(request As HttpListenerRequest) As Reply
        Dim path = request.Url.AbsolutePath
        Dim media As String
        Dim body As JToken
        Dim historyPath = Text.RegularExpressions.Regex.Match(path, "^/market/(\d+)/types/(\d+)/history/$")
        If path = "/" Then
            media = "application/vnd.ccp.eve.Api-v3+json"
            ' The root carries only the marketPrices and industry links, while CREST's root lists
            ' many more. The dust status and user count are fixed at offline and 0, and the
            ' industry facilities link answers 404 here because no route below serves it.
            body = New JObject From {
                {"serverName", ServerName}, {"serverVersion", "stand-in"},
                {"serviceStatus", New JObject From {{"eve", If(Online, "online", "offline")}, {"server", If(Online, "online", "offline")}, {"dust", "offline"}}},
                {"userCounts", New JObject From {{"eve", UserCount}, {"dust", 0}}},
                {"marketPrices", Link("/market/prices/")},
                {"industry", New JObject From {{"systems", Link("/industry/systems/")}, {"facilities", Link("/industry/facilities/")}}}}
        ElseIf path = "/market/prices/" Then
            media = "application/vnd.ccp.eve.MarketTypePriceCollection-v1+json"
            body = Collection(Prices.Select(Function(p) New JObject From {
                {"type", New JObject From {{"id", p("typeID")}, {"href", $"{BaseAddress}/types/{p("typeID")}/"}, {"name", p("typeName")}}},
                {"averagePrice", p("averagePrice")}, {"adjustedPrice", p("adjustedPrice")}}))
        ElseIf path = "/industry/systems/" Then
            media = "application/vnd.ccp.eve.IndustrySystemCollection-v1+json"
            body = Collection(From row In CostIndices Group row By id = CInt(row("solarSystemID")) Into rows = Group
                              Select New JObject From {
                                  {"solarSystem", New JObject From {{"id", id}, {"href", $"{BaseAddress}/solarsystems/{id}/"}, {"name", rows.First()("solarSystemName")}}},
                                  {"systemCostIndices", New JArray(rows.Select(Function(r) New JObject From {
                                      {"costIndex", r("costIndex")}, {"activityID", r("activityID")}, {"activityName", r("activityName")}}))}})
        ElseIf historyPath.Success Then
            media = "application/vnd.ccp.eve.MarketTypeHistoryCollection-v1+json"
            body = Collection(From row In History
                              Where CStr(row("regionID")) = historyPath.Groups(1).Value AndAlso CStr(row("typeID")) = historyPath.Groups(2).Value
                              Order By CDate(row("date"))
                              Select New JObject(row.Properties().Where(Function(p) p.Name <> "regionID" AndAlso p.Name <> "typeID")))
        Else
            Return CrestError(404, "Not found", "notFound", "NotFoundError")
        End If

        If Not If(request.AcceptTypes, {}).Any(Function(a) a.StartsWith(media, StringComparison.OrdinalIgnoreCase)) Then
            Return CrestError(406, $"This resource is served as {media}.", "wrongAcceptFormat", "NotAcceptableError")
        End If
        If Not Online AndAlso path <> "/" Then Return CrestError(503, "The service is offline.", "serviceUnavailable", "ServiceUnavailableError")

        Dim result As New Reply(200, media & "; charset=utf-8", body.ToString())
        result.Headers("Cache-Control") = $"public, max-age={CacheSeconds}"
        Return result
    End Function

    Private Function Link(path As String) As JObject
        Return New JObject From {{"href", BaseAddress & path}}
    End Function

    Private Shared Function Collection(items As IEnumerable(Of JObject)) As JObject
        Dim list As New JArray(items)
        Return New JObject From {{"totalCount", list.Count}, {"pageCount", 1}, {"items", list}}
    End Function

    Private Shared Function CrestError(status As Integer, message As String, key As String, exceptionType As String) As Reply
        Dim body As New JObject From {{"message", message}, {"key", key}, {"exceptionType", exceptionType}, {"refID", Guid.NewGuid().ToString("N")}}
        Return New Reply(status, "application/json; charset=utf-8", body.ToString())
    End Function
End Class
