Namespace Core.Entities.Enums

    ''' <summary>
    ''' What the radar shows for each system.
    ''' </summary>
    Public Enum RadarRenderModes
        Unknown
        None
        Status
        FleetSize
        ShipType
    End Enum

End Namespace
