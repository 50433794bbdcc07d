Namespace Core.Entities.ApiEntities.Enums

    ''' <summary>
    ''' The kinds of API keys.
    ''' </summary>
    Public Enum ApiKeyTypes
        Character
        Corporation
    End Enum

End Namespace
