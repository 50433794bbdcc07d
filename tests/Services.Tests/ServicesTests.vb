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
Imports Xunit

Public Class RequestBuildingTests
    ''' <summary>
    ''' Reaches the endpoints' protected query-string builder.
    ''' </summary>
    Private Class QueryEndPoint
        Inherits EndPointEntity

        Public Function Query(key As ApiKey, ParamArray args As String()) As String
            Return GenerateQueryString(key, args)
        End Function
    End Class

    <Fact>
    Public Sub QueryStringsJoinKeyAndSingleArguments()
        Dim ep As New QueryEndPoint()
        Assert.Equal("?keyID=5&vCode=abc&characterID=7", ep.Query(New ApiKey(5, "abc"), "characterID=7"))
        Assert.Equal("?keyID=5&vCode=abc&characterID=7", ep.Query(New ApiKey(5, "abc"), "characterID=7", String.Empty))
        Assert.Equal("?ids=1&x=2", ep.Query(Nothing, "ids=1", "x=2"))
        Assert.Equal("?keyID=5&vCode=abc", ep.Query(New ApiKey(5, "abc"), Nothing))
    End Sub

    <Fact>
    Public Sub ZkbAddressesCarryEachFilterAsASegment()
        Dim kills As New ZkbSettings With {.CharacterIds = New List(Of Long) From {1, 2}, .FetchType = ZkbFetchTypeModifiers.Kills, .Limit = 50}
        Assert.Equal("https://zkillboard.com/api/characterID/1,2/kills/limit/50/", kills.CreateUri().ToString())

        Dim gate As New ZkbSettings With {.FetchType = ZkbFetchTypeModifiers.LocationID, .LocationId = 50000001, .StartTime = New Date(2026, 3, 4, 14, 37, 0)}
        Assert.Equal("https://zkillboard.com/api/locationID/50000001/startTime/202603041400/", gate.CreateUri().ToString())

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
        Dim response As New EveResponse(Of ApiKeyInfo)(xml)

        Assert.Empty(response.Errors)
        Assert.Equal(8388608L, response.ResponseData.AccessMask)
        Assert.Equal("Account", response.ResponseData.Type)
        Assert.Null(response.ResponseData.Expires)
        Assert.Equal("Pilot One", response.ResponseData.Characters.Single().CharacterName)
        Assert.Equal(90000001, response.ResponseData.Characters.Single().CharacterId)
    End Sub

    <Fact>
    Public Sub ServerStatusReadsOpenStateAndPlayers()
        Dim xml = "<eveapi version=""2""><currentTime>2026-01-01 10:00:00</currentTime><result><serverOpen>True</serverOpen><onlinePlayers>31337</onlinePlayers></result><cachedUntil>2026-01-01 10:03:00</cachedUntil></eveapi>"
        Dim status As New EveResponse(Of ServerStatus)(xml)
        Assert.True(status.ResponseData.ServerOpen)
        Assert.Equal(31337, status.ResponseData.OnlinePlayers)
        Assert.False(status.CacheExpired)
    End Sub
End Class

Public Class CrestTests
    <Fact>
    Public Sub MarketPricesFollowTheRootLinkAndAreCached()
        Dim cacheDir = Path.Combine(Path.GetDirectoryName(GetType(CrestEndpoint).Assembly.Location), "Cache")
        If Directory.Exists(cacheDir) Then Directory.Delete(cacheDir, True)

        Dim port = New Random().Next(20000, 40000)
        Dim root = $"http://127.0.0.1:{port}/"
        Dim paths As New List(Of String)
        Using listener As New HttpListener()
            listener.Prefixes.Add(root)
            listener.Start()
            Dim serving = Task.Run(Sub()
                                       While listener.IsListening
                                           Dim ctx As HttpListenerContext
                                           Try
                                               ctx = listener.GetContext()
                                           Catch ex As Exception
                                               Exit While
                                           End Try
                                           SyncLock paths
                                               paths.Add(ctx.Request.Url.AbsolutePath)
                                           End SyncLock
                                           Dim body = If(ctx.Request.Url.AbsolutePath = "/",
                                               $"{{""marketPrices"":{{""href"":""{root}market/prices/""}}}}",
                                               "{""totalCount"":1,""pageCount"":1,""items"":[{""type"":{""name"":""Tritanium""},""averagePrice"":5.5,""adjustedPrice"":5.25}]}")
                                           Dim bytes = Encoding.UTF8.GetBytes(body)
                                           ctx.Response.Headers.Add("Cache-Control", "public, max-age=300")
                                           ctx.Response.ContentType = "application/json; charset=utf-8"
                                           ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                           ctx.Response.Close()
                                       End While
                                   End Sub)

            Dim crest As New CrestEndpoint(root)
            Dim prices = crest.GetMarketPricesResponseAsync().Result
            Assert.Empty(prices.Errors)
            Assert.Equal(5.25D, prices.ResponseData.Entries.Single().AdjustedPrice)
            Assert.Equal(300, CInt(prices.CacheLength.TotalSeconds))

            Dim again = crest.GetMarketPricesResponseAsync().Result
            Assert.Equal("Tritanium", again.ResponseData.Entries.Single().Type.Name)
            Assert.Equal({"/", "/market/prices/"}, paths.ToArray())
            listener.Stop()
        End Using
    End Sub
End Class
