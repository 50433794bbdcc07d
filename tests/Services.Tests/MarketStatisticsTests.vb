Imports Services.EveCentral
Imports Services.EveOnline.EndPoints
Imports Services.EveOnline.Enums
Imports Stubs
Imports Xunit

Public Class MarketStatisticsTests
    <Fact>
    Public Sub StatisticsAreAskedForInBatchesOf150AndMerged()
        ' The base address is a shared static setting, so the real value is kept here and written
        ' back once the test ends.
        Dim realBaseUrl = EndPointEntity.MarketStatisticsBaseUrl
        Using market As New MarketStatServer()
            EndPointEntity.MarketStatisticsBaseUrl = market.BaseAddress
            ' Three orders for type 34 are in region 10000002: two buy and one sell. One order for
            ' 34 is in region 10000043, and one sell order is for 35. Only 10000002 is requested
            ' below, so the 10000043 order must not count.
            For Each o In {(34, 10000002, True, 4D, 1000L), (34, 10000002, True, 5D, 500L), (34, 10000002, False, 6D, 200L),
                           (34, 10000043, False, 1D, 100L), (35, 10000002, False, 9D, 10L)}
                market.Orders.Add(New MarketStatServer.MarketOrder With {.TypeId = o.Item1, .RegionId = o.Item2, .IsBuy = o.Item3, .Price = o.Item4, .Volume = o.Item5})
            Next
            ' 151 types: Tritanium first, Pyerite last, so it falls in the second batch.
            Dim types = {34}.Concat(Enumerable.Range(1000, 149)).Concat({35}).ToArray()

            ' .Result blocks until every batch has been fetched and merged into one response.
            Dim stats = New EveCentralEndPoint().GetMarketStatisticsResponseAsync(types, {10000002}).Result
            Assert.Empty(stats.Errors)
            ' 151 types in batches of at most 150 gives exactly two requests: 150 types, then the
            ' last one.
            Assert.Equal(2, market.Requests.Count)
            Assert.Equal(151, stats.ResponseData.MarketStatistics.Count)
            Dim tritanium = stats.ResponseData.MarketStatistics.First()
            ' 1000 + 500 from the two buy orders.
            Assert.Equal(1500L, tritanium.BuyOrderStatistics.Volume)
            ' Worked out as (4 + 5) / 2 = 4.5. A volume-weighted mean would give (4*1000 +
            ' 5*500)/1500 ≈ 4.33, so the average is not weighted by volume.
            Assert.Equal(4.5D, tritanium.BuyOrderStatistics.Average)
            ' If the region 10000043 order at price 1 had leaked in, this would read 1, not 6.
            Assert.Equal(6D, tritanium.SellOrderStatistics.Min)
            Assert.Equal(9D, stats.ResponseData.MarketStatistics.Last().SellOrderStatistics.Max)

            ' A server error comes back as the response's error, also when it is cached.
            EndPointEntity.MarketStatisticsBaseUrl = market.BaseAddress & "/gone"
            ' The same failing request is made twice, so the second answer is read after the first
            ' has been stored.
            For i = 1 To 2
                Dim failed = New EveCentralEndPoint().GetMarketStatisticsResponseAsync({36}, {10000002}).Result
                Assert.Contains(failed.Errors, Function(e) e.ErrorEntityType = ErrorEntityTypes.EveCentralError AndAlso e.ErrorMessage = "Not found")
            Next
        End Using
        EndPointEntity.MarketStatisticsBaseUrl = realBaseUrl
    End Sub
End Class
