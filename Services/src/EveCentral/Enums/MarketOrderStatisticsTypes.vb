Namespace EveCentral.Enums
    ''' <summary>
    ''' All possible entries for a request to get marketstat-data.
    ''' </summary>
    <Flags()>
    Public Enum MarketOrderStatisticsTypes
        ''' <summary>
        ''' Each value is a separate power of two, so entries combine; Buy Or Sell is 3.
        ''' </summary>
        Buy = 1
        Sell = 2
        All = 4
        AllTypes = 8
    End Enum
End Namespace
