Namespace EveOnline.Enums
    ''' <summary>
    ''' Defines the size of a Type-Icon.
    ''' </summary>
    Public Enum TypeIconSizes
        ''' <summary>
        ''' Only 32 and 64 pixels are defined, and each value is the icon's edge length.
        ''' </summary>
        S32 = 32
        S64 = 64
    End Enum
End Namespace
