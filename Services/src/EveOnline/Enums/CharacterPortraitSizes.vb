Namespace EveOnline.Enums
    ''' <summary>
    ''' Defines the size of a Character-Portrait.
    ''' </summary>
    <System.Flags()>
    Public Enum CharacterPortraitSizes
        ''' <summary>
        ''' Each value is the portrait's edge length in pixels, from 30 up to 1024.
        ''' </summary>
        S30 = 30
        S32 = 32
        S64 = 64
        S128 = 128
        S200 = 200
        S256 = 256
        S512 = 512
        S1024 = 1024
    End Enum
End Namespace
