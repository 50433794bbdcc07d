' Holds one set of market figures for an item: volume, average, max, min, standard deviation,
' median and percentile, each read from a like-named child element. The values are filled only by
' Parse, which the string and XElement constructors reach through the inherited Parse overload.
' TypeId and the statistics type are never parsed here; MarketStatistic assigns them through the
' Friend fields after construction.
Imports Services.EveCentral.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums
Imports Services.EveOnline.Enums

Namespace EveCentral.DataEntities

	''' <summary>
	''' Market order statistic for specific TypeID
	''' </summary>
	<Serializable()>
	Public Class MarketOrderStatistics
		Inherits EveOnline.DataEntities.DataEntity

		''' <summary>
		''' Friend so that MarketStatistic can set it in an object initializer; Parse never touches
		''' it, so it stays 0 unless the creator assigns it.
		''' </summary>
		Friend _TypeId As Integer
		Public ReadOnly Property TypeId As Integer
			Get
				Return _TypeId
			End Get
		End Property

		''' <summary>
		''' Set like _TypeId by the creator; otherwise it keeps the enum's default value.
		''' </summary>
		Friend _MarketOrderStatisticsType As MarketOrderStatisticsTypes
		Public ReadOnly Property MarketOrderStatisticsType As MarketOrderStatisticsTypes
			Get
				Return _MarketOrderStatisticsType
			End Get
		End Property

		Private _volume As Long
		Public ReadOnly Property Volume As Long
			Get
				Return _volume
			End Get
		End Property

		Private _average As Decimal
		Public ReadOnly Property Average As Decimal
			Get
				Return _average
			End Get
		End Property

		Private _max As Decimal
		Public ReadOnly Property Max As Decimal
			Get
				Return _max
			End Get
		End Property

		Private _min As Decimal
		Public ReadOnly Property Min As Decimal
			Get
				Return _min
			End Get
		End Property

		Private _standardDeviation As Decimal
		Public ReadOnly Property StandardDeviation As Decimal
			Get
				Return _standardDeviation
			End Get
		End Property

		Private _median As Decimal
		Public ReadOnly Property Median As Decimal
			Get
				Return _median
			End Get
		End Property

		Private _percentile As Decimal
		Public ReadOnly Property Percentile As Decimal
			Get
				Return _percentile
			End Get
		End Property

		''' <summary>
		''' No parsing happens here, so every figure and TypeId stay 0.
		''' </summary>
		Public Sub New()
			MyBase.New(DataEntityTypes.MarketOrderStatistics)
		End Sub

		Public Sub New(xmlData As String)
			MyBase.New(DataEntityTypes.MarketOrderStatistics)
			Parse(xmlData)
		End Sub

		''' <summary>
		''' MarketStatistic uses this with its "buy", "sell" or "all" element, so the child names
		''' below are looked up inside that element.
		''' </summary>
		Public Sub New(xElementData As XElement)
			MyBase.New(DataEntityTypes.MarketOrderStatistics)
			Parse(xElementData)
		End Sub


		Friend Overrides Sub Parse(xmlHelper As XmlHelper)
			_volume = xmlHelper.ParseToValue(Of Long)("volume", XmlEntities.Element, Nothing)
			' The XML names differ from the property names here and for stddev: "avg" feeds
			' Average and "stddev" feeds StandardDeviation.
			_average = xmlHelper.ParseToValue(Of Decimal)("avg", XmlEntities.Element, Nothing)
			_max = xmlHelper.ParseToValue(Of Decimal)("max", XmlEntities.Element, Nothing)
			_min = xmlHelper.ParseToValue(Of Decimal)("min", XmlEntities.Element, Nothing)
			_standardDeviation = xmlHelper.ParseToValue(Of Decimal)("stddev", XmlEntities.Element, Nothing)
			_median = xmlHelper.ParseToValue(Of Decimal)("median", XmlEntities.Element, Nothing)
			_percentile = xmlHelper.ParseToValue(Of Decimal)("percentile", XmlEntities.Element, Nothing)

		End Sub

		''' <summary>
		''' Shows identity only, not figures, e.g. TypeId 34 of the buy side gives "Id: 34 - type:
		''' Buy".
		''' </summary>
		Public Overrides Function ToString() As String
			Return $"Id: {_TypeId.ToString()} - type: {_MarketOrderStatisticsType.ToString()}"
		End Function

	End Class
End Namespace
