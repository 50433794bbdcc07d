Namespace Core.Entities.ApiEntities.Enums

    ''' <summary>
    ''' The kinds of API entities.
    ''' </summary>
    Public Enum EntityTypes
        Character
        Corporation
    End Enum

End Namespace
