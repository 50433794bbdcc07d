Imports Essence.Core
Imports Essence.Tables.Map
Imports Near.Core
Imports Near.Models
Imports Xunit

Public Class CoreLogicTests
    <Fact>
    Public Sub CharacterPositionsSortActiveListenerFirstAndMatchByCharacterName()
        ' The tactical map shows the first three in this order and removes entries by equality.
        Dim positions As New List(Of CharacterPosition) From {
            New CharacterPosition("Jita", "zed", False),
            New CharacterPosition("Amarr", "Bob", False),
            New CharacterPosition("Tama", "Yan", True),
            New CharacterPosition("Rens", "alice", False)}
        positions.Sort()
        Assert.Equal({"Yan", "alice", "Bob", "zed"}, positions.Select(Function(p) p.CharacterName))

        ' The same character in another system and state is the same position (the map's
        ' Contains/Remove); a clone is equal.
        Assert.True(positions.Contains(New CharacterPosition("Dodixie", "Bob", True)))
        Assert.True(positions(1).Equals(positions(1).Clone()))
        Assert.False(positions.Contains(New CharacterPosition("Jita", "bob", False)))
        Assert.True(positions.Remove(New CharacterPosition("Hek", "zed", True)))
        Assert.Equal(3, positions.Count)
    End Sub

    <Fact>
    Public Sub LocalAndGameLogNamesAreRecognizedInEveryClientLanguage()
        ' The log search picks the parser from these names (ChatLogsManager.GetChannelLogs) and the
        ' folder watcher the local log files by their name (ChatLogsManager._chatLogDirectoryWatcher_Ccd).
        For Each name In {"Local", "local", "Lokal", "Локальный"}
            Assert.True(ApplicationHelper.IsLocalName(name), name)
        Next
        For Each name In {"GameLog", "Gamelog", "Spielprotokoll", "Journal de jeu", "Игровой журнал"}
            Assert.True(ApplicationHelper.IsGameLogName(name), name)
        Next
        Assert.False(ApplicationHelper.IsLocalName("Local Intel"))
        Assert.False(ApplicationHelper.IsGameLogName("Local"))

        Assert.True(ApplicationHelper.ContainsLocalName("Local_20261215_101010_90000001.txt"))
        Assert.True(ApplicationHelper.ContainsLocalName("Lokal_20261215_101010_90000001.txt"))
        Assert.False(ApplicationHelper.ContainsLocalName("Localintel_20261215_101010_90000001.txt"))
        Assert.False(ApplicationHelper.ContainsLocalName("Delve Intel_20261215_101010_90000001.txt"))
    End Sub

    <Fact>
    Public Sub TheShippedStaticDataLoadsFromTheZipBesideTheAssemblies()
        ' As NearManager.InitializeSystems creates the core: no folder given, so it reads the
        ' eveStaticData.zip that the build places beside Essence.dll.
        Dim core = CoreLoader.Load(Function() New DataCore()).Core

        Dim ostara As SolarSystem = Nothing
        Assert.True(core.Browser.TryFindSolarSystemByName("Ostara", ostara))
        Assert.Equal(4, ostara.RangeTo(core.SolarSystems.Single(Function(s) s.Name = "Eldar")))
    End Sub
End Class
