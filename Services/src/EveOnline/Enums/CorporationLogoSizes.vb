Namespace EveOnline.Enums
    ''' <summary>
    ''' Defines the size of a Corporation-Logo.
    ''' </summary>
    Public Enum CorporationLogoSizes
        ''' <summary>
        ''' Values are edge lengths in pixels. Unlike alliance logos, 256 is allowed here.
        ''' </summary>
        S30 = 30
        S32 = 32
        S64 = 64
        S128 = 128
        S256 = 256
    End Enum
End Namespace
