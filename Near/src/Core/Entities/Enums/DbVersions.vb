Namespace Core.Entities.Enums

    ''' <summary>
    ''' The SQL Server LocalDB versions found on the machine.
    ''' </summary>
    Public Enum DbVersions
        None
        Eleven
        Twelve
        ElevenAndTwelve
    End Enum

End Namespace
