Imports Essence.Core
Imports Essence.Core.Enums
Imports Essence.Tables.Enums
Imports Essence.Tables.Inventory
Imports Essence.Tables.Map
Imports Essence.Util
Imports Xunit

''' <summary>
''' xUnit builds one LooseCoreFixture for the whole class and hands it to the constructor, so every
''' test here reads the same loaded core and must not change it.
''' </summary>
Public Class BrowserTests
    Implements IClassFixture(Of LooseCoreFixture)

    Private ReadOnly _core As DataCore
    Private ReadOnly _browser As DataCoreBrowser

    Public Sub New(fixture As LooseCoreFixture)
        _core = fixture.Core
        _browser = fixture.Core.Browser
    End Sub

    ''' <summary>
    ''' Asserts that the lookup succeeds, so a mistyped or missing name fails the test at this point
    ''' instead of passing Nothing on to the caller.
    ''' </summary>
    Private Function System(name As String) As SolarSystem
        Dim result As SolarSystem = Nothing
        Assert.True(_browser.TryFindSolarSystemByName(name, result))
        Return result
    End Function

    <Fact>
    Public Sub FindsEntriesByIdAndByName()
        Dim moon As Celestial = Nothing
        Assert.True(_browser.TryFind(DataTables.Moons, 40000003, moon))
        Assert.Equal("Ostara", moon.SolarSystem.Name)

        Dim rifter As ProductType = Nothing
        Assert.True(_browser.TryFind(DataTables.ProductTypes, 587, rifter))
        Assert.Equal("Ship", rifter.Group.Category.Name)
        Assert.Equal("Frigates", rifter.MarketGroup.Name)

        ' Starts out holding Ostara, so the next two asserts check that a failed TryFind sets the
        ' output back to Nothing rather than leaving the old value.
        Dim missing As SolarSystem = System("Ostara")
        Assert.False(_browser.TryFind(DataTables.SolarSystems, 39999999, missing))
        Assert.Null(missing)
        ' Asking the Icons table for id 1443 into a SolarSystem variable gives False as well.
        Assert.False(_browser.TryFind(DataTables.Icons, 1443, missing))

        ' A mixed-case name with a trailing asterisk still matches, here giving system 30000005.
        Assert.Equal(30000005, System("eLDAR*").ItemId)
        Dim found As ProductType = Nothing
        ' Lowercase "wolf" finds type 11371, so product names also match without regard to case.
        Assert.True(_browser.TryFindProductTypeByName("wolf", found))
        Assert.Equal(11371, found.TypeId)
        Dim noSystem As SolarSystem = Nothing
        Assert.False(_browser.TryFindSolarSystemByName("Nowhere", noSystem))
    End Sub

    <Fact>
    Public Sub MarketGroupQueriesFollowTheTreeAndTheItemsFilter()
        Dim ships As MarketGroup = Nothing
        Assert.True(_browser.TryFindMarketGroupByName("ships", ships))
        Assert.Null(ships.Parent)
        Assert.False(_browser.TryFindMarketGroupByName("Nowhere", ships, False))
        ' The descendant comes first and the ancestor second: group 5 lies under 4, and swapping
        ' them gives False.
        Assert.True(_browser.IsSameOrSubMarketGroup(5, 4))
        Assert.False(_browser.IsSameOrSubMarketGroup(4, 5))

        ' Names are sorted before comparing, so only the set of products is checked and not the
        ' order the browser returns them in.
        Dim items = _browser.FindProductsBelongingToMarketGroup({4}, MarketGroupItemsFilter.Items, Nothing)
        Assert.Equal({"Merlin", "Osprey", "Rifter", "Wolf"}, items.Select(Function(p) p.Name).OrderBy(Function(n) n))
        Dim blueprints = _browser.FindProductsBelongingToMarketGroup({2}, MarketGroupItemsFilter.Blueprints, Nothing)
        Assert.Equal({"Rifter Blueprint", "Wolf Blueprint"}, blueprints.Select(Function(p) p.Name).OrderBy(Function(n) n))
        Assert.Equal({"Astrahus"}, _browser.FindProductsBelongingToMarketGroup("Structures", MarketGroupItemsFilter.None).Select(Function(p) p.Name))

        ' Type 620 sits in group 4 or below it but not under group 5, so membership is not checked
        ' against sibling or child groups.
        Assert.True(_browser.ProductTypeBelongsToMarketGroup(620, 4, MarketGroupItemsFilter.Items))
        Assert.False(_browser.ProductTypeBelongsToMarketGroup(620, 5, MarketGroupItemsFilter.Items))
        ' Group 2 holds blueprints (see above), and blueprint 691 still gives False, because the
        ' Items filter counts only non-blueprint products.
        Assert.False(_browser.ProductTypeBelongsToMarketGroup(691, 2, MarketGroupItemsFilter.Items))
    End Sub

    <Fact>
    Public Sub ClassifiesBlueprints()
        ' Keyed by TypeId over all three blueprints in the data, so a duplicate id would throw
        ' here before any assert runs.
        Dim types = _core.Blueprints.ToDictionary(Function(b) b.TypeId, Function(b) DataCoreBrowser.DetermineBlueprintType(b))
        Assert.Equal(BlueprintTypes.T1, types(691))
        Assert.Equal(BlueprintTypes.T2, types(11372))
        Assert.Equal(BlueprintTypes.Unpublished, types(999))
    End Sub

    <Fact>
    Public Sub SystemsInJumpRangeGivesRingsUpToTheLastReachableOne()
        ' The result maps each jump count to the systems exactly that many jumps away, and ring 0
        ' holds the start system.
        Dim rings = _browser.SystemsInJumpRange(2UI, "Ostara")
        Assert.Equal({"Ostara"}, rings(0UI).Select(Function(s) s.Name))
        Assert.Equal({"Brenn"}, rings(1UI).Select(Function(s) s.Name))
        Assert.Equal({"Caldus", "Faro"}, rings(2UI).Select(Function(s) s.Name).OrderBy(Function(n) n))

        ' A range of 10 yields only the keys 0 to 4, so no empty rings are added past the farthest
        ' reachable system, which matches RangeTo Eldar being 4.
        Assert.Equal({0UI, 1UI, 2UI, 3UI, 4UI}, _browser.SystemsInJumpRange(10UI, System("Ostara")).Keys.OrderBy(Function(k) k))
        ' A missing start system gives Nothing, not an empty map.
        Assert.Null(_browser.SystemsInJumpRange(3UI, CType(Nothing, SolarSystem)))
    End Sub

    <Fact>
    Public Sub RangeToAndIsAdjacentFollowTheJumps()
        Dim ostara = System("Ostara")
        Assert.Equal(4, ostara.RangeTo(System("Eldar")))
        Assert.Equal(0, ostara.RangeTo(ostara))
        ' Negative results mark cases without a jump count: Nothing gives -1, and the wormhole
        ' system, which has no jump to Ostara, gives -3.
        Assert.Equal(-1, ostara.RangeTo(Nothing))
        Assert.Equal(-3, ostara.RangeTo(System("J100001")))

        Assert.True(ostara.IsAdjacent(System("Brenn")))
        Assert.False(ostara.IsAdjacent(System("Caldus")))
        Assert.False(ostara.IsAdjacent(ostara))
        ' Unlike RangeTo, which returns -3 for this pair, IsAdjacent throws when it starts from
        ' the wormhole system.
        Assert.Throws(Of Exception)(Sub() System("J100001").IsAdjacent(ostara))
    End Sub

    <Fact>
    Public Sub ClassifiesSecurityStatus()
        Assert.Equal(SecurityStatuses.HighSec, System("Ostara").SecurityStatus)
        Assert.Equal(SecurityStatuses.LowSec, System("Brenn").SecurityStatus)
        Assert.Equal(SecurityStatuses.NullSec, System("Dorne").SecurityStatus)
        Assert.Equal(SecurityStatuses.NullSec, System("Eldar").SecurityStatus)
        Assert.Equal(SecurityStatuses.NullSec, System("Faro").SecurityStatus)
        ' J100001 is the only system classed as Wormhole, even though Dorne, Eldar and Faro are
        ' NullSec.
        Assert.Equal({"J100001"}, _browser.GetSystemsWithSecurityStatus(SecurityStatuses.Wormhole).Select(Function(s) s.Name))
    End Sub

    <Fact>
    Public Sub ToProperCapitalisesEachWord()
        ' Worked example: "hello  WORLD " gives "Hello World ", so each word is capitalised and
        ' lowered, the double space shrinks to one, and the trailing space stays.
        Assert.Equal("Hello World ", "hello  WORLD ".ToProper())
    End Sub
End Class
