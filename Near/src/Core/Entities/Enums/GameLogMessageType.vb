Namespace Core.Entities.Enums

    ''' <summary>
    ''' The kind of a game log line, taken from its "(type)" tag.
    ''' </summary>
    Public Enum GameLogMessageType
        Unknown
        None
        Combat
        Notify
        Question
    End Enum

End Namespace
