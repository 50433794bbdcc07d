Namespace zKillBoard.Enums
    ''' <summary>
    ''' Defines the different order-types.
    ''' </summary>
    Public Enum ZkbOrderModifiers
        ''' <summary>
        ''' Default equals Descending at 2. CreateUri compares only against Default, so only
        ''' Ascending changes the address.
        ''' </summary>
        [Default] = &H2
        Ascending = &H1
        Descending = &H2
    End Enum
End Namespace
