Namespace zKillBoard.DataEntities
''' <summary>
''' Base class for ZkbAttacker and ZkbVictim.
''' </summary>
<Serializable>
Public MustInherit Class ZkbCapsuleerInfo

#Region "Fields"

    ''' <summary>
    ''' Protected so subclasses can read them directly in ToString.
    ''' </summary>
    Protected _shipTypeId As Integer
    ''' <summary>
    ''' Character and corporation IDs are Long, while alliance and faction IDs are Integer. JSON
    ''' numbers too large for Integer fail to deserialize into those.
    ''' </summary>
    Protected _characterId As Long
    Protected _characterName As String
    Protected _corporationId As Long
    Protected _corporationName As String
    Protected _allianceId As Integer
    Protected _allianceName As String
    Protected _factionId As Integer
    Protected _factionName As String

#End Region ' Fields

#Region "Properties"

    ''' <summary>
    ''' The type ID of the ship.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("ship_type_id")>
    Public Property ShipTypeId As Integer
        Get
            Return _shipTypeId
        End Get
        Set
            _shipTypeId = Value
        End Set
    End Property

    ''' <summary>
    ''' The ID of the character.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("character_id")>
    Public Property CharacterId As Long
        Get
            Return _characterId
        End Get
        Set
            _characterId = Value
        End Set
    End Property

    ''' <summary>
    ''' The name of the character.
    ''' </summary>
    Public Property CharacterName As String
        Get
            ' Properties without JsonProperty bind by property name, ignoring case, e.g.
            ' "characterName". Missing keys leave 0 or Nothing.
            Return _characterName
        End Get
        Set
            _characterName = Value
        End Set
    End Property

    ''' <summary>
    ''' The ID of the corporation.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("corporation_id")>
    Public Property CorporationId As Long
        Get
            Return _corporationId
        End Get
        Set
            _corporationId = Value
        End Set
    End Property

    ''' <summary>
    ''' The name of the corporation.
    ''' </summary>
    Public Property CorporationName As String
        Get
            Return _corporationName
        End Get
        Set
            _corporationName = Value
        End Set
    End Property

    ''' <summary>
    ''' The ID of the alliance.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("alliance_id")>
    Public Property AllianceId As Integer
        Get
            Return _allianceId
        End Get
        Set
            _allianceId = Value
        End Set
    End Property

    ''' <summary>
    ''' The name of the alliance.
    ''' </summary>
    Public Property AllianceName As String
        Get
            Return _allianceName
        End Get
        Set
            _allianceName = Value
        End Set
    End Property

    ''' <summary>
    ''' The ID of the faction.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("faction_id")>
    Public Property FactionId As Integer
        Get
            Return _factionId
        End Get
        Set
            _factionId = Value
        End Set
    End Property

    ''' <summary>
    ''' The name of the faction.
    ''' </summary>
    Public Property FactionName As String
        Get
            Return _factionName
        End Get
        Set
            _factionName = Value
        End Set
    End Property

#End Region ' Properties

End Class
End Namespace
