Namespace Core.Entities.Enums

    ''' <summary>
    ''' The system sounds an alert can play.
    ''' </summary>
    Public Enum SystemPings
        Asterisk
        Beep
        Exclamation
        Hand
        Question
    End Enum

End Namespace
