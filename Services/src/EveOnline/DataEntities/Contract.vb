Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums


Namespace EveOnline.DataEntities
    ''' <summary>
    ''' Contract class.
    ''' Holds Informations about a Contract.
    ''' </summary>
    <Serializable()>
    Public Class Contract : Inherits DataEntity

#Region "Members"

        Private _contractId As Int64

        Private _issuerId As Int64

        Private _issuerCorpId As Int64

        Private _assigneeId As Int64

        Private _acceptorId As Int64

        ''' <summary>
        ''' Station ids are Int64 here, wider than the Int32 StationId of MarketOrder.
        ''' </summary>
        Private _startStationId As Int64

        Private _endStationId As Int64

        ''' <summary>
        ''' Type, status and availability come from text names through Enum.Parse, not numeric codes
        ''' as in MarketOrder.
        ''' </summary>
        Private _type As Enums.ContractTypes

        Private _status As Enums.ContractStatus

        Private _title As String

        Private _forCorp As Boolean

        Private _availability As Enums.ContractAvailabilities

        ''' <summary>
        ''' Contract dates are kept as read, with no local-time offset like the one applied to
        ''' MarketOrder.Issued.
        ''' </summary>
        Private _dateIssued As DateTime

        Private _dateExpired As DateTime

        Private _dateAccepted As DateTime

        ''' <summary>
        ''' DateExpired is read from the feed, not computed from this count.
        ''' </summary>
        Private _numDays As Int32

        Private _dateCompleted As DateTime

        ''' <summary>
        ''' Money amounts are Decimal so base-ten values such as 0.1 are held exactly; volume below
        ''' is a Double.
        ''' </summary>
        Private _price As Decimal

        Private _reward As Decimal

        Private _collateral As Decimal

        Private _buyout As Decimal

        Private _volume As Double

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the contract's ID
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property ContractId As Int64
            Get
                Return _contractId
            End Get
        End Property

        ''' <summary>
        ''' Gets the contract's issuer's (owner's) ID
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property IssuerId As Int64
            Get
                Return _issuerId
            End Get
        End Property

        ''' <summary>
        ''' Gets the contract's issuerCorpID (the contract Owner's Corporation's ID).
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property IssuerCorpId As Int64
            Get
                Return _issuerCorpId
            End Get
        End Property

        ''' <summary>
        ''' Gets the ID of the Char/Corp the contract is assigned to.
        ''' </summary>
        ''' <value> </value>
        Public ReadOnly Property AssigneeId As Int64
            Get
                Return _assigneeId
            End Get
        End Property

        ''' <summary>
        ''' Gets the contract's acceptor's (acceptor's) ID.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property AcceptorId As Int64
            Get
                Return _acceptorId
            End Get
        End Property

        ''' <summary>
        ''' Gets the ID of a StartStation.
        ''' This Information will come with the ContractItem informations.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property StartStationId As Int64
            Get
                Return _startStationId
            End Get
        End Property
        ''' <summary>
        ''' the ID of an end station.
        ''' This Information will come with the ContractItem informations.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property EndStationId As Int64
            Get
                Return _endStationId
            End Get
        End Property

        ''' <summary>
        ''' Gets the Type of the Contract.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Type As Enums.ContractTypes
            Get
                Return _type
            End Get
        End Property

        ''' <summary>
        ''' Gets the Status of the Contract.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Status As Enums.ContractStatus
            Get
                Return _status
            End Get
        End Property

        ''' <summary>
        ''' Gets the contract's title
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Title As String
            Get
                Return _title
            End Get
        End Property

        ''' <summary>
        ''' Gets the Information if the contract is for Corp or not.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property ForCorp As Boolean
            Get
                Return _forCorp
            End Get
        End Property

        ''' <summary>
        ''' Gets the contract's availability.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Availability As Enums.ContractAvailabilities
            Get
                Return _availability
            End Get
        End Property

        ''' <summary>
        ''' Gets the date the contract was issued.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property DateIssued As DateTime
            Get
                Return _dateIssued
            End Get
        End Property

        ''' <summary>
        ''' Gets the date the contract expired.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property DateExpired As DateTime
            Get
                Return _dateExpired
            End Get
        End Property

        ''' <summary>
        ''' Gets the date the contract was assigned to the Char/Corp.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property DateAccepted As DateTime
            Get
                Return _dateAccepted
            End Get
        End Property

        ''' <summary>
        ''' Gets the amount of days the contract should last.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property NumDays As Integer
            Get
                Return _numDays
            End Get
        End Property

        ''' <summary>
        ''' Gets the date the contract was completed.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property DateCompleted As DateTime
            Get
                Return _dateCompleted
            End Get
        End Property


        ''' <summary>
        ''' Gets the price of a contract.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Price As Decimal
            Get
                Return _price
            End Get
        End Property

        ''' <summary>
        ''' Gets the amount of reward for the contract.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Reward As Decimal
            Get
                Return _reward
            End Get
        End Property

        ''' <summary>
        ''' Gets the contract's collateral.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Collateral As Decimal
            Get
                Return _collateral
            End Get
        End Property

        ''' <summary>
        ''' Gets the contract's buyout.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Buyout As Decimal
            Get
                Return _buyout
            End Get
        End Property

        ''' <summary>
        ''' Gets the contract's volume.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Volume As Double
            Get
                Return _volume
            End Get
        End Property

#End Region

#Region "Constructor"
        Public Sub New()
            MyBase.New(DataEntityTypes.Contract)
        End Sub

        ''' <summary>
        ''' Parses at construction; the base constructor sets the Contract entity type first, and
        ''' CharacterContract keeps that same type.
        ''' </summary>
        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.Contract)
            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Methods"

        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            ' Each value is an attribute on the contract's row element; ids are read as Int64
            ' throughout.
            _contractId = xmlHelper.ParseToValue(Of Int64)("contractID", XmlEntities.Attribute)
            _issuerId = xmlHelper.ParseToValue(Of Int64)("issuerID", XmlEntities.Attribute)
            _issuerCorpId = xmlHelper.ParseToValue(Of Int64)("issuerCorpID", XmlEntities.Attribute)
            _assigneeId = xmlHelper.ParseToValue(Of Int64)("assigneeID", XmlEntities.Attribute)
            _acceptorId = xmlHelper.ParseToValue(Of Int64)("acceptorID", XmlEntities.Attribute)
            _startStationId = xmlHelper.ParseToValue(Of Int64)("startStationID", XmlEntities.Attribute)
            _endStationId = xmlHelper.ParseToValue(Of Int64)("endStationID", XmlEntities.Attribute)
            ' Enum.Parse is case-sensitive and needs a member name or a number; an unknown name
            ' throws ArgumentException and a Nothing value throws ArgumentNullException, aborting
            ' the whole parse.
            _type = CType(System.Enum.Parse(GetType(Enums.ContractTypes), xmlHelper.ParseToValue(Of String)("type", XmlEntities.Attribute)), Enums.ContractTypes)
            ' Same rule as type: the status text must name a ContractStatus member exactly.
            _status = CType(System.Enum.Parse(GetType(Enums.ContractStatus), xmlHelper.ParseToValue(Of String)("status", XmlEntities.Attribute)), Enums.ContractStatus)
            _title = xmlHelper.ParseToValue(Of String)("title", XmlEntities.Attribute)
            _forCorp = xmlHelper.ParseToValue(Of Boolean)("forCorp", XmlEntities.Attribute)
            ' Same rule again for availability; one bad value fails the whole contract.
            _availability = CType(System.Enum.Parse(GetType(Enums.ContractAvailabilities), xmlHelper.ParseToValue(Of String)("availability", XmlEntities.Attribute)), Enums.ContractAvailabilities)
            ' Read as server time; unlike MarketOrders, no offset moves these dates to the local
            ' clock.
            _dateIssued = xmlHelper.ParseToValue(Of DateTime)("dateIssued", XmlEntities.Attribute)
            _dateExpired = xmlHelper.ParseToValue(Of DateTime)("dateExpired", XmlEntities.Attribute)
            ' dateAccepted and dateCompleted are parsed the same way as the issue date; whatever
            ' the feed holds for a contract not yet accepted or completed is stored unchanged.
            _dateAccepted = xmlHelper.ParseToValue(Of DateTime)("dateAccepted", XmlEntities.Attribute)
            _numDays = xmlHelper.ParseToValue(Of Integer)("numDays", XmlEntities.Attribute)
            _dateCompleted = xmlHelper.ParseToValue(Of DateTime)("dateCompleted", XmlEntities.Attribute)
            _price = xmlHelper.ParseToValue(Of Decimal)("price", XmlEntities.Attribute)
            _reward = xmlHelper.ParseToValue(Of Decimal)("reward", XmlEntities.Attribute)
            _collateral = xmlHelper.ParseToValue(Of Decimal)("collateral", XmlEntities.Attribute)
            _buyout = xmlHelper.ParseToValue(Of Decimal)("buyout", XmlEntities.Attribute)
            ' Volume is read as Double, so it may carry binary rounding, unlike the Decimal
            ' amounts above.
            _volume = xmlHelper.ParseToValue(Of Double)("volume", XmlEntities.Attribute)

        End Sub

        Public Overrides Function ToString() As String
            ' The type shows as its enum member name, after the contract id.
            Return $"{_contractId}: {_type}"
        End Function
#End Region

    End Class
End Namespace
