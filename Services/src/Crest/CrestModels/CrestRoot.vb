' Models the CREST root document: a directory of hyperlinks to other resources, plus a few nested
' status objects and server strings, each bound by its DataMember key. Callers read a link's Uri
' to reach the resource it names, and nested objects such as Motd, Industry and Clients hold
' further links. The constructor tags the entity as Root, and ToString summarises service status
' and user counts for Eve and Dust.
Imports System.Runtime.Serialization
Imports Services.Crest.Enums

Namespace Crest.CrestModels
    <DataContract()>
    <Serializable()>
    Public Class CrestRoot
        Inherits CrestEntity

        ''' <summary>
        ''' A nested object rather than a link: the dust, eve and server message-of-the-day hrefs
        ''' sit one level down in CrestMotds, so Motd.Eve.Uri reaches the Eve message.
        ''' </summary>
        Private _motd As CrestMotds
        <DataMember(Name:="motd")>
        Public Property Motd() As CrestMotds
            Get
                Return _motd
            End Get
            Friend Set(ByVal value As CrestMotds)
                _motd = value
            End Set
        End Property

        ''' <summary>
        ''' Bound to the "crestEndpoint" key; the DataMember name, not the property name, decides
        ''' which JSON key fills it.
        ''' </summary>
        Private _crestEndPoint As CrestHyperLink
        <DataMember(Name:="crestEndpoint")>
        Public Property CrestEndPoint() As CrestHyperLink
            Get
                Return _crestEndPoint
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _crestEndPoint = value
            End Set
        End Property

        ''' <summary>
        ''' Each link property stays Nothing when the payload omits its key, so test for Nothing
        ''' before reading its Uri; a href that is present but malformed makes Uri throw instead.
        ''' </summary>
        Private _corporationRoles As CrestHyperLink
        <DataMember(Name:="corporationRoles")>
        Public Property CorporationRoles() As CrestHyperLink
            Get
                Return _corporationRoles
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _corporationRoles = value
            End Set
        End Property

        ''' <summary>
        ''' ItemGroups, ItemTypes and ItemCategories are independent hrefs; this class keeps no
        ''' relation between them and fetches nothing itself.
        ''' </summary>
        Private _itemGroups As CrestHyperLink
        <DataMember(Name:="itemGroups")>
        Public Property ItemGroups() As CrestHyperLink
            Get
                Return _itemGroups
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _itemGroups = value
            End Set
        End Property

        Private _channels As CrestHyperLink
        <DataMember(Name:="channels")>
        Public Property Channels() As CrestHyperLink
            Get
                Return _channels
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _channels = value
            End Set
        End Property

        ''' <summary>
        ''' Corporations and Alliances use keys spelled like their properties, but the DataMember
        ''' names would keep them bound even if a property were renamed.
        ''' </summary>
        Private _corporations As CrestHyperLink
        <DataMember(Name:="corporations")>
        Public Property Corporations() As CrestHyperLink
            Get
                Return _corporations
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _corporations = value
            End Set
        End Property

        Private _alliances As CrestHyperLink
        <DataMember(Name:="alliances")>
        Public Property Alliances() As CrestHyperLink
            Get
                Return _alliances
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _alliances = value
            End Set
        End Property

        Private _itemTypes As CrestHyperLink
        <DataMember(Name:="itemTypes")>
        Public Property ItemTypes() As CrestHyperLink
            Get
                Return _itemTypes
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _itemTypes = value
            End Set
        End Property

        ''' <summary>
        ''' Decode is just another href held as text; no decoding happens in this class.
        ''' </summary>
        Private _decode As CrestHyperLink
        <DataMember(Name:="decode")>
        Public Property Decode() As CrestHyperLink
            Get
                Return _decode
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _decode = value
            End Set
        End Property

        Private _battleTheatres As CrestHyperLink
        <DataMember(Name:="battleTheatres")>
        Public Property BattleTheatres() As CrestHyperLink
            Get
                Return _battleTheatres
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _battleTheatres = value
            End Set
        End Property

        Private _marketPrices As CrestHyperLink
        <DataMember(Name:="marketPrices")>
        Public Property MarketPrices() As CrestHyperLink
            Get
                Return _marketPrices
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _marketPrices = value
            End Set
        End Property

        Private _itemCategories As CrestHyperLink
        <DataMember(Name:="itemCategories")>
        Public Property ItemCategories() As CrestHyperLink
            Get
                Return _itemCategories
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _itemCategories = value
            End Set
        End Property

        ''' <summary>
        ''' Reading Regions.Uri builds a new Uri object on every call, so keep the result if it is
        ''' read in a loop.
        ''' </summary>
        Private _regions As CrestHyperLink
        <DataMember(Name:="regions")>
        Public Property Regions() As CrestHyperLink
            Get
                Return _regions
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _regions = value
            End Set
        End Property

        ''' <summary>
        ''' Filled from the all-lower-case "bloodlines" key, although the property is spelled
        ''' BloodLines.
        ''' </summary>
        Private _bloodLines As CrestHyperLink
        <DataMember(Name:="bloodlines")>
        Public Property BloodLines() As CrestHyperLink
            Get
                Return _bloodLines
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _bloodLines = value
            End Set
        End Property

        ''' <summary>
        ''' MarketGroups, MarketTypes and MarketPrices are three separate links; following one does
        ''' not resolve the others.
        ''' </summary>
        Private _marketGroups As CrestHyperLink
        <DataMember(Name:="marketGroups")>
        Public Property MarketGroups() As CrestHyperLink
            Get
                Return _marketGroups
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _marketGroups = value
            End Set
        End Property

        Private _tournaments As CrestHyperLink
        <DataMember(Name:="tournaments")>
        Public Property Tournaments() As CrestHyperLink
            Get
                Return _tournaments
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _tournaments = value
            End Set
        End Property

        ''' <summary>
        ''' Map, Tournaments, Wars and Incursions are plain hrefs as well; no nested object here
        ''' models what they point to.
        ''' </summary>
        Private _map As CrestHyperLink
        <DataMember(Name:="map")>
        Public Property Map() As CrestHyperLink
            Get
                Return _map
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _map = value
            End Set
        End Property

        Private _virtualGoodStore As CrestHyperLink
        <DataMember(Name:="virtualGoodStore")>
        Public Property VirtualGoodStore() As CrestHyperLink
            Get
                Return _virtualGoodStore
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _virtualGoodStore = value
            End Set
        End Property

        ''' <summary>
        ''' A plain string kept as received; unlike the link properties, it has no Uri.
        ''' </summary>
        Private _serverVersion As String
        <DataMember(Name:="serverVersion")>
        Public Property ServerVersion() As String
            Get
                Return _serverVersion
            End Get
            Friend Set(ByVal value As String)
                _serverVersion = value
            End Set
        End Property

        Private _wars As CrestHyperLink
        <DataMember(Name:="wars")>
        Public Property Wars() As CrestHyperLink
            Get
                Return _wars
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _wars = value
            End Set
        End Property

        Private _incursions As CrestHyperLink
        <DataMember(Name:="incursions")>
        Public Property Incursions() As CrestHyperLink
            Get
                Return _incursions
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _incursions = value
            End Set
        End Property

        Private _races As CrestHyperLink
        <DataMember(Name:="races")>
        Public Property Races() As CrestHyperLink
            Get
                Return _races
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _races = value
            End Set
        End Property

        ''' <summary>
        ''' Filled from "authEndpoint"; like CrestEndPoint, it is a raw href until its Uri is read.
        ''' </summary>
        Private _authEndPoint As CrestHyperLink
        <DataMember(Name:="authEndpoint")>
        Public Property AuthEndPoint() As CrestHyperLink
            Get
                Return _authEndPoint
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _authEndPoint = value
            End Set
        End Property

        ''' <summary>
        ''' Holds one enum value per service rather than links; ToString reads its Eve and Dust
        ''' members directly, so it must be set before ToString is called.
        ''' </summary>
        Private _serviceStatus As CrestServiceStatus
        <DataMember(Name:="serviceStatus")>
        Public Property ServiceStatus() As CrestServiceStatus
            Get
                Return _serviceStatus
            End Get
            Friend Set(ByVal value As CrestServiceStatus)
                _serviceStatus = value
            End Set
        End Property

        ''' <summary>
        ''' ToString also reads Eve and Dust from this object, so it too must be set for the summary
        ''' to work.
        ''' </summary>
        Private _userCounts As CrestUserCounts
        <DataMember(Name:="userCounts")>
        Public Property UserCounts() As CrestUserCounts
            Get
                Return _userCounts
            End Get
            Friend Set(ByVal value As CrestUserCounts)
                _userCounts = value
            End Set
        End Property

        ''' <summary>
        ''' A nested object with its own facilities and systems links rather than a single href.
        ''' </summary>
        Private _industry As CrestIndustry
        <DataMember(Name:="industry")>
        Public Property Industry() As CrestIndustry
            Get
                Return _industry
            End Get
            Friend Set(ByVal value As CrestIndustry)
                _industry = value
            End Set
        End Property

        ''' <summary>
        ''' A nested object holding one link per game client, under the dust and eve keys.
        ''' </summary>
        Private _clients As CrestClients
        <DataMember(Name:="clients")>
        Public Property Clients() As CrestClients
            Get
                Return _clients
            End Get
            Friend Set(ByVal value As CrestClients)
                _clients = value
            End Set
        End Property

        ''' <summary>
        ''' Time is an href to a resource, not a timestamp; the root stores no time value of its
        ''' own.
        ''' </summary>
        Private _time As CrestHyperLink
        <DataMember(Name:="time")>
        Public Property Time() As CrestHyperLink
            Get
                Return _time
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _time = value
            End Set
        End Property

        ''' <summary>
        ''' To add a root key, follow this pattern: a backing field, a property carrying the exact
        ''' DataMember key, and a Friend setter.
        ''' </summary>
        Private _marketTypes As CrestHyperLink
        <DataMember(Name:="marketTypes")>
        Public Property MarketTypes() As CrestHyperLink
            Get
                Return _marketTypes
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _marketTypes = value
            End Set
        End Property

        ''' <summary>
        ''' Like ServerVersion, a plain string taken as-is from the payload.
        ''' </summary>
        Private _serverName As String
        <DataMember(Name:="serverName")>
        Public Property ServerName() As String
            Get
                Return _serverName
            End Get
            Friend Set(ByVal value As String)
                _serverName = value
            End Set
        End Property


        ''' <summary>
        ''' The parameterless constructor meets the New constraint of CrestResponse(Of T) and fixes
        ''' the kind to Root; every link starts as Nothing until deserialization fills it.
        ''' </summary>
        Public Sub New()
            MyBase.New(CrestEntityTypes.Root)
        End Sub

        ''' <summary>
        ''' The order is Eve status, Eve user count, Dust status, Dust user count; status values
        ''' print as enum member names, and the count values print through their own ToString.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("Eve: {0} - {1} -- Dust: {2} -{3}", _serviceStatus.Eve.ToString, _userCounts.Eve, _serviceStatus.Dust.ToString, _userCounts.Dust)
        End Function
    End Class
End Namespace
