Namespace Core.Entities.Enums

    ''' <summary>
    ''' How the tactical map follows new intel.
    ''' </summary>
    Public Enum IntelligenceFollowBehaviors
        DoNotFollow
        BringIntoView
        BringToCentre
    End Enum

End Namespace
