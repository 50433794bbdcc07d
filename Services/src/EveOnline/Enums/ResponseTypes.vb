Namespace EveOnline.Enums
    ''' <summary>
    ''' Defines the type of responseresult.
    ''' </summary>
    <Flags()>
    Public Enum ResponseTypes
        ''' <summary>
        ''' Each value is a separate power of two. ZkbResponse passes ZKillBoard, which is 4, to its
        ''' base.
        ''' </summary>
        EveApi = 1
        EveCentralMarketStat = 2
        ZKillBoard = 4
        Crest = 8
    End Enum
End Namespace
