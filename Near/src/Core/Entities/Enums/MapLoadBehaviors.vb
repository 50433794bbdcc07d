Namespace Core.Entities.Enums

    ''' <summary>
    ''' What the tactical map does after a map is loaded.
    ''' </summary>
    Public Enum MapLoadBehaviors
        ScrollToCentre
        ZoomToDefaultScale
        ZoomToFill
        ZoomToFit
    End Enum

End Namespace
