Namespace EveOnline.Enums
    ''' <summary>
    ''' Defines all possible rendersizes.
    ''' </summary>
    Public Enum RenderSizes
        ''' <summary>
        ''' Each value is the render's edge length in pixels, from 32 up to 512.
        ''' </summary>
        S32 = 32
        S64 = 64
        S128 = 128
        S256 = 256
        S512 = 512
    End Enum
End Namespace
