Namespace Core.Entities.Enums

    ''' <summary>
    ''' What a parsed intel message reports.
    ''' </summary>
    <Flags>
    Public Enum IntelClassifications
        ''' <summary>
        ''' Default is 0, the value with no bit set. Every other member is a single power of two, so
        ''' members combine; HostileFull Or KillMail gives 65.
        ''' </summary>
        [Default] = 0
        HostileFull = 1
        HostileHelpRequest = 2
        HostileCountUpdate = 4
        HostileShipUpdate = 8
        HostileSystemCountUpdate = 16
        HostileSystemShipUpdate = 32
        KillMail = 64
        SystemClear = 128
        SystemStatus = 256
    End Enum

End Namespace
