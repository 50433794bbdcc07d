Namespace Core.Entities.Enums

    ''' <summary>
    ''' The state of the log file found for a channel.
    ''' </summary>
    Public Enum ChannelLogFileInfoStates
        Invalid
        Exists
        Current
    End Enum

End Namespace
