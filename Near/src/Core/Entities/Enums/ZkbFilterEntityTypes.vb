Namespace Core.Entities.Enums

    ''' <summary>
    ''' The kinds of zKillboard filter entries. Entity stands for a ship or a structure.
    ''' </summary>
    Public Enum ZkbFilterEntityTypes
        Entity
        Ship
        ShipClass
        ShipType
        [Structure]
        Group
        MarketGroup
    End Enum

End Namespace
