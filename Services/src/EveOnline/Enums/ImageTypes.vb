Namespace EveOnline.Enums
    ''' <summary>
    ''' Defines the different image-types.
    ''' </summary>
    <Flags()>
    Public Enum ImageTypes
        ''' <summary>
        ''' Each value is a separate power of two, so kinds combine; CorporationLogo Or AllianceLogo
        ''' is 6.
        ''' </summary>
        CharacterPortrait = 1
        CorporationLogo = 2
        AllianceLogo = 4
        TypeIcon = 8
        Render = 16
    End Enum
End Namespace
