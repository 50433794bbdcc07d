Namespace Core.Entities.Enums

    ''' <summary>
    ''' Size classes of a hostile group, by the number of pilots.
    ''' </summary>
    Public Enum FleetSizes
        Unknown
        Solo
        SmallGang
        Fleet
        Armada
    End Enum

End Namespace
