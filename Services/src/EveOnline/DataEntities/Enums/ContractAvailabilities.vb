Namespace EveOnline.DataEntities.Enums
    ''' <summary>
    ''' Defines the types of contracts which are publicly available or only usable
    ''' by a specific client or client-group.
    ''' </summary>
    Public Enum ContractAvailabilities
        ''' <summary>
        ''' Brackets let the keywords Public and Private serve as member names; Public is 0.
        ''' </summary>
        [Public]
        [Private]
    End Enum
End Namespace
