Namespace Crest.Enums
    ''' <summary>
    ''' This indicates the type of CREST-DataEntity.
    ''' </summary>
    Public Enum CrestEntityTypes
        ''' <summary>
        ''' Numbering starts at 1, so Collection is 2, IndustrySystems 3 and MarketHistory 4.
        ''' </summary>
        Root = 1
        Collection
        IndustrySystems
        MarketHistory
        MarketPrices
    End Enum
End Namespace
