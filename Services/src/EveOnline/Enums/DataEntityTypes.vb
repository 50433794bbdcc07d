' Numbers every kind of data entity the services handle. Undefined is 0, so an unset field of this
' type reads as Undefined. Members without a value count up from the one before, in runs:
' LearnedSkill 15 to JumpClone 21, ContainerLogEntry 30 to CorporationAssets 35, ServerStatus 49
' to MarketOrderStatistics 52.
Namespace EveOnline.Enums
    ''' <summary>
    ''' Enumeration including all possible EVE-Entities.
    ''' </summary>
    Public Enum DataEntityTypes
        Undefined
        AccountStatus
        ApiKeyInfo
        ApiCharacter
        ApiCharacterList
        CharacterSheet
        MarketOrder
        MarketOrders
        LearnedSkill = 15
        Title
        Role
        AttributeEnhancer
        Implant
        JumpCloneImplant
        JumpClone
        ContainerLogEntry = 30
        ContainerLogs
        CorporationLocation
        CorporationLocations
        CorporationAsset
        CorporationAssets
        ServerStatus = 49
        MarketStatistic
        MarketStatisticsList
        MarketOrderStatistics
        Kills = 59
        ConquerableStation
        ConquerableStations
        CharacterNameId
        CharacterIds
        CharacterNames
        CharacterInfo
        EmploymentHistoryEntry
        OwnerNameId
        OwnerIds
        ''' <summary>
        ''' Kills 59 runs to OwnerIds 68, so two more members added after OwnerIds would take 69 and
        ''' 70, and the second would share 70 with Contracts. The Contracts run ends with
        ''' CharacterContractBids at 81.
        ''' </summary>
        Contracts = 70
        Contract
        CorporationContracts
        CharacterContracts
        ContractItems
        ContractItem
        CorporationContractItems
        CharacterContractItems
        ContractBids
        ContractBid
        CorporationContractBids
        CharacterContractBids
    End Enum
End Namespace
