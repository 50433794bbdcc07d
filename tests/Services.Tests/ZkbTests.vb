Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Services.EveOnline.Enums
Imports Services.zKillBoard
Imports Services.zKillBoard.Enums
Imports Stubs
Imports Xunit

Public Class ZkbTests
    Implements IDisposable

    Private ReadOnly _zkb As New ZkbServer()
    ''' <summary>
    ''' ZkbSettings.BaseUrl is static, so the real value is kept for Dispose to restore.
    ''' </summary>
    Private ReadOnly _realBaseUrl As String = ZkbSettings.BaseUrl

    Public Sub New()
        ' Points every ZkbSettings address at the local server for this test instance.
        ZkbSettings.BaseUrl = _zkb.BaseAddress & "/api"
        Dim cache = Path.Combine(Path.GetDirectoryName(GetType(ZkbEndPoint).Assembly.Location), "Cache")
        ' Clears stored kill lists so no earlier answer counts as cached.
        If Directory.Exists(cache) Then Directory.Delete(cache, True)
        ' Tuples are (kill id, time, victim, attacker, location, hash). Character 7 is the victim
        ' of kill 1 and the attacker in kill 2, and character 8 the reverse. Kill 3 involves only
        ' 9 and 10. Kills 1 and 3 share location 50000001.
        For Each k In {(1, "2026-03-04T14:40:00Z", 7, 8, 50000001, "a1"), (2, "2026-03-04T12:00:00Z", 8, 7, 50000002, "b2"), (3, "2026-03-04T15:10:00Z", 9, 10, 50000001, "c3")}
            _zkb.Kills.Add(JObject.Parse($"{{""killmail_id"":{k.Item1},""killmail_time"":""{k.Item2}"",""solar_system_id"":30000142," &
                $"""victim"":{{""character_id"":{k.Item3},""ship_type_id"":587}},""attackers"":[{{""character_id"":{k.Item4}}}]," &
                $"""zkb"":{{""locationID"":{k.Item5},""hash"":""{k.Item6}"",""totalValue"":1000000.0}}}}"))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _zkb.Dispose()
        ZkbSettings.BaseUrl = _realBaseUrl
    End Sub

    <Fact>
    Public Sub KillsAndLossesAreListedByCharacterAndByLocation()
        Dim board As New ZkbEndPoint()
        ' Kills of character 7 means those where 7 attacked, which is only kill 2.
        Assert.Equal(2L, board.GetKillMailsAsync(New ZkbSettings With {.CharacterIds = New List(Of Long) From {7}, .FetchType = ZkbFetchTypeModifiers.Kills}).Result.Kills.Single().KillId)

        Dim losses = board.GetKillMailsResponseAsync(New ZkbSettings With {.CharacterIds = New List(Of Long) From {7}, .FetchType = ZkbFetchTypeModifiers.Losses}).Result
        Assert.Empty(losses.Errors)
        Dim loss = losses.ResponseData.Kills.Single()
        ' Character 7's only loss is kill 1, with hash a1.
        Assert.Equal("a1", loss.Zkb.Hash)
        Assert.Equal(587, loss.Victim.ShipTypeId)

        Dim gate As New ZkbSettings With {.FetchType = ZkbFetchTypeModifiers.LocationID, .LocationId = 50000001, .StartTime = New Date(2026, 3, 4, 14, 0, 0)}
        ' Kill 2 is at another location and before 14:00. Kills 3 (15:10) and 1 (14:40) remain,
        ' listed newest first.
        Assert.Equal({3L, 1L}, board.GetKillMailsAsync(gate).Result.Kills.Select(Function(k) k.KillId))
    End Sub

    <Fact>
    Public Sub KillListsAreCachedUntilTheyExpire()
        Dim board As New ZkbEndPoint()
        _zkb.CacheSeconds = 600
        ' No fetch type is set, and the answer is kept for the 600 seconds the server sent.
        Dim first = board.GetKillMailsResponseAsync(New ZkbSettings With {.CharacterIds = New List(Of Long) From {7}}).Result
        ' CachedUntil is now plus 600 seconds, within ten seconds either way.
        Assert.InRange(first.CachedUntil, Date.Now.AddSeconds(590), Date.Now.AddSeconds(610))
        Assert.Equal(ResponseSource.CacheValid, board.GetKillMailsResponseAsync(New ZkbSettings With {.CharacterIds = New List(Of Long) From {7}}).Result.Source)
        Assert.Single(_zkb.Requests)

        _zkb.CacheSeconds = 0
        ' Character 8 takes part in kills 1 and 2.
        Assert.Equal(2, board.GetKillMailsAsync(New ZkbSettings With {.CharacterIds = New List(Of Long) From {8}}).Result.Kills.Count)
        ' Removes kill 1, leaving kill 2 as character 8's only entry.
        _zkb.Kills.RemoveAt(0)
        Assert.Single(board.GetKillMailsAsync(New ZkbSettings With {.CharacterIds = New List(Of Long) From {8}}).Result.Kills)
        ' One request for character 7, then two for character 8, because a zero cache time sends
        ' the second one again.
        Assert.Equal(3, _zkb.Requests.Count)
    End Sub
End Class
