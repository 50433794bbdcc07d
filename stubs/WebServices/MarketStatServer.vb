' Stand-in for the market statistics service (http://api.eve-central.com/api/marketstat).
Imports System.Globalization
Imports System.Net

''' <summary>
''' Computes the marketstat answer from Orders, the market orders the test hands in: for each
''' typeid asked for, buy, sell and all statistics over the orders in the regionlimit regions (or
''' the usesystem system) with at least minQ units.
''' </summary>
Public Class MarketStatServer
    Inherits StubServer

    ''' <summary>
    ''' The orders on the market.
    ''' </summary>
    Public Property Orders As New List(Of MarketOrder)

    Protected Overrides Function Answer(request As HttpListenerRequest) As Reply
        If request.Url.AbsolutePath <> "/marketstat" Then Return New Reply(404, "text/plain", "Not found")
        Dim q = request.QueryString
        Dim regions = If(q.GetValues("regionlimit"), {}).Select(AddressOf Integer.Parse).ToList()
        Dim system = If(q("usesystem") Is Nothing, 0, Integer.Parse(q("usesystem")))
        Dim minQ = If(q("minQ") Is Nothing, 1, Long.Parse(q("minQ")))
        Dim chosen = Orders.Where(Function(o) (regions.Count = 0 OrElse regions.Contains(o.RegionId)) AndAlso
                                               (system = 0 OrElse o.SystemId = system) AndAlso o.Volume >= minQ).ToList()
        Dim types = From id In q.GetValues("typeid").Select(AddressOf Integer.Parse)
                    Let ofType = chosen.Where(Function(o) o.TypeId = id).ToList()
                    Select <type id=<%= id %>>
                               <%= Statistics("buy", ofType.Where(Function(o) o.IsBuy), 0.95) %>
                               <%= Statistics("sell", ofType.Where(Function(o) Not o.IsBuy), 0.05) %>
                               <%= Statistics("all", ofType, 0.05) %>
                           </type>
        Dim doc = <evec_api version="2.0" method="marketstat_xml"><marketstat><%= types %></marketstat></evec_api>
        Return New Reply(200, "text/xml; charset=utf-8", doc.ToString())
    End Function

    ''' <summary>
    ''' Volume, average, extremes, standard deviation, median and the price at the given fraction of
    ''' the sorted prices, over the orders given.
    ''' </summary>
    Private Shared Function Statistics(name As String, orders As IEnumerable(Of MarketOrder), fraction As Double) As XElement
        Dim prices = orders.Select(Function(o) o.Price).OrderBy(Function(p) p).ToList()
        Dim avg = If(prices.Count = 0, 0D, prices.Average())
        Dim stddev = If(prices.Count = 0, 0D, CDec(Math.Sqrt(prices.Average(Function(p) CDbl((p - avg) * (p - avg))))))
        Dim at = Function(f As Double) If(prices.Count = 0, 0D, prices(CInt(Math.Floor(f * (prices.Count - 1)))))
        Dim median = If(prices.Count = 0, 0D, (prices((prices.Count - 1) \ 2) + prices(prices.Count \ 2)) / 2)
        Dim text = Function(d As Decimal) d.ToString("0.00", CultureInfo.InvariantCulture)
        Return New XElement(name,
            <volume><%= orders.Sum(Function(o) o.Volume) %></volume>,
            <avg><%= text(avg) %></avg>,
            <max><%= text(If(prices.Count = 0, 0D, prices.Last())) %></max>,
            <min><%= text(If(prices.Count = 0, 0D, prices.First())) %></min>,
            <stddev><%= text(stddev) %></stddev>,
            <median><%= text(median) %></median>,
            <percentile><%= text(at(fraction)) %></percentile>)
    End Function

    ''' <summary>
    ''' One market order.
    ''' </summary>
    Public Class MarketOrder
        Public Property TypeId As Integer
        Public Property RegionId As Integer
        Public Property SystemId As Integer
        Public Property IsBuy As Boolean
        Public Property Price As Decimal
        Public Property Volume As Long
    End Class
End Class
