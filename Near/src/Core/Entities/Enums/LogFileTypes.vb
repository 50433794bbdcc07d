Namespace Core.Entities.Enums

    ''' <summary>
    ''' The kinds of game log files a listener reads.
    ''' </summary>
    Public Enum LogFileTypes
        Any
        Channel
        Intel
        Local
        GameLog
    End Enum

End Namespace
