Namespace Core.Entities.Enums

    ''' <summary>
    ''' Where the tactical map goes after following intel.
    ''' </summary>
    Public Enum IntelligenceFollowReturnBehaviors
        DoNotReturn
        ReturnToActiveListener
        ReturnToPreviousPosition
    End Enum

End Namespace
