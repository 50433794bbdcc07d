' One market history record: traded volume, order count, low, high and average prices, and the
' record's date, each mapped from the payload key named on its property. ToString condenses the
' date, volume and average price into one line.
Imports System.Runtime.Serialization

Namespace Crest.CrestModels
    <DataContract()>
    <Serializable()>
    Public Class CrestMarketHistoryEntry
        ''' <summary>
        ''' Bound to the "volume" key, not "quantity"; Long leaves room for totals beyond the
        ''' Integer range.
        ''' </summary>
        Private _quantity As Long
        <DataMember(Name:="volume")>
        Public Property Quantity() As Long
            Get
                Return _quantity
            End Get
            Friend Set(ByVal value As Long)
                _quantity = value
            End Set
        End Property

        Private _orderCount As Long
        <DataMember(Name:="orderCount")>
        Public Property OrderCount() As Long
            Get
                Return _orderCount
            End Get
            Friend Set(ByVal value As Long)
                _orderCount = value
            End Set
        End Property

        ''' <summary>
        ''' Prices use Decimal, so the low, high and average values are kept as exact base-10
        ''' amounts rather than binary floating point.
        ''' </summary>
        Private _lowPrice As Decimal
        <DataMember(Name:="lowPrice")>
        Public Property LowPrice() As Decimal
            Get
                Return _lowPrice
            End Get
            Friend Set(ByVal value As Decimal)
                _lowPrice = value
            End Set
        End Property

        Private _highPrice As Decimal
        <DataMember(Name:="highPrice")>
        Public Property HighPrice() As Decimal
            Get
                Return _highPrice
            End Get
            Friend Set(ByVal value As Decimal)
                _highPrice = value
            End Set
        End Property

        Private _averagePrice As Decimal
        <DataMember(Name:="avgPrice")>
        Public Property AveragePrice() As Decimal
            Get
                Return _averagePrice
            End Get
            Friend Set(ByVal value As Decimal)
                _averagePrice = value
            End Set
        End Property

        Private _entryDate As Date
        <DataMember(Name:="date")>
        Public Property EntryDate() As Date
            Get
                Return _entryDate
            End Get
            Friend Set(ByVal value As Date)
                _entryDate = value
            End Set
        End Property

        ''' <summary>
        ''' The date prints as two-digit day, two-digit month and four-digit year joined by dashes;
        ''' "n2" gives two decimals with the current culture's group separators, so an average of
        ''' 1234.5 shows as 1,234.50 under en-US, followed by "ISK".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0} - q: {1}, avg: {2} ISK", _entryDate.ToString("dd-MM-yyyy"), _quantity, _averagePrice.ToString("n2"))
        End Function
    End Class
End Namespace
