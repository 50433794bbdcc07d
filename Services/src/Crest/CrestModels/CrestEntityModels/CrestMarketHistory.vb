' Collection of market history records: the payload's "items" array binds to Entries, one
' CrestMarketHistoryEntry per element, while the inherited counts describe paging; the constructor
' tags the entity as MarketHistory.
Imports System.Runtime.Serialization
Imports Services.Crest.Enums

Namespace Crest.CrestModels.CrestEntityModels
    <DataContract()>
    <Serializable()>
    Public Class CrestMarketHistory
        Inherits CrestCollection

        Protected _entries As List(Of CrestMarketHistoryEntry)
        <DataMember(Name:="items")>
        Public Property Entries() As List(Of CrestMarketHistoryEntry)
            Get
                Return _entries
            End Get
            Friend Set(ByVal value As List(Of CrestMarketHistoryEntry))
                _entries = value
            End Set
        End Property

        Public Sub New()
            MyBase.New(CrestEntityTypes.MarketHistory)
        End Sub
    End Class
End Namespace
