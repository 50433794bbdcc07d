Imports System.IO
Imports System.Net
Imports System.Text
Imports Services.Crest
Imports Services.EveOnline
Imports Services.EveOnline.DataEntities.Account
Imports Services.EveOnline.DataEntities.Server
Imports Services.EveOnline.EndPoints
Imports Services.EveOnline.ErrorEntities
Imports Services.EveOnline.Responses
Imports Services.zKillBoard
Imports Services.zKillBoard.Enums
Imports Newtonsoft.Json.Linq
Imports Services.Crest.CrestModels
Imports Stubs
Imports Xunit

Public Class RequestBuildingTests
    ''' <summary>
    ''' Reaches the endpoints' protected query-string builder.
    ''' </summary>
    Private Class QueryEndPoint
        Inherits EndPointEntity

        ''' <summary>
        ''' Passes straight through, so each assertion sees GenerateQueryString's exact output.
        ''' </summary>
        Public Function Query(key As ApiKey, ParamArray args As String()) As String
            Return GenerateQueryString(key, args)
        End Function
    End Class

    <Fact>
    Public Sub QueryStringsJoinKeyAndSingleArguments()
        Dim ep As New QueryEndPoint()
        ' The key comes first as keyID then vCode, followed by each argument, all joined with '&'
        ' after a leading '?'.
        Assert.Equal("?keyID=5&vCode=abc&characterID=7", ep.Query(New ApiKey(5, "abc"), "characterID=7"))
        ' An empty trailing argument adds no extra '&'.
        Assert.Equal("?keyID=5&vCode=abc&characterID=7", ep.Query(New ApiKey(5, "abc"), "characterID=7", String.Empty))
        ' Without a key, the string starts directly with the arguments.
        Assert.Equal("?ids=1&x=2", ep.Query(Nothing, "ids=1", "x=2"))
        ' Nothing in place of arguments leaves only the key parts.
        Assert.Equal("?keyID=5&vCode=abc", ep.Query(New ApiKey(5, "abc"), Nothing))
    End Sub

    <Fact>
    Public Sub ZkbAddressesCarryEachFilterAsASegment()
        ' The two character ids share one comma-joined segment. The fetch type and the limit each
        ' add their own segment, and the address ends with '/'.
        Dim kills As New ZkbSettings With {.CharacterIds = New List(Of Long) From {1, 2}, .FetchType = ZkbFetchTypeModifiers.Kills, .Limit = 50}
        Assert.Equal("https://zkillboard.com/api/characterID/1,2/kills/limit/50/", kills.CreateUri().ToString())

        Dim gate As New ZkbSettings With {.FetchType = ZkbFetchTypeModifiers.LocationID, .LocationId = 50000001, .StartTime = New Date(2026, 3, 4, 14, 37, 0)}
        ' The start time is written as year, month, day and hour, with the minutes forced to 00,
        ' so 14:37 ends in 1400.
        Assert.Equal("https://zkillboard.com/api/locationID/50000001/startTime/202603041400/", gate.CreateUri().ToString())

        ' Eleven region ids are more than CreateUri accepts. Any exception type passes.
        Dim tooMany As New ZkbSettings With {.RegionIds = Enumerable.Range(1, 11).Select(Function(i) CLng(i)).ToList()}
        Assert.ThrowsAny(Of Exception)(Function() tooMany.CreateUri())
    End Sub
End Class

