' One element of the market prices list: the item type as a named link, plus its average and
' adjusted prices, both Decimal.
Imports System.Runtime.Serialization

Namespace Crest.CrestModels
    <DataContract()>
    <Serializable()>
    Public Class CrestMarketPriceEntry

        Private _type As CrestNamedEntity
        <DataMember(Name:="type")>
        Public Property Type() As CrestNamedEntity
            Get
                Return _type
            End Get
            Friend Set(ByVal value As CrestNamedEntity)
                _type = value
            End Set
        End Property

        Private _averagePrice As Decimal
        <DataMember(Name:="averagePrice")>
        Public Property AveragePrice() As Decimal
            Get
                Return _averagePrice
            End Get
            Friend Set(ByVal value As Decimal)
                _averagePrice = value
            End Set
        End Property

        ''' <summary>
        ''' Held apart from AveragePrice; both come straight from the payload, and nothing here
        ''' derives one from the other.
        ''' </summary>
        Private _adjustedPrice As Decimal
        <DataMember(Name:="adjustedPrice")>
        Public Property AdjustedPrice() As Decimal
            Get
                Return _adjustedPrice
            End Get
            Friend Set(ByVal value As Decimal)
                _adjustedPrice = value
            End Set
        End Property

        ''' <summary>
        ''' Reads _type.Name directly, so Type must be set. Example: name "X", average 10 and
        ''' adjusted 9.5 give "X - avg: 10.00 - adj: 9.50".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0} - avg: {1} - adj: {2}", _type.Name, _averagePrice.ToString("n2"), _adjustedPrice.ToString("n2"))
        End Function
    End Class
End Namespace
