' Collection of market price records: the payload's "items" array binds to Entries, one
' CrestMarketPriceEntry per element, while the inherited counts describe paging; the constructor
' tags the entity as MarketPrices.
Imports System.Runtime.Serialization
Imports Services.Crest.Enums

Namespace Crest.CrestModels.CrestEntityModels
    <DataContract()>
    <Serializable()>
    Public Class CrestMarketPrices
        Inherits CrestCollection

        Protected _entries As List(Of CrestMarketPriceEntry)
        <DataMember(Name:="items")>
        Public Property Entries() As List(Of CrestMarketPriceEntry)
            Get
                Return _entries
            End Get
            Friend Set(ByVal value As List(Of CrestMarketPriceEntry))
                _entries = value
            End Set
        End Property

        Public Sub New()
            MyBase.New(CrestEntityTypes.MarketPrices)
        End Sub
    End Class
End Namespace
