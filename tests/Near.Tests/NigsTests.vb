Imports Near.Core.Databases
Imports Near.Core.Entities.Enums
Imports Near.Models
Imports Newtonsoft.Json.Linq
Imports Services.zKillBoard
Imports Services.zKillBoard.Enums
Imports Stubs
Imports Xunit

' EsiHelper.Config and ZkbSettings.BaseUrl are shared: tests that point them at a stand-in run one
' at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The N.I.S. (Core.Nigs) holds WPF types (BitmapImage, ListCollectionView, and NigsCharacter and
''' the killmail entries hold BitmapImage too), so neither it nor its characters load under Mono.
''' These tests take the steps of its jobs that do load, in the order and with the settings Nigs
''' uses them.
''' </summary>
Public Class NigsTests
    ''' <summary>
    ''' Nigs.Initialize asks DatabaseHelper whether LocalDB is installed and goes "Offline" when it
    ''' isn't, as here; every database step then returns at once. (Its connection, to
    ''' "|DataDirectory|\NearRecords.mdf", is refused by Mono's SqlClient: that step is Windows-only.)
    ''' </summary>
    <Fact>
    Public Sub WithoutLocalDbTheRecordsDatabaseIsOffline()
        Assert.False(DatabaseHelper.CheckLocalDbExists())
        Assert.Equal(DbVersions.None, DatabaseHelper.CheckLocalDbVersion())
    End Sub

    ''' <summary>
    ''' A character's dossier (Nigs.RetrieveGeneralInfoInternal): its kills and its losses from
    ''' zKillboard, each resolved to the full killmail through ESI, then the victim's names (and on
    ''' losses the names of the attacker who did most damage).
    ''' </summary>
    <Fact>
    Public Sub DossierListsKillsAndLossesAndResolvesTheirKillmailsAndNames()
        Dim realBaseUrl = ZkbSettings.BaseUrl
        Using zkb As New ZkbServer(), esi As New EsiServer()
            ' Pilot 91000001 kills 91000002 twice and is killed once by 91000002 (100 damage) and
            ' 91000003 (900 damage).
            For Each k In {(501L, "2026-12-14T10:00:00Z", 91000002L, {(91000001L, 500)}),
                           (502L, "2026-12-14T11:00:00Z", 91000002L, {(91000001L, 500)}),
                           (503L, "2026-12-14T12:00:00Z", 91000001L, {(91000002L, 100), (91000003L, 900)})}
                Dim attackers As New JArray(k.Item4.Select(Function(a) New JObject From {{"character_id", a.Item1}, {"corporation_id", 98000001}, {"damage_done", a.Item2}, {"ship_type_id", 587}}))
                Dim kill As New JObject From {
                    {"killmail_id", k.Item1}, {"killmail_time", k.Item2}, {"solar_system_id", 30000142},
                    {"victim", New JObject From {{"character_id", k.Item3}, {"corporation_id", 98000001}, {"ship_type_id", 587}}},
                    {"attackers", attackers}, {"zkb", New JObject From {{"hash", $"h{k.Item1}"}, {"totalValue", 1000000.0}}}}
                zkb.Kills.Add(kill)
                esi.Killmails.Add(kill)
            Next
            For Each c In {(91000001L, "Pilot One"), (91000002L, "Pilot Two"), (91000003L, "Pilot Three")}
                esi.Characters(c.Item1) = New JObject From {{"name", c.Item2}, {"corporation_id", 98000001}}
            Next
            esi.Corporations(98000001) = New JObject From {{"name", "Pilot Corp"}, {"ticker", "PC"}}
            ZkbSettings.BaseUrl = zkb.BaseAddress & "/api"
            EsiHelper.Config.BasePath = esi.BaseAddress & "/latest"
            Try
                Dim board As New ZkbEndPoint()
                Dim killmails As New KillmailResolver()
                Dim names As New NameResolver()

                Dim kills = board.GetKillMailsResponseAsync(New ZkbSettings With {.FetchType = ZkbFetchTypeModifiers.Kills, .CharacterIds = New List(Of Long) From {91000001L}}, False, Nothing).Result
                Assert.Empty(kills.Errors)
                Assert.Equal({502L, 501L}, kills.ResponseData.Kills.Select(Function(k) k.KillId))
                Dim fullKill = killmails.GetKillmail(kills.ResponseData.Kills(0).KillId, kills.ResponseData.Kills(0).Zkb.Hash, kills.ResponseData.Kills(0).Zkb, Nothing).Result
                Assert.Equal(New Date(2026, 12, 14, 11, 0, 0), fullKill.KillTime.ToUniversalTime())
                Dim victim = names.GetAllNames(fullKill.Victim.CharacterId, fullKill.Victim.CorporationId, fullKill.Victim.AllianceId, Nothing).Result
                Assert.Equal({"Pilot Two", "Pilot Corp", ""}, {victim.CharacterName, victim.CorporationName, victim.AllianceName})

                Dim losses = board.GetKillMailsResponseAsync(New ZkbSettings With {.FetchType = ZkbFetchTypeModifiers.Losses, .CharacterIds = New List(Of Long) From {91000001L}}, False, Nothing).Result
                Dim loss = killmails.GetKillmail(losses.ResponseData.Kills.Single().KillId, losses.ResponseData.Kills.Single().Zkb.Hash, losses.ResponseData.Kills.Single().Zkb, Nothing).Result
                Assert.Equal(91000001L, loss.Victim.CharacterId)
                Dim top = loss.Attackers.OrderBy(Function(a) a.DamageDone).Last()
                Assert.Equal("Pilot Three", names.GetAllNames(top.CharacterId, top.CorporationId, top.AllianceId, Nothing).Result.CharacterName)
            Finally
                ZkbSettings.BaseUrl = realBaseUrl
            End Try
        End Using
    End Sub
End Class
