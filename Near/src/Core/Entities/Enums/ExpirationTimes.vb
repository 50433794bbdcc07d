Namespace Core.Entities.Enums

    ''' <summary>
    ''' The kinds of intel that expire after a set time.
    ''' </summary>
    Public Enum ExpirationTimes
        None
        Hostile
        RecentActivity
        SystemClear
        SystemStatus
    End Enum

End Namespace