Public Class XmlReadingTests
    <Fact>
    Public Sub ApiKeyInfoReadsKeyAndCharacterRows()
        Dim xml = "<eveapi version=""2""><currentTime>2026-01-01 10:00:00</currentTime><result>" &
                  "<key accessMask=""8388608"" type=""Account"" expires=""""><rowset name=""characters"" key=""characterID"">" &
                  "<row characterID=""90000001"" characterName=""Pilot One"" corporationID=""98000001"" corporationName=""Corp"" allianceID=""0"" allianceName="""" factionID=""0"" factionName="""" />" &
                  "</rowset></key></result><cachedUntil>2026-01-01 10:05:00</cachedUntil></eveapi>"
        ' The response is built straight from the XML text, with no request made.
        Dim response As New EveResponse(Of ApiKeyInfo)(xml)

        Assert.Empty(response.Errors)
        Assert.Equal(8388608L, response.ResponseData.AccessMask)
        Assert.Equal("Account", response.ResponseData.Type)
        ' An empty expires attribute is read as Nothing, not as a default date.
        Assert.Null(response.ResponseData.Expires)
        Assert.Equal("Pilot One", response.ResponseData.Characters.Single().CharacterName)
        ' Both checks read the single character row of the key's characters rowset.
        Assert.Equal(90000001, response.ResponseData.Characters.Single().CharacterId)
    End Sub

    <Fact>
    Public Sub ServerStatusReadsOpenStateAndPlayers()
        Dim xml = "<eveapi version=""2""><currentTime>2026-01-01 10:00:00</currentTime><result><serverOpen>True</serverOpen><onlinePlayers>31337</onlinePlayers></result><cachedUntil>2026-01-01 10:03:00</cachedUntil></eveapi>"
        Dim status As New EveResponse(Of ServerStatus)(xml)
        Assert.True(status.ResponseData.ServerOpen)
        Assert.Equal(31337, status.ResponseData.OnlinePlayers)
        ' cachedUntil lies three minutes after currentTime, and the response is read as not yet
        ' expired.
        Assert.False(status.CacheExpired)
    End Sub
End Class

Public Class CrestTests
    Implements IDisposable

    ''' <summary>
    ''' The user count set here is what root.UserCounts.Eve must report.
    ''' </summary>
    Private ReadOnly _crest As New CrestServer With {.UserCount = 25000}

    Public Sub New()
        ' Removes the on-disk cache next to the assembly so each test starts empty. Otherwise
        ' stored answers from an earlier run would serve requests, and the request log checked in
        ' the prices test would differ.
        Dim cacheDir = Path.Combine(Path.GetDirectoryName(GetType(CrestEndpoint).Assembly.Location), "Cache")
        If Directory.Exists(cacheDir) Then Directory.Delete(cacheDir, True)
        _crest.Prices.Add(JObject.FromObject(New With {.typeID = 34, .typeName = "Tritanium", .averagePrice = 5.5, .adjustedPrice = 5.25}))
        ' Both cost-index rows share one solar system, so they should come back grouped under a
        ' single system.
        For Each row In {(1, "Manufacturing", 0.05), (8, "Invention", 0.07)}
            _crest.CostIndices.Add(JObject.FromObject(New With {.solarSystemID = 30000142, .solarSystemName = "Jita", .activityID = row.Item1, .activityName = row.Item2, .costIndex = row.Item3}))
        Next
        ' Type 34's rows are added newest first, and one row is for type 35.
        For Each row In {(34, "2026-01-02T00:00:00", 5.5), (34, "2026-01-01T00:00:00", 5.0), (35, "2026-01-01T00:00:00", 9.0)}
            _crest.History.Add(JObject.FromObject(New With {.regionID = 10000002, .typeID = row.Item1, .date = row.Item2, .volume = 100, .orderCount = 5, .lowPrice = row.Item3, .highPrice = row.Item3, .avgPrice = row.Item3}))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _crest.Dispose()
    End Sub

    <Fact>
    Public Sub RootIndustrySystemsAndHistoryAreReadAsTheirMediaTypes()
        Dim crest As New CrestEndpoint(_crest.BaseAddress & "/")
        Dim root = crest.GetCrestRootAsync().Result
        Assert.Equal("TRANQUILITY", root.ServerName)
        Assert.Equal(25000, root.UserCounts.Eve)

        Dim jita = crest.GetIndustrySystemsAsync().Result.SolarSystems.Single()
        Assert.Equal("Jita", jita.SolarSystem.Name)
        ' Activities 1 and 8 come back in the order they were added.
        Assert.Equal({1, 8}, jita.SystemCostIndices.Select(Function(c) c.ActivityId))

        Dim history = crest.GetMarketHistoryAsync(10000002, 34).Result.Entries
        ' Type 35's row is left out, and the two type-34 rows come back oldest first (5.0, then
        ' 5.5), not in the order they were added.
        Assert.Equal({5.0D, 5.5D}, history.Select(Function(h) h.AveragePrice))
    End Sub

    <Fact>
    Public Sub MarketPricesFollowTheRootLinkAndAreCached()
        Dim crest As New CrestEndpoint(_crest.BaseAddress & "/")
        Dim prices = crest.GetMarketPricesResponseAsync().Result
        Assert.Empty(prices.Errors)
        Assert.Equal(5.25D, prices.ResponseData.Entries.Single().AdjustedPrice)
        ' The answer is kept for 300 seconds, so the repeat call just below comes from the cache.
        Assert.Equal(300, CInt(prices.CacheLength.TotalSeconds))

        Dim again = crest.GetMarketPricesResponseAsync().Result
        Assert.Equal("Tritanium", again.ResponseData.Entries.Single().Type.Name)
        ' Only two requests reached the server: the root, then the prices link found in it. The
        ' second call sent none.
        Assert.Equal({"/", "/market/prices/"}, _crest.Requests.ToArray())

        ' History cached for no time is asked for again; with the service down the cached copy comes back with the error.
        _crest.CacheSeconds = 0
        ' With no cache time, this call fetches again and sees both type-34 rows.
        Assert.Equal(2, crest.GetMarketHistoryAsync(10000002, 34).Result.Entries.Count)
        ' Drops one type-34 row, so the next fetch returns a single entry.
        _crest.History.RemoveAt(0)
        Assert.Single(crest.GetMarketHistoryAsync(10000002, 34).Result.Entries)
        ' From here the server refuses requests. The response call must still carry the last
        ' cached entry, plus a CrestError whose key names the outage.
        _crest.Online = False
        Dim offline = crest.GetMarketHistoryResponseAsync(10000002, 34).Result
        Assert.Single(offline.ResponseData.Entries)
        Assert.Equal("serviceUnavailable", DirectCast(offline.Errors.Single(), CrestError).Key)
    End Sub
End Class
