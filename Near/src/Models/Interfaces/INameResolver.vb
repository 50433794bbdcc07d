Imports Talmedor.Deployment

Namespace Models.Interfaces

    ''' <summary>
    ''' Looks up the names of characters, corporations and alliances by their ids.
    ''' </summary>
    Public Interface INameResolver

        Function GetAllianceName(allianceId As Long, Optional logger As Logger = Nothing) As Task(Of String)
        Function GetCorporationName(corporationId As Long, Optional logger As Logger = Nothing) As Task(Of String)
        Function GetCharacterName(characterId As Long, Optional logger As Logger = Nothing) As Task(Of String)
        Function GetAllNames(characterId As Long, corporationId As Long, allianceId As Long,
                             Optional logger As Logger = Nothing) As Task(Of NameInfo)

    End Interface

End Namespace
