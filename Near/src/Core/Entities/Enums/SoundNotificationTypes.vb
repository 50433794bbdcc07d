Namespace Core.Entities.Enums

    ''' <summary>
    ''' How an intel alert is made audible.
    ''' </summary>
    Public Enum SoundNotificationTypes
        None
        SystemPing
        CustomAudio
        Voice
        VoiceAndPing
        VoiceAndAudio
    End Enum

End Namespace
