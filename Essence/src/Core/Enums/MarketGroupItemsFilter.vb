Namespace Core.Enums
    ''' <summary>
    ''' Which products of a market group tree a query keeps, by whether their name holds "Blueprint".
    ''' </summary>
    Public Enum MarketGroupItemsFilter
        ''' <summary>
        ''' Keeps every product.
        ''' </summary>
        None
        ''' <summary>
        ''' Keeps the blueprints only.
        ''' </summary>
        Blueprints
        ''' <summary>
        ''' Keeps everything but the blueprints.
        ''' </summary>
        Items
    End Enum
End Namespace
