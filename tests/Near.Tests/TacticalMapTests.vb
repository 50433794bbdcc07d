Imports System.ComponentModel.DataAnnotations.Schema
Imports System.IO
Imports Near.Models.Enums
Imports Near.Models.TacticalMap
Imports Near.Models.TacticalMap.GateCamp
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers
Imports Talmedor.FileSystem
Imports Talmedor.MemoryManagement
Imports Talmedor.MemoryManagement.Enums
Imports Xunit

''' <summary>
''' The parts of the tactical map that load without WPF: map profiles (TacticalMapsManager), the
''' stargate information cache, the gate data of saved maps and the statistics tables.
''' </summary>
Public Class TacticalMapTests
    Implements IDisposable

    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "near-tactical-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_root, True)
    End Sub

    <Fact>
    Public Sub ProfilesAreListedFromTheFolderAndTheActiveOneIsDeleted()
        File.WriteAllText(Path.Combine(_root, "Delve.ntm"), "")
        File.WriteAllText(Path.Combine(_root, "Catch.ntm"), "")
        File.WriteAllText(Path.Combine(_root, "notes.txt"), "")
        Dim manager As New TacticalMapsManager(_root)
        Dim changes As New List(Of ProfileChangeTypes)
        AddHandler manager.ProfileCreated, Sub(s, e) changes.Add(ProfileChangeTypes.Create)
        AddHandler manager.ProfileDeleted, Sub(s, e) changes.Add(ProfileChangeTypes.Delete)

        ' The profile saved in the settings is found again whatever its case.
        manager.Initialize("catch")
        ' The watcher hands its reports to the WPF dispatcher; the list is synchronised by hand here.
        manager.StopDirectoryWatch()
        Assert.Equal({"Catch", "Delve"}, manager.Profiles.Select(Function(p) p.Name).OrderBy(Function(n) n))
        Assert.Equal("Catch", manager.ActiveProfile.Name)
        ' Choosing the active map again is no change, so the map is not loaded anew.
        Dim activeChanges = 0
        AddHandler manager.ActiveProfileChanged, Sub(s, e) activeChanges += 1
        manager.ActiveProfile = manager.ActiveProfile
        Assert.Equal(0, activeChanges)

        ' A new map and a duplicate, as the create and duplicate commands write them after their
        ' file dialogs, join the list; a name already listed is not added twice.
        File.WriteAllText(Path.Combine(_root, "Fountain.ntm"), "")
        File.Copy(manager.ActiveProfile.FullPath, Path.Combine(_root, "Catch duplicate.ntm"))
        changes.Clear()
        manager.SyncProfileList()
        Assert.Equal(4, manager.Profiles.Count)
        Assert.Equal(2, changes.Count)
        Assert.False(manager.UpdateProfileList(New Near.Models.IO.FileInfo(Path.Combine(_root, "Delve.ntm"))))

        changes.Clear()
        Assert.True(manager.DeleteActiveProfile())
        Assert.False(File.Exists(Path.Combine(_root, "Catch.ntm")))
        manager.SyncProfileList()
        Assert.DoesNotContain(manager.Profiles, Function(p) p.Name = "Catch")
        Assert.Equal(2, changes.Where(Function(c) c = ProfileChangeTypes.Delete).Count)
    End Sub

    <Fact>
    Public Sub StargateInformationIsSavedAndReadBackThroughTheCacheStore()
        ' The same entry and types the program's cache store knows (NearManager.KnownCfis, types
        ' 11 and 12): retrieval saves the list there, the gate camp check reads it back.
        Using store As New CacheStore(New CacheDirectory(_root, CacheDirectoryTypes.FullyManaged),
                                      New Dictionary(Of Integer, Type) From {{11, GetType(TacticalGateInformation)}, {12, GetType(StargateInformationList)}})
            Dim cfi As New CacheFileInformation(Path.Combine(_root, "StarGateInformations.cfxml"), Nothing, CacheExpirationTypes.None, CacheTypes.Xml, 12)
            Assert.True(store.TryAddCfi(cfi))
            Dim gate As New TacticalGateInformation With {.SystemId1 = 30000142, .SystemName1 = "Jita", .GateId1 = 50001248,
                                                          .SystemId2 = 30000144, .SystemName2 = "Perimeter", .GateId2 = 50001249}
            Assert.True(store.TrySave(cfi.Identifier, New StargateInformationList With {.TacticalGateInformations = New List(Of TacticalGateInformation) From {gate}}))

            Dim loaded As StargateInformationList = Nothing
            Assert.True(store.TryLoad(cfi.Identifier, loaded))
            Dim read = Assert.Single(loaded.TacticalGateInformations)
            Assert.Equal("From Jita (50001248) to Perimeter (50001249)", read.ToString())

            ' The check files each gate under both systems; the same gate seen from its other end is
            ' the same entry, a half-swapped one is not.
            Dim reversed As New TacticalGateInformation With {.SystemId1 = 30000144, .SystemName1 = "Perimeter", .GateId1 = 50001249,
                                                              .SystemId2 = 30000142, .SystemName2 = "Jita", .GateId2 = 50001248}
            Assert.True(New List(Of TacticalGateInformation) From {read}.Contains(reversed))
            reversed.GateId1 = 50001248
            Assert.False(read.Equals(reversed))
        End Using
    End Sub

    <Fact>
    Public Sub SavedGateDataHoldsAbsoluteEndPoints()
        ' TacticalGate.GetSaveData writes the end as start plus offset, so the data's X2/Y2 are map
        ' positions: a jump bridge from (100, 50) to (130, 80).
        Dim bridge As New TacticalJumpBridgeData(7, "JB_A_to_B", 100, 50, 130, 80, 4, New List(Of ItemConnection))
        Assert.Equal("7 - JB_A_to_B:  (100, 50) - (130, 80)", bridge.ToString())
        Assert.Equal(New System.Windows.Point(100, 50), bridge.GetPointClosestToOrigin())
        Dim gate As New TacticalGateData(8, "B_to_C", 300, 300, 20, 10, 4, New List(Of ItemConnection))
        Assert.Equal(New System.Windows.Point(20, 10), gate.GetPointClosestToOrigin())
    End Sub

    <Fact>
    Public Sub EachStatisticsClassHasItsOwnTable()
        Dim tables = {GetType(TacticalSystemStatisticsJumps), GetType(TacticalSystemStatisticsKills), GetType(TacticalSystemStatisticsSovereignty)}.
            Select(Function(t) DirectCast(Attribute.GetCustomAttribute(t, GetType(TableAttribute)), TableAttribute).Name)
        Assert.Equal({"SystemStatsJumps", "SystemStatsKills", "SystemStatsSovereignty"}, tables)
    End Sub
End Class
