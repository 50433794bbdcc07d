' Groups the buy, sell and combined statistics of one item type. Parse reads the "id" attribute,
' then builds one MarketOrderStatistics from each of the "buy", "sell" and "all" child elements
' and stamps each with that id and its side. The culture captured at construction is used only by
' ToString for number formatting.
Imports System.Globalization
Imports System.Threading
Imports Services.EveCentral.Enums
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveCentral.DataEntities

	''' <summary>
	''' Market order statistics for a specific TypeID
	''' </summary>
	<Serializable()>
	Public Class MarketStatistic
		Inherits EveOnline.DataEntities.DataEntity

		''' <summary>
		''' Taken from the thread that creates the object, so ToString formats with that culture
		''' even when called later from another thread.
		''' </summary>
		Private ReadOnly _currentCulture As CultureInfo = Thread.CurrentThread.CurrentCulture

		Private _typeId As Integer
		Public ReadOnly Property TypeId As Integer
			Get
				Return _typeId
			End Get
		End Property

		Private _buyOrderStatistics As MarketOrderStatistics
		Public ReadOnly Property BuyOrderStatistics As MarketOrderStatistics
			Get
				Return _buyOrderStatistics
			End Get
		End Property

		Private _sellOrderStatistics As MarketOrderStatistics
		Public ReadOnly Property SellOrderStatistics As MarketOrderStatistics
			Get
				Return _sellOrderStatistics
			End Get
		End Property

		Private _allOrderStatistics As MarketOrderStatistics
		Public ReadOnly Property AllOrderStatistics As MarketOrderStatistics
			Get
				Return _allOrderStatistics
			End Get
		End Property

		''' <summary>
		''' No parsing happens here, so the three statistics properties stay Nothing until Parse
		''' runs.
		''' </summary>
		Public Sub New()
			MyBase.New(DataEntityTypes.MarketStatistic)
		End Sub

		Public Sub New(xmlData As String)
			MyBase.New(DataEntityTypes.MarketStatistic)
			Parse(xmlData)
		End Sub

		Public Sub New(xElementData As XElement)
			MyBase.New(DataEntityTypes.MarketStatistic)
			Parse(xElementData)
		End Sub

		Friend Overrides Sub Parse(xmlHelper As XmlHelper)
			' Must come before the three children are built, because each initializer copies
			' _typeId.
			_typeId = xmlHelper.ParseToValue(Of Integer)("id", XmlEntities.Attribute, Nothing)

			' The With block runs after the child's constructor, so the child has already parsed
			' its figures before its TypeId and side are assigned.
			_buyOrderStatistics = New MarketOrderStatistics(xmlHelper.ParseToValue(Of XElement)("buy", XmlEntities.Element, Nothing)) With
			                      {
				                      ._TypeId = _typeId,
				                      ._MarketOrderStatisticsType = MarketOrderStatisticsTypes.Buy
			                      }

			_sellOrderStatistics = New MarketOrderStatistics(xmlHelper.ParseToValue(Of XElement)("sell", XmlEntities.Element, Nothing)) With
			                       {
				                       ._TypeId = _typeId,
				                       ._MarketOrderStatisticsType = MarketOrderStatisticsTypes.Sell
			                       }

			_allOrderStatistics = New MarketOrderStatistics(xmlHelper.ParseToValue(Of XElement)("all", XmlEntities.Element, Nothing)) With
			                      {
				                      ._TypeId = _typeId,
				                      ._MarketOrderStatisticsType = MarketOrderStatisticsTypes.All
			                      }
		End Sub

		''' <summary>
		''' Needs the buy and sell objects that Parse creates. With "n2" in an en-US culture, sell
		''' Min 4.5 and buy Max 1234.25 give "Id: 34 -- sellMin: 4.50 -- buyMax: 1,234.25".
		''' </summary>
		Public Overrides Function ToString() As String
			Return $"Id: {_typeId.ToString()} -- sellMin: {_sellOrderStatistics.Min.ToString("n2", _currentCulture)} -- buyMax: {_buyOrderStatistics.Max.ToString("n2", _currentCulture)}"
		End Function

	End Class
End Namespace
