Namespace Core.Entities.Enums

    ''' <summary>
    ''' The layout of the radar.
    ''' </summary>
    Public Enum RadarRepresentations
        LadderSimple
    End Enum

End Namespace
