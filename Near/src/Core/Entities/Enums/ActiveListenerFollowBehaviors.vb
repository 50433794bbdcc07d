Namespace Core.Entities.Enums

    ''' <summary>
    ''' How the tactical map follows the active listener.
    ''' </summary>
    Public Enum ActiveListenerFollowBehaviors
        DoNotFollow
        BringIntoView
        BringToCentre
    End Enum

End Namespace
