Namespace Tables.Enums
    ''' <summary>
    ''' The security class of a solar system. Higher values are safer, so a descending sort lists
    ''' high-sec first.
    ''' </summary>
    Public Enum SecurityStatuses
        Wormhole = 0
        NullSec = 1
        LowSec = 2
        HighSec = 3
    End Enum
End Namespace
