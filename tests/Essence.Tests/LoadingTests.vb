Imports System.IO
Imports System.IO.Compression
Imports Essence.Core
Imports Essence.Core.Enums
Imports Essence.Tables.Enums
Imports Essence.Tables.Map
Imports Xunit

''' <summary>
''' These tests use the shared fixture core as well, so the one test that modifies it checks
''' afterwards that its linked tables are unchanged.
''' </summary>
Public Class LoadingTests
    Implements IClassFixture(Of LooseCoreFixture)

    Private ReadOnly _fixture As LooseCoreFixture

    Public Sub New(fixture As LooseCoreFixture)
        _fixture = fixture
    End Sub

    <Fact>
    Public Sub LoadsLooseFiles_LinksThemAndCompletesOnTheCreatingThread()
        ' The fixture loaded its core through CoreLoader, which pumps posted callbacks on the
        ' creating thread, so completion there shows the event went through the captured
        ' SynchronizationContext.
        Dim loader = _fixture.Loader
        Dim core = loader.Core

        Assert.Equal(loader.CreatingThread, loader.CompletedOnThread)
        ' A freshly created core held no tables before the load, so OldTables is the empty flag
        ' set.
        Assert.Equal(CType(0, DataTables), loader.Completed.OldTables)
        Assert.Equal(DataTables.All, loader.Completed.NewTables)
        Assert.True(loader.Completed.NewTablesLinked)
        Assert.False(core.ModificationInProgress)
        ' HasFlag with two flags combined is True only when both of them are linked.
        Assert.True(core.LinkedTables.HasFlag(DataTables.MarketGroups Or DataTables.SolarSystemConnections))

        Assert.Equal(7, core.SolarSystems.Count)
        Assert.Equal(3, core.Blueprints.Count)
        Assert.All(core.ProductTypes, Sub(p) Assert.Equal(LinkStates.FullyLinked, p.LinkState))
        ' Rows without an icon or a parent group are linked all the same.
        Assert.All(core.Groups, Sub(g) Assert.Equal(LinkStates.FullyLinked, g.LinkState))
        ' A market group with no parent stores -1 here, while the browser test sees the Parent
        ' property of Ships as Nothing.
        Assert.Equal(-1, core.MarketGroups.Single(Function(m) m.Name = "Ships").ParentGroupId)
        Assert.Equal("Heimat", core.SolarSystems.First(Function(s) s.Name = "Ostara").Region.Name)
    End Sub

    <Fact>
    Public Sub CsvHeaderRowsBlankLinesAndBadJumpRowsAreSkipped()
        ' The loader works on a copy in a random temp folder, so the edits below cannot touch the
        ' shared data folder that other tests load.
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Try
            For Each f In Directory.GetFiles(CoreLoader.DataDir)
                File.Copy(f, Path.Combine(dir, Path.GetFileName(f)))
            Next
            Dim regions = Path.Combine(dir, "mapDenormalizeRegions.csv")
            ' The header row uses the same "$" separator as the data rows, so only header
            ' detection can drop it.
            File.WriteAllText(regions, "itemID$typeID$groupID" & vbLf & File.ReadAllText(regions))
            ' After a blank line, a jump from a system that is not in the data.
            File.AppendAllText(Path.Combine(dir, "mapSolarSystemJumps.csv"), vbLf & "10000001$20000001$39999999$30000001$20000001$10000001" & vbLf)
            ' CoreLoader.Load waits until ModifyDataCoreComplete, so the asserts below see a fully
            ' read and linked core.
            Dim core = CoreLoader.Load(Function() New DataCore(dir)).Core

            ' The header row is dropped.
            Assert.Equal({"Fernland", "Heimat"}, core.Regions.Select(Function(r) r.Name).OrderBy(Function(n) n))
            ' The jump row after the blank line is read, and stays partly linked instead of aborting.
            Dim badJump = core.SolarSystemConnections.Single(Function(c) c.FromSolarSystem Is Nothing)
            ' The row has no matching source system, so FromSolarSystem stays Nothing, and the
            ' load carries on with the connection partly linked.
            Assert.Equal(LinkStates.PartiallyLinked, badJump.LinkState)
        Finally
            ' Recursive delete, because the folder still holds the copied files.
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub LoadsFromTheZipBesideEssenceDll()
        ' A DataCore made without a folder reads this archive, so the test writes it beside the
        ' Essence assembly and deletes it in the Finally block.
        Dim zipPath = Path.Combine(Path.GetDirectoryName(GetType(DataCore).Assembly.Location), "eveStaticData.zip")
        ZipFile.CreateFromDirectory(CoreLoader.DataDir, zipPath)
        Try
            Dim core = CoreLoader.Load(Function() New DataCore()).Core

            Assert.Equal(DataTables.All, core.ContainsTables)
            Assert.Equal(7, core.SolarSystems.Count)
            Assert.Equal(11, core.ProductTypes.Count)
            ' The archive is closed again, so the updater can replace it.
            Using New FileStream(zipPath, FileMode.Open, FileAccess.Write, FileShare.None)
            End Using
        Finally
            File.Delete(zipPath)
        End Try
    End Sub

    <Fact>
    Public Sub MissingDataFileStopsTheLoadWithItsTableName()
        Dim emptyDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(emptyDir)
        Try
            ' CoreLoader.Load rethrows the background load's exception; Units is the first table
            ' read (see the last test), so an empty folder fails on it.
            Dim ex = Assert.Throws(Of ArgumentException)(Sub() CoreLoader.Load(Function() New DataCore(emptyDir)))
            Assert.Contains("Units", ex.Message)
        Finally
            ' Non-recursive delete works only because the failed load left the folder empty.
            Directory.Delete(emptyDir)
        End Try
    End Sub

    <Fact>
    Public Sub ModifyingAgainReportsProgressAndKeepsTheLinkedTables()
        Dim core = _fixture.Core
        Dim linkedBefore = core.LinkedTables
        Dim reads As New List(Of DataTableReadEventArgs)
        Dim links As New List(Of DataTableLinkEventArgs)
        Dim completed As ModifyDataCoreCompleteEventArgs = Nothing
        ' Reloads the same data folder into the already loaded fixture core, so every table is
        ' replaced while it is in use.
        Dim modifier As New DataCoreModifier(core, CoreLoader.DataDir)
        AddHandler modifier.DataTableRead, Sub(s, e) reads.Add(e)
        ' The assert runs inside the handler, so each link step must happen while
        ' ModificationInProgress is still True.
        AddHandler modifier.DataTableLink, Sub(s, e)
                                               links.Add(e)
                                               Assert.True(core.ModificationInProgress)
                                           End Sub
        AddHandler modifier.ModifyDataCoreComplete, Sub(s, e) completed = e

        ' All the event lists are checked right after this call, so Modify raises every read, link
        ' and completion event before it returns.
        modifier.Modify()

        ' Every read event reports 19 as its total, with Units read first and Blueprints last.
        Assert.Equal(19, reads.Count)
        Assert.Equal(DataTables.Units, reads.First().ReadTable)
        Assert.Equal(DataTables.Blueprints, reads.Last().ReadTable)
        Assert.All(reads, Sub(e) Assert.Equal(19, e.TotalTablesToReadCount))
        Assert.Equal(15, links.Count)
        ' AllLinkTablesCount takes the values 0 to 14 in turn over the 15 link events.
        Assert.Equal(Enumerable.Range(0, 15), links.Select(Function(e) e.AllLinkTablesCount))
        Assert.Equal(linkedBefore, core.LinkedTables)
        Assert.False(core.ModificationInProgress)
        ' The core already held every table, so OldTables is All and not the empty set seen on the
        ' first load.
        Assert.Equal(DataTables.All, completed.OldTables)
        Assert.True(completed.NewTablesLinked)
    End Sub
End Class
