Namespace Core.Enums
    ''' <summary>
    ''' The kinds of blueprint told apart by DataCoreBrowser.DetermineBlueprintType.
    ''' </summary>
    Public Enum BlueprintTypes
        Unknown
        Unused
        Unpublished
        AncientRelic
        T1
        T2
        T3
        StoryLine
        Faction
    End Enum
End Namespace
