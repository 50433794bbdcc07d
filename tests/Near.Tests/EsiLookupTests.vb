Imports Near.Models
Imports Newtonsoft.Json.Linq
Imports Services.zKillBoard.DataEntities
Imports Stubs
Imports Xunit

''' <summary>
''' The look-ups that go through ESI at the address of EsiHelper.Config, against the ESI stand-in.
''' One class, because the configuration is shared.
''' </summary>
Public Class EsiLookupTests
    <Fact>
    Public Sub ValidateNamesKeepsTheOrderAndGivesUnknownNamesIdZero()
        ' Clipboard lines split at line feeds keep the carriage return of Windows line ends.
        Using server As New EsiServer()
            server.Characters(90000001) = New JObject From {{"name", "Pilot One"}}
            server.Characters(90000002) = New JObject From {{"name", "Pilot Two"}}
            ' A corporation of that name is no character.
            server.Corporations(98000001) = New JObject From {{"name", "Nobody Here"}}
            EsiHelper.Config.BasePath = server.BaseAddress & "/latest"
            Dim results = EsiHelper.ValidateNames(New List(Of String) From {"pilot two" & vbCr, "Nobody Here", "Pilot One"}).Result

            Assert.Single(server.Requests)
            Assert.Equal({"Pilot Two", "Nobody Here", "Pilot One"}, results.Select(Function(r) r.CharacterName))
            Assert.Equal({90000002L, 0L, 90000001L}, results.Select(Function(r) r.CharacterId))

            ' An error answer gives no results at all (the callers treat Nothing as "not validated").
            EsiHelper.Config.BasePath = server.BaseAddress & "/nowhere"
            Assert.Null(EsiHelper.ValidateNames(New List(Of String) From {"Pilot One"}).Result)
        End Using
    End Sub

    <Fact>
    Public Sub KillmailResolverReadsTheKillmailOnceAndAttachesTheZkbStats()
        Using server As New EsiServer()
            server.Killmails.Add(New JObject From {
                {"killmail_id", 123456789}, {"killmail_time", "2026-12-15T01:02:03Z"}, {"solar_system_id", 30000142},
                {"victim", New JObject From {{"character_id", 90000001}, {"corporation_id", 98000001}, {"ship_type_id", 587}, {"damage_taken", 1200}}},
                {"attackers", New JArray(New JObject From {{"character_id", 90000002}, {"damage_done", 1200}, {"final_blow", True}})},
                {"zkb", New JObject From {{"hash", "goodhash"}}}})
            EsiHelper.Config.BasePath = server.BaseAddress & "/latest"
            Dim resolver As New KillmailResolver()
            Dim stats As New ZkbStats With {.Hash = "goodhash", .TotalValue = 1000000D}

            Dim kill = resolver.GetKillmail(123456789L, "goodhash", stats).Result
            Assert.Equal(123456789L, kill.KillId)
            Assert.Equal(90000001L, kill.Victim.CharacterId)
            Assert.Equal(587, kill.Victim.ShipTypeId)
            Assert.Equal(90000002L, kill.Attackers(0).CharacterId)
            Assert.Same(stats, kill.Zkb)

            ' Killmails never change: the second request for it is answered from memory.
            Assert.Same(kill, resolver.GetKillmail(123456789L, "goodhash", stats).Result)
            Assert.Equal({"/latest/killmails/123456789/goodhash/?datasource=tranquility"}, server.Requests)

            ' A refused id/hash pair gives Nothing and is asked again next time.
            Assert.Null(resolver.GetKillmail(5L, "goodhash", stats).Result)
            Assert.Null(resolver.GetKillmail(5L, "goodhash", stats).Result)
            Assert.Equal(3, server.Requests.Count)
        End Using
    End Sub

    <Fact>
    Public Sub NameResolverGetsAllThreeNamesAndSkipsMissingIds()
        Using server As New EsiServer()
            server.Characters(90000001) = New JObject From {{"name", "Pilot One"}, {"corporation_id", 98000001}}
            server.Corporations(98000001) = New JObject From {{"name", "Pilot Corp"}, {"ticker", "PC"}}
            EsiHelper.Config.BasePath = server.BaseAddress & "/latest"
            Dim resolver As New NameResolver()

            Dim names = resolver.GetAllNames(90000001L, 98000001L, 0L).Result
            Assert.Equal("Pilot One", names.CharacterName)
            Assert.Equal("Pilot Corp", names.CorporationName)
            ' No alliance (id 0): an empty name, without a request.
            Assert.Equal(String.Empty, names.AllianceName)

            ' Known names are not asked for again; an unknown one is an empty name, asked each time.
            Assert.Equal("Pilot Corp", resolver.GetCorporationName(98000001L).Result)
            Assert.Equal(String.Empty, resolver.GetAllianceName(99000001L).Result)
            Assert.Equal(String.Empty, resolver.GetAllianceName(99000001L).Result)
            Assert.Equal(4, server.Requests.Count)
        End Using
    End Sub
End Class
