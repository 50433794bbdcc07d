Imports Services.EveOnline.DataEntities.Character.Enums
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities.Character.CharacterSubClasses
    ''' <summary>
    ''' MarketOrder class.
    ''' Contains a Character's MarketOrder ( <b>char/MarketOrders.xml.aspx</b> ).
    ''' </summary>
    <Serializable()>
    Public Class MarketOrder : Inherits DataEntity

#Region "Members"

        Private _orderId As Int64

        Private _charId As Int32

        Private _stationId As Int32

        Private _volEntered As Int32

        Private _volRemaining As Int32

        Private _minVolume As Int32

        Private _orderState As MarketOrderStates

        Private _range As Int32

        Private _typeId As Int32

        Private _accountKey As Int32

        Private _duration As TimeSpan

        Private _escrow As Decimal

        Private _price As Decimal

        Private _bid As OrderTypes

        Private _issued As DateTime

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the ID of the MarketOrder.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property OrderId As Int64
            Get
                Return _orderId
            End Get
        End Property
        ''' <summary>
        ''' Gets the ID of the Char whose order it is.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property CharId As Int32
            Get
                Return _charId
            End Get
        End Property
        ''' <summary>
        ''' Gets the ID of the Station where the order is placed on.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property StationId As Int32
            Get
                Return _stationId
            End Get
        End Property
        ''' <summary>
        ''' Gets the amount of Items the is initially volumne of the order.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property VolEntered As Int32
            Get
                Return _volEntered
            End Get
        End Property
        ''' <summary>
        ''' Gets the amount of Items still available.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property VolRemaining As Int32
            Get
                Return _volRemaining
            End Get
        End Property
        ''' <summary>
        ''' gets the min Volume constraint of the order.
        ''' For example: If the min volume is (only) 2 you can't buy less than 2 items.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property MinVolume As Int32
            Get
                Return _minVolume
            End Get
        End Property
        ''' <summary>
        ''' Gets the state of the order.
        ''' <seealso cref="MarketOrderStates"/>
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property OrderState As MarketOrderStates
            Get
                Return _orderState
            End Get
        End Property
        ''' <summary>
        ''' Gets the range the Order is active.
        ''' For example 1 (100% Station), 2 (5 Jumps), ...
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Range As Int32
            Get
                Return _range
            End Get
        End Property
        ''' <summary>
        ''' Gets the type of the ordered Item.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property TypeId As Int32
            Get
                Return _typeId
            End Get
        End Property
        ''' <summary>
        ''' Gets the account the order is placed on.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property AccountKey As Int32
            Get
                Return _accountKey
            End Get
        End Property
        ''' <summary>
        ''' Gets the Duration the order is valid for.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Duration As TimeSpan
            Get
                Return _duration
            End Get
        End Property
        ''' <summary>
        ''' Gets the total price of the remaining order volume
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Escrow As Decimal
            Get
                Return _escrow
            End Get
        End Property
        ''' <summary>
        ''' Gets the price of a single item of the order.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Price As Decimal
            Get
                Return _price
            End Get
        End Property
        ''' <summary>
        ''' Gets the type of the order (buy oder sell).
        ''' <seealso cref="OrderTypes"/>
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Bid As OrderTypes
            Get
                Return _bid
            End Get
        End Property
        ''' <summary>
        ''' Gets the date the order was issued.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Issued As String
            Get
                ' CStr formats the date with the current culture, so the text differs between
                ' machines; Expires gives a DateTime value.
                Return CStr(_issued)
            End Get
        End Property
        ''' <summary>
        ''' Gets the date the order will expire.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Expires As DateTime
            Get
                ' A DateTime compared with Nothing is compared with DateTime.MinValue, and a
                ' TimeSpan with TimeSpan.Zero, so an unset issue date or a zero duration skips the
                ' sum.
                If _issued <> Nothing Then
                    If _duration <> Nothing Then
                        ' When parsed with an offset, _issued is already local, so the expiry is
                        ' local too; e.g. issued 13:30 with a 90-day duration expires 90 days
                        ' later at 13:30.
                        Return _issued + _duration
                    End If
                End If

                ' Nothing here is DateTime.MinValue; callers get that date, not a null.
                Return Nothing
            End Get
        End Property

#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New(DataEntityTypes.MarketOrder)
        End Sub

        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.MarketOrder)
            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Methods"

#Region "-Parse"

        ''' <summary>
        ''' The base Parse sets _issued, so the offset must be added after it; swapping the two
        ''' lines would lose the shift. E.g. an offset of +2:00 turns an issued time of 11:30 into
        ''' 13:30.
        ''' </summary>
        Friend Overrides Sub Parse(xElem As XElement, timeOffset As TimeSpan)

            Me.Parse(xElem)
            Me._issued += timeOffset

        End Sub

        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            _orderId = xmlHelper.ParseToValue(Of Int64)("orderID", XmlEntities.Attribute)
            _charId = xmlHelper.ParseToValue(Of Int32)("charID", XmlEntities.Attribute)
            _stationId = xmlHelper.ParseToValue(Of Int32)("stationID", XmlEntities.Attribute)
            _volEntered = xmlHelper.ParseToValue(Of Int32)("volEntered", XmlEntities.Attribute)
            _volRemaining = xmlHelper.ParseToValue(Of Int32)("volRemaining", XmlEntities.Attribute)
            _minVolume = xmlHelper.ParseToValue(Of Int32)("minVolume", XmlEntities.Attribute)
            ' The integer is cast straight to the enum; codes with no matching member are kept as
            ' unnamed values, not rejected.
            _orderState = CType(xmlHelper.ParseToValue(Of Int32)("orderState", XmlEntities.Attribute), MarketOrderStates)
            _typeId = xmlHelper.ParseToValue(Of Int32)("typeID", XmlEntities.Attribute)
            _range = xmlHelper.ParseToValue(Of Int32)("range", XmlEntities.Attribute)
            _accountKey = xmlHelper.ParseToValue(Of Int32)("accountKey", XmlEntities.Attribute)
            _duration = xmlHelper.ParseToValue(Of TimeSpan)("duration", XmlEntities.Attribute)
            _escrow = xmlHelper.ParseToValue(Of Decimal)("escrow", XmlEntities.Attribute)
            _price = xmlHelper.ParseToValue(Of Decimal)("price", XmlEntities.Attribute)
            ' Same cast as orderState: any integer becomes an OrderTypes value without a check.
            _bid = CType(xmlHelper.ParseToValue(Of Int32)("bid", XmlEntities.Attribute), OrderTypes)
            ' Raw server time; only the Parse overload taking timeOffset moves it to the local
            ' clock.
            _issued = xmlHelper.ParseToValue(Of DateTime)("issued", XmlEntities.Attribute)

        End Sub

#End Region

        Public Overrides Function ToString() As String
            ' Expires is formatted in the current thread culture; an order without issue date or
            ' duration shows DateTime.MinValue.
            Return $"{_bid.ToString}: {_volRemaining.ToString} x {_typeId.ToString} -- expires: {Expires.ToString(Threading.Thread.CurrentThread.CurrentCulture)}"
        End Function
#End Region

    End Class
End Namespace
