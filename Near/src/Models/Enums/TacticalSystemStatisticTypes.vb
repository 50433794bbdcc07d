Namespace Models.Enums

    ''' <summary>
    ''' The statistic a system of the tactical map shows.
    ''' </summary>
    Public Enum TacticalSystemStatisticTypes
        None
        Jumps
        Jumps24
        ShipAndPodKills
        ShipAndPodKills24
        NpcKills
        NpcKills24
        NpcKillsDelta
        Sovereignty
    End Enum

End Namespace
