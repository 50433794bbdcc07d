Namespace Crest.Enums
    ''' <summary>
    ''' Defines if the EVE-Online game is online/vip or offline.
    ''' </summary>
    Public Enum ServiceStatusTypes
        ''' <summary>
        ''' Numbering starts at 1, so Vip is 2, Offline is 3, and 0 names no status.
        ''' </summary>
        Online = 1
        Vip
        Offline
    End Enum
End Namespace
