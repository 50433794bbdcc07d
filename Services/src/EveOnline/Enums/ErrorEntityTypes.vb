Namespace EveOnline.Enums
    ''' <summary>
    ''' Defines the different error-types.
    ''' </summary>
    <System.Flags()>
    Public Enum ErrorEntityTypes
        ''' <summary>
        ''' Each value is a separate power of two, so several error kinds can be combined in one
        ''' value.
        ''' </summary>
        EveApiError = 1
        SystemError = 2
        EveCentralError = 4
        ImageError = 8
        CrestError = 16
    End Enum
End Namespace
