Namespace EveOnline.DataEntities.Character.Enums
    ''' <summary>
    ''' Defines all possible market-order states.
    ''' </summary>
    Public Enum MarketOrderStates
        ''' <summary>
        ''' Numbered implicitly from 0 for Open to 5 for CharacterDeleted, so new states belong at
        ''' the end.
        ''' </summary>
        Open
        Closed
        ExpiredOrFulfilled
        Cancelled
        Pending
        CharacterDeleted
    End Enum
End Namespace
