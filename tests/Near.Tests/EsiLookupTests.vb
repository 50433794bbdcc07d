Imports System.IO
Imports Near.Models
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Services.zKillBoard.DataEntities
Imports Xunit

''' <summary>
''' The look-ups that go through ESI at the address of EsiHelper.Config, against the tests' own
''' server on 127.0.0.1. One class, because the configuration is shared.
''' </summary>
Public Class EsiLookupTests
    <Fact>
    Public Sub ValidateNamesKeepsTheOrderAndGivesUnknownNamesIdZero()
        ' The server knows the names of its own list, whatever their case.
        Dim known As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {{"Pilot One", 90000001}, {"Pilot Two", 90000002}}
        Dim requests As Integer
        Using server As New LocalEsiServer(Function(rq, rs)
                                               requests += 1
                                               If rq.HttpMethod <> "POST" OrElse Not rq.Url.AbsolutePath.EndsWith("/universe/ids/") Then rs.StatusCode = 404 : Return Nothing
                                               Dim names = JArray.Parse(New StreamReader(rq.InputStream).ReadToEnd()).Select(Function(n) CStr(n))
                                               Return JsonConvert.SerializeObject(New With {
                                                   .characters = names.Where(Function(n) known.ContainsKey(n)).Select(Function(n) New With {.id = known(n), .name = known.Keys.First(Function(k) k.Equals(n, StringComparison.OrdinalIgnoreCase))})})
                                           End Function)
            EsiHelper.Config.BasePath = server.BasePath
            Dim results = EsiHelper.ValidateNames(New List(Of String) From {"pilot two", "Nobody Here", "Pilot One"}).Result

            Assert.Equal(1, requests)
            Assert.Equal({"Pilot Two", "Nobody Here", "Pilot One"}, results.Select(Function(r) r.CharacterName))
            Assert.Equal({90000002L, 0L, 90000001L}, results.Select(Function(r) r.CharacterId))
        End Using

        ' An error answer gives no results at all (the callers treat Nothing as "not validated").
        Using server As New LocalEsiServer(Function(rq, rs)
                                               rs.StatusCode = 503
                                               Return "{""error"":""unavailable""}"
                                           End Function)
            EsiHelper.Config.BasePath = server.BasePath
            Assert.Null(EsiHelper.ValidateNames(New List(Of String) From {"Pilot One"}).Result)
        End Using
    End Sub

    <Fact>
    Public Sub KillmailResolverReadsTheKillmailOnceAndAttachesTheZkbStats()
        Dim paths As New List(Of String)
        Using server As New LocalEsiServer(Function(rq, rs)
                                               paths.Add(rq.Url.AbsolutePath)
                                               Dim parts = rq.Url.AbsolutePath.Trim("/"c).Split("/"c)
                                               If parts.Length <> 4 OrElse parts(1) <> "killmails" OrElse parts(3) <> "goodhash" Then rs.StatusCode = 422 : Return "{""error"":""Invalid killmail_id and/or killmail_hash""}"
                                               Return JsonConvert.SerializeObject(New With {
                                                   .killmail_id = CLng(parts(2)), .killmail_time = "2026-12-15T01:02:03Z", .solar_system_id = 30000142,
                                                   .victim = New With {.character_id = 90000001, .corporation_id = 98000001, .alliance_id = 99000001, .ship_type_id = 587, .damage_taken = 1200},
                                                   .attackers = {New With {.character_id = 90000002, .damage_done = 1200, .final_blow = True}}})
                                           End Function)
            EsiHelper.Config.BasePath = server.BasePath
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
            Assert.Equal({"/latest/killmails/123456789/goodhash/"}, paths)

            ' A refused id/hash pair gives Nothing and is asked again next time.
            Assert.Null(resolver.GetKillmail(5L, "badhash", stats).Result)
            Assert.Null(resolver.GetKillmail(5L, "badhash", stats).Result)
            Assert.Equal(3, paths.Count)
        End Using
    End Sub

    <Fact>
    Public Sub NameResolverGetsAllThreeNamesAndSkipsMissingIds()
        Dim paths As New List(Of String)
        Using server As New LocalEsiServer(Function(rq, rs)
                                               paths.Add(rq.Url.AbsolutePath)
                                               Dim parts = rq.Url.AbsolutePath.Trim("/"c).Split("/"c)
                                               Return JsonConvert.SerializeObject(New With {.name = $"{parts(1)} {parts(2)}", .corporation_id = 98000001})
                                           End Function)
            EsiHelper.Config.BasePath = server.BasePath
            Dim resolver As New NameResolver()

            Dim names = resolver.GetAllNames(90000001L, 98000001L, 0L).Result
            Assert.Equal("characters 90000001", names.CharacterName)
            Assert.Equal("corporations 98000001", names.CorporationName)
            ' No alliance (id 0): an empty name, without a request.
            Assert.Equal(String.Empty, names.AllianceName)

            ' Known names are not asked for again.
            Assert.Equal("corporations 98000001", resolver.GetCorporationName(98000001L).Result)
            Assert.Equal(2, paths.Count)
        End Using
    End Sub
End Class
