Namespace Core.Entities.Enums

    ''' <summary>
    ''' Where the priority of a reported ship comes from.
    ''' </summary>
    Public Enum PriorityClassifications
        Unknown
        Ship
        MarketGroup
        Custom
    End Enum

End Namespace
