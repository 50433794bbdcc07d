Namespace EveOnline.DataEntities.Character.Enums
    ''' <summary>
    ''' Defines if a ordered order is a buy or sell-order.
    ''' </summary>
    Public Enum OrderTypes
        ''' <summary>
        ''' Numbered implicitly, so SellOrder is 0 and BuyOrder is 1, and reordering swaps them.
        ''' </summary>
        SellOrder
        BuyOrder
    End Enum
End Namespace
