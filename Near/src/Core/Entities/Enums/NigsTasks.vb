Namespace Core.Entities.Enums

    ''' <summary>
    ''' The tasks of the N.I.S. task queue.
    ''' </summary>
    Public Enum NigsTasks
        ''' <summary>
        ''' With no explicit values, members number from 0 in declaration order, from ValidateName
        ''' at 0 to CleanStats at 18. Inserting or reordering a member shifts the number of every
        ''' member after it.
        ''' </summary>
        ValidateName
        ValidateNameClipboard
        RetrieveGeneralInfo
        RetrieveGeneralInfoSwitchCharacter
        SearchCharacter
        AddKnownName
        QueryLastActivity
        StoreCharacter
        UpdateCharacter
        UpdateLastKnownLocation
        UpdateLastKnownShip
        UpdateLocationsInCurrentSession
        UpdateShipsInCurrentSession
        RetrieveStats
        QueryEsiKills
        QueryEsiJumps
        StoreStatsKills
        StoreStatsJumps
        CleanStats
    End Enum

End Namespace
