Namespace EveOnline.Enums
    ''' <summary>
    ''' Defines the size of a Alliance-Logo.
    ''' </summary>
    Public Enum AllianceLogoSizes
        ''' <summary>
        ''' Each value is the logo's edge length in pixels, so S64 is 64.
        ''' </summary>
        S30 = 30
        S32 = 32
        S64 = 64
        S128 = 128
    End Enum
End Namespace
