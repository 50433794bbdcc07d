Imports System.IO
Imports Services.EveOnline.DataEntities.Account
Imports Services.EveOnline.EndPoints
Imports Services.EveOnline.Enums
Imports Services.EveOnline.ErrorEntities
Imports Stubs
Imports Xunit

' The endpoints share one base address setting and one cache folder, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The XML API jobs through the endpoints, against the stand-in fed with one small world.
''' </summary>
Public Class XmlApiTests
    Implements IDisposable

    ''' <summary>
    ''' The world XML is the server's data. Keys, characters, orders, contracts, items, bids, log
    ''' entries, assets, locations and stations are the rows the API calls read. Items and bids link
    ''' to contracts by contractID. The nested asset is its parent's contents. Tests change this
    ''' tree in place to alter later answers.
    ''' </summary>
    Private ReadOnly _api As New EveApiServer With {.World =
        <world>
            <key keyID="5001" vCode="abc" accessMask="268435455" type="Account" expires="" paidUntil="2026-12-31 12:00:00"
                createDate="2010-05-01 10:00:00" logonCount="812" logonMinutes="90210">
                <character characterID="90000001"/>
            </key>
            <character characterID="90000001" name="Pilot One" corporationID="98000001" corporationName="Deep Corp" DoB="2010-05-01 10:00:00"
                race="Caldari" bloodLine="Deteis" ancestry="Merchandisers" gender="Female" freeSkillPoints="0" balance="1234.56"
                intelligence="20" willpower="20" memory="20" charisma="19" perception="20" jumpActivation="" jumpFatigue="" jumpLastUpdate=""
                cloneJumpDate="" lastRespecDate="" lastTimedRespec="" freeRespecs="3" homeStationID="60003760" remoteStationDate=""
                corporationDate="2012-01-01 00:00:00" securityStatus="2.5">
                <rowset name="skills"><row typeID="3300" skillpoints="256000" level="5" published="1"/></rowset>
                <rowset name="employmentHistory"><row recordID="1" corporationID="98000001" corporationName="Deep Corp" startDate="2012-01-01 00:00:00"/></rowset>
            </character>
            <character characterID="90000002" name="Pilot Two" corporationID="98000002" corporationName="Other Corp"/>
            <corporation corporationID="98000001" corporationName="Deep Corp"/>
            <order orderID="700" charID="90000001" stationID="60003760" volEntered="100" volRemaining="40" minVolume="1" orderState="0"
                typeID="34" range="32767" accountKey="1000" duration="90" escrow="0" price="5.25" bid="0" issued="2026-01-01 10:00:00"/>
            <order orderID="701" charID="90000002" stationID="60003760" volEntered="1" volRemaining="1" minVolume="1" orderState="0"
                typeID="35" range="32767" accountKey="1000" duration="90" escrow="0" price="9" bid="0" issued="2026-01-01 10:00:00"/>
            <contract contractID="800" issuerID="90000001" issuerCorpID="98000001" assigneeID="0" acceptorID="0" startStationID="60003760"
                endStationID="60003760" type="Auction" status="Outstanding" title="Spare hull" forCorp="0" availability="Public"
                dateIssued="2026-01-01 10:00:00" dateExpired="2026-01-15 10:00:00" dateAccepted="" numDays="0" dateCompleted=""
                price="1000000" reward="0" collateral="0" buyout="5000000" volume="2500"/>
            <contract contractID="801" issuerID="90000003" issuerCorpID="98000001" assigneeID="98000001" acceptorID="0" startStationID="60003760"
                endStationID="60003760" type="ItemExchange" status="Outstanding" title="For the corp" forCorp="1" availability="Private"
                dateIssued="2026-01-02 10:00:00" dateExpired="2026-01-16 10:00:00" dateAccepted="" numDays="0" dateCompleted=""
                price="0" reward="0" collateral="0" buyout="0" volume="10"/>
            <item contractID="800" recordID="1" typeID="587" quantity="1" singleton="1" included="1"/>
            <item contractID="801" recordID="2" typeID="34" quantity="5000" singleton="0" included="1"/>
            <bid contractID="800" bidID="900" bidderID="90000002" dateBid="2026-01-03 10:00:00" amount="1500000"/>
            <logEntry ownerID="98000001" logTime="2026-01-04 10:00:00" itemID="1001" itemTypeID="17366" actorID="90000001" actorName="Pilot One"
                flag="4" locationID="60003760" action="Set Password" passwordType="Config" typeID="0" quantity="0" oldConfiguration="" newConfiguration=""/>
            <asset ownerID="98000001" itemID="1001" locationID="60003760" typeID="17366" quantity="1" flag="4" singleton="1">
                <asset itemID="1002" typeID="34" quantity="900" flag="5" singleton="0"/>
            </asset>
            <location ownerID="98000001" itemID="1001" itemName="Ore Box" x="1.5" y="-2" z="3E+12"/>
            <location ownerID="98000001" itemID="1003" itemName="Other Box" x="0" y="0" z="0"/>
            <station stationID="61000001" stationName="Outpost" stationTypeID="21644" solarSystemID="30000001" corporationID="98000001" corporationName="Deep Corp"/>
            <server serverOpen="True" onlinePlayers="31337"/>
        </world>}

    ''' <summary>
    ''' Field initializers run before the constructor body, so this captures the real address before
    ''' it is redirected. Dispose puts it back.
    ''' </summary>
    Private ReadOnly _realBaseUrl As String = EndPointEntity.XmlApiBaseUrl

    Public Sub New()
        ' xUnit builds a new instance per test, so each test gets its own server, an empty cache
        ' and the shared address pointing at that server.
        EndPointEntity.XmlApiBaseUrl = _api.BaseAddress
        Dim cache = Path.Combine(Path.GetDirectoryName(GetType(EndPointEntity).Assembly.Location), "Cache")
        If Directory.Exists(cache) Then Directory.Delete(cache, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _api.Dispose()
        EndPointEntity.XmlApiBaseUrl = _realBaseUrl
    End Sub

    <Fact>
    Public Sub AccountCallsReadStatusKeyAndCharacters()
        ' The key id and vCode must match the world's key element, or the server answers with an
        ' error.
        Dim account As New ApiEndPoint(5001, "abc")
        Dim status = account.GetAccountStatusAsync().Result
        Assert.Equal(812, status.LogonCount)
        ' Only the date part is compared, leaving the time of day in paidUntil out of the check.
        Assert.Equal(New Date(2026, 12, 31), status.PaidUntil.Date)

        Dim info = account.GetApiKeyInfoResponseAsync().Result
        Assert.Empty(info.Errors)
        Assert.Equal(268435455L, info.ResponseData.AccessMask)
        ' The corporation name on the key's character row is taken from the matching character
        ' element.
        Assert.Equal("Deep Corp", info.ResponseData.Characters.Single().CorporationName)

        Assert.Equal("Pilot One", account.GetCharacterListAsync().Result.Characters.Single().CharacterName)
    End Sub

    <Fact>
    Public Sub CharacterCallsReadSheetOrdersAndContracts()
        Dim pilot As New CharacterEndPoint(5001, "abc", 90000001)
        Dim sheet = pilot.GetCharacterSheetAsync().Result
        Assert.Equal("Pilot One", sheet.CharacterName)
        Assert.Equal(1234.56D, sheet.Balance)
        ' The one skill row in the sheet's skills rowset.
        Assert.Equal(256000, sheet.LearnedSkills.Single().SkillPoints)

        ' Order 701 belongs to character 90000002, so only order 700 is listed.
        Dim order = pilot.GetMarketOrdersAsync().Result.MarketOrders.Single()
        Assert.Equal(700L, order.OrderId)
        Assert.Equal(5.25D, order.Price)

        ' Contract 801 was issued by another id on behalf of the corporation, leaving 800 as this
        ' character's only contract.
        Dim contract = pilot.GetCharacterContractsAsync().Result.Contracts.Single()
        Assert.Equal("Spare hull", contract.Title)
        ' Items are picked by contract id: contract 800 holds the single item of type 587.
        Assert.Equal(587L, pilot.GetCharacterContractItemsAsync(contract.ContractId).Result.Items.Single().TypeId)
        ' The one bid, 900, was made on contract 800.
        Assert.Equal(1500000D, pilot.GetCharacterContractBidsAsync().Result.Bids.Single().Amount)

        ' A key without the market orders bit sends no request for them.
        Dim before = _api.Requests.Count
        ' A freshly built ApiKeyInfo is handed in in place of the key's real info, and the
        ' endpoint checks the call against it.
        Dim limited As New CharacterEndPoint(5001, "abc", 90000001, New ApiKeyInfo())
        ' The response is Nothing rather than a response carrying errors.
        Assert.Null(limited.GetMarketOrdersResponseAsync().Result)
        ' An unchanged request count shows nothing went out.
        Assert.Equal(before, _api.Requests.Count)
    End Sub

    <Fact>
    Public Sub CorporationCallsReadAssetsLogLocationsAndContracts()
        Dim corporation As New CorporationEndPoint(5001, "abc", 98000001)
        ' Asset 1002 is nested under 1001, so it is read as 1001's contents with quantity 900.
        Assert.Equal(900, corporation.GetCorpAssetListAsync().Result.AssetList.Single().Contents.Single().Quantity)
        Assert.Equal("Set Password", corporation.GetCorpContainerLogAsync().Result.ContainerLog.Single().Action)

        Dim box = corporation.GetCorpLocationsAsync({1001L}).Result.Locations.Single()
        Assert.Equal("Ore Box", box.ItemName)
        ' z="3E+12" is written in exponent form and parsed to 3000000000000.
        Assert.Equal(3000000000000.0, box.Z)
        ' Other items and another contract filter are asked for, not read from the first call's cache.
        Assert.Equal("Other Box", corporation.GetCorpLocationsAsync({1003L}).Result.Locations.Single().ItemName)

        ' Both contracts have issuerCorpID 98000001, including 801, which the character call left
        ' out.
        Assert.Equal({800L, 801L}, corporation.GetCorpContractsAsync().Result.Contracts.Select(Function(c) c.ContractId))
        ' The contract id argument narrows the list to 801.
        Assert.Equal(801L, corporation.GetCorpContractsAsync(801).Result.Contracts.Single().ContractId)
        ' Contract 801 holds one item: 5000 of type 34.
        Assert.Equal(5000L, corporation.GetCorpContractItemsAsync(801).Result.Items.Single().Quantity)
        Assert.Equal(90000002L, corporation.GetCorpContractBidsAsync().Result.Bids.Single().BidderId)
    End Sub

    <Fact>
    Public Sub EveCallsResolveIdsNamesInfoAndStations()
        Dim eve As New EveEndPoint()
        ' An unknown name comes back with id 0 rather than being dropped, so the results keep the
        ' order of the names asked for.
        Assert.Equal({90000002L, 0L}, eve.GetCharacterIdAsync({"Pilot Two", "Nobody"}).Result.CharacterNames.Select(Function(c) c.CharacterId))
        Assert.Equal("Pilot One", eve.GetCharacterNameAsync({90000001L}).Result.CharacterNames.Single().CharacterName)
        Assert.Equal(98000001L, eve.GetOwnerIdAsync({"Deep Corp"}).Result.OwnerIds.Single().OwnerId)

        Dim info = eve.GetCharacterInfoAsync(90000001).Result
        Assert.Equal("Deep Corp", info.CorporationName)
        ' The character info call reads the same character element as the sheet, including its
        ' security status and employment history.
        Assert.Equal(2.5, info.SecurityStatus)
        Assert.Equal(98000001L, info.EmploymentHistory.Single().CorporationId)
        ' An id past the 32-bit range is read as it stands.
        Dim later As New XElement(_api.World.<character>.First())
        later.@characterID = "2200000001"
        _api.World.Add(later)
        ' 2200000001 is above Integer.MaxValue (2147483647), so it only fits when read as a Long.
        Assert.Equal(2200000001L, eve.GetCharacterInfoAsync(2200000001L).Result.CharacterId)

        Assert.Equal("Outpost", eve.GetConquerableStationsAsync().Result.Stations.Single().StationName)
    End Sub

    <Fact>
    Public Sub CacheKeepsFreshCopiesAsksAgainWhenExpiredAndFallsBackOnErrors()
        Dim server As New ServerEndPoint()
        Assert.Equal(31337, server.GetServerStatusAsync().Result.OnlinePlayers)
        ' The second call is answered from the cache with Source CacheValid, which is why the
        ' server logged only one request.
        Assert.Equal(ResponseSource.CacheValid, server.GetServerStatusResponseAsync().Result.Source)
        Assert.Single(_api.Requests)

        ' Answers cached for no time are asked for again on the next call.
        _api.CacheSeconds = 0
        ' From here on, every answer expires at once.
        Dim account As New ApiEndPoint(5001, "abc")
        Assert.Equal(812, account.GetAccountStatusAsync().Result.LogonCount)
        Dim key = _api.World.<key>.Single()
        key.@logonCount = "813"
        ' The edited logonCount appears because the cached copy had already expired, forcing a
        ' second fetch.
        Assert.Equal(813, account.GetAccountStatusAsync().Result.LogonCount)
        ' One server status request plus two account status requests.
        Assert.Equal(3, _api.Requests.Count)

        ' An error answer, then no answer at all, give the cached data with the errors.
        key.@vCode = "revoked"
        ' With the vCode no longer matching, the server answers with error 203. The endpoint still
        ' returns the stored 813, marked CacheInValid.
        Dim refused = account.GetAccountStatusResponseAsync().Result
        Assert.Equal(ResponseSource.CacheInValid, refused.Source)
        Assert.Equal(813, refused.ResponseData.LogonCount)
        Assert.Equal(203, refused.Errors.Single().ErrorId)

        ' After the server is disposed, the address no longer answers. The cached data still comes
        ' back, with error id 3 first.
        _api.Dispose()
        Dim unreachable = account.GetAccountStatusResponseAsync().Result
        Assert.Equal(813, unreachable.ResponseData.LogonCount)
        Assert.Equal(3, unreachable.Errors.First().ErrorId)
    End Sub
End Class
