Namespace EveOnline.DataEntities.Eve.Enums
    ''' <summary>
    ''' Indicates the type of owner entity.
    ''' </summary>
    Public Enum OwnerGroups

        ''' <summary>
        ''' An invalid owner forcing a developer to specify a vaild one.
        ''' </summary>
        Invalid = 0

        ''' <summary>
        ''' The owner is a character.
        ''' </summary>
        Character = 1

        ''' <summary>
        ''' The owner is a corporation.
        ''' </summary>
        Corporation = 2

        ''' <summary>
        ''' The owner is an alliance.
        ''' </summary>
        Alliance = 32

        ''' <summary>
        ''' The owner enitiy could not be loaded.
        ''' </summary>
        Unknown = 64
    End Enum
End Namespace
