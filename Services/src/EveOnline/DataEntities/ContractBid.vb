' Holds one bid on a contract, read from the attributes of a single XML row. ContractBids builds
' these from a rowset, and CharacterContractBid reuses the type unchanged. The string constructor
' passes the XML to the base class's Parse overload, and this type supplies the XmlHelper overload
' that fills the fields. The read-only properties return what Parse stored.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities
    ''' <summary>
    ''' ContractBid class.
    ''' Holds Informations about a Contractbid.
    ''' </summary>
    <Serializable()>
    Public Class ContractBid : Inherits DataEntity

#Region "Members"

        Private _bidId As Int64

        Private _contractId As Int64

        Private _bidderId As Int64

        Private _dateBid As DateTime

        ''' <summary>
        ''' Decimal keeps the bid amount free of binary rounding and matches the money fields of
        ''' Contract.
        ''' </summary>
        Private _amount As Decimal

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the ID identifies the bid.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property BidId As Int64
            Get
                Return _bidId
            End Get
        End Property

        ''' <summary>
        ''' Gets the ID of the contract.
        ''' </summary>
        ''' <value> </value>
        Public ReadOnly Property ContractId As Int64
            Get
                Return _contractId
            End Get
        End Property

        ''' <summary>
        ''' Gets the bidder's ID.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property BidderId As Int64
            Get
                Return _bidderId
            End Get
        End Property

        ''' <summary>
        ''' Gets the bidder's bid date.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property DateBid As DateTime
            Get
                Return _dateBid
            End Get
        End Property

        ''' <summary>
        ''' Gets the bidder's bid amount.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Amount As Decimal
            Get
                Return _amount
            End Get
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Leaves the IDs at zero, the date at DateTime.MinValue and the amount at zero until Parse
        ''' runs.
        ''' </summary>
        Public Sub New()
            MyBase.New(DataEntityTypes.ContractBid)
        End Sub

        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.ContractBid)
            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Methods"

#Region "Parse"
        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            ' Each field is read on its own, and none depends on another, so the order of these
            ' calls does not matter.
            _bidId = xmlHelper.ParseToValue(Of Int64)("bidID", XmlEntities.Attribute)
            _contractId = xmlHelper.ParseToValue(Of Int64)("contractID", XmlEntities.Attribute)
            _bidderId = xmlHelper.ParseToValue(Of Int64)("bidderID", XmlEntities.Attribute)
            ' The bid date is stored as parsed, with no clock offset applied, unlike the issued
            ' time of MarketOrder.
            _dateBid = xmlHelper.ParseToValue(Of DateTime)("dateBid", XmlEntities.Attribute)
            _amount = xmlHelper.ParseToValue(Of Decimal)("amount", XmlEntities.Attribute)

        End Sub
#End Region

        Public Overrides Function ToString() As String
            ' Prints bidder, then contract, then amount; for example, bidder 90 on contract 12 for
            ' 1500 prints "90 - 12: 1500".
            Return $"{_bidderId} - {_contractId}: {_amount}"
        End Function
#End Region

    End Class
End Namespace
