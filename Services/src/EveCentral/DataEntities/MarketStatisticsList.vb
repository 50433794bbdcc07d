' Collects market statistics for many item types from one XML reply. Parse walks every "type"
' descendant element and appends a MarketStatistic built from each, in document order.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveCentral.DataEntities
	''' <summary>
	''' List of market order statistics
	''' </summary>
	''' <remarks>Statistics can be obtained through the fast market API (http://api.eve-central.com/api/evemon)</remarks>
	<Serializable()>
	Public Class MarketStatisticsList
		Inherits EveOnline.DataEntities.DataEntity

		''' <summary>
		''' Created in each constructor before any parsing, so it is never Nothing and an empty
		''' reply leaves it empty.
		''' </summary>
		Private ReadOnly _marketStatistics As List(Of MarketStatistic)
		Public ReadOnly Property MarketStatistics As List(Of MarketStatistic)
			Get
				Return _marketStatistics
			End Get
		End Property

		Public Sub New()
			MyBase.New(DataEntityTypes.MarketStatisticsList)
			_marketStatistics = New List(Of MarketStatistic)
		End Sub

		Public Sub New(xmlData As String)
			MyBase.New(DataEntityTypes.MarketStatisticsList)
			_marketStatistics = New List(Of MarketStatistic)
			Parse(xmlData)
		End Sub


		Friend Overrides Sub Parse(xmlHelper As XmlHelper)
			' Entries are added to whatever the list already holds, not swapped in.
			For Each item In xmlHelper.ParseToValue(Of IEnumerable(Of XElement))("type", XmlEntities.DescendantElementList, Nothing)
				_marketStatistics.Add(New MarketStatistic(item))
			Next
		End Sub

		Public Overrides Function ToString() As String
			' Reports only how many entries the list holds, e.g. "Statistics count: 3".
			Return $"Statistics count: {MarketStatistics.Count.ToString()}"
		End Function

	End Class
End Namespace
