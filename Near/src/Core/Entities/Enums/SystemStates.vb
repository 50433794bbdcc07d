Namespace Core.Entities.Enums

    ''' <summary>
    ''' The intel states of a solar system. Several states can be set at once.
    ''' </summary>
    <Flags>
    Public Enum SystemStates
        [Default] = 1
        Hostile = 2
        RecentActivity = 4
        Clear = 8
        SystemStatus = 16
    End Enum

End Namespace
