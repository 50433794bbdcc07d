' Resolves character, corporation and alliance ids to names through the ESI API, keeping
' successful results in a separate thread-safe cache for each kind. Each lookup returns an empty
' string for a non-positive id without any request, and returns the cached name when there is one.
' Otherwise it queries the API, caches and returns the name on HTTP 200, or logs through the
' optional logger and returns an empty string. Failed lookups are not cached, so a later call for
' the same id asks the API again. GetAllNames composes the three lookups into one NameInfo.
Imports System.Collections.Concurrent
Imports System.Threading.Tasks
Imports Near.ESI.Api
Imports Near.ESI.Client
Imports Near.ESI.Model
Imports Near.Models.Interfaces
Imports Talmedor.Deployment

Namespace Models

''' <summary>
''' Use to retrieve and cache names and ids of characters, corporations and alliances.
''' </summary>
Public Class NameResolver
    Implements INameResolver

    ''' <summary>
    ''' Id-to-name caches that this code only ever adds to, so an entry lives as long as this
    ''' instance and is shared by all concurrent callers.
    ''' </summary>
    Private ReadOnly _allianceNames As New ConcurrentDictionary(Of Long, String)
    Private ReadOnly _characterNames As New ConcurrentDictionary(Of Long, String)
    Private ReadOnly _corporationNames As New ConcurrentDictionary(Of Long, String)

    Private Sub Log(msg As String, logger As Logger)
        ' Without a logger, failures are silent and callers only see the empty string.
        If logger IsNot Nothing Then logger.Log(msg, 28, 1)
    End Sub

    ''' <summary>
    ''' Retrieves the alliance name which belongs to the provided <paramref name="allianceId"/>
    ''' </summary>
    ''' <param name="allianceId"></param>
    ''' <param name="logger"></param>
    ''' <returns></returns>
    Public Async Function GetAllianceName(allianceId As Long, Optional logger As Logger = Nothing) As Task(Of String) Implements INameResolver.GetAllianceName
        ' Zero and negative ids count as no entity, so they give an empty string and no request is
        ' made.
        If allianceId <= 0 Then Return String.Empty
        ' The entry is read straight after the key check, which holds because this class never
        ' removes entries.
        If _allianceNames.ContainsKey(allianceId) Then Return _allianceNames(allianceId)

        Dim allianceApi As New AllianceApi(EsiHelper.Config)
        Try
            Dim result = Await allianceApi.GetAlliancesAllianceIdAsyncWithHttpInfo(allianceId, Nothing, Nothing)
            If result.StatusCode <> 200 Then
                Log($"Couldn't retrieve alliance info for '{allianceId}'.", logger)
                Return String.Empty
            End If

            ' If a concurrent call cached this id first, TryAdd leaves that entry in place, but
            ' this call still returns its own fetched name.
            _allianceNames.TryAdd(allianceId, result.Data.Name)

            Return result.Data.Name
        Catch ex As Exception
            ' Any exception, such as a network failure, is logged and becomes an empty result
            ' rather than reaching the caller.
            Log($"Couldn't retrieve alliance info for '{allianceId}': {ex.Message}", logger)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Retrieves the corporation name which belongs to the provided <paramref name="corporationId"/>
    ''' </summary>
    ''' <param name="corporationId"></param>
    ''' <param name="logger"></param>
    ''' <returns></returns>
    Public Async Function GetCorporationName(corporationId As Long, Optional logger As Logger = Nothing) As Task(Of String) Implements INameResolver.GetCorporationName
        ' Same flow as the alliance lookup: non-positive id, then cache, then API.
        If corporationId <= 0 Then Return String.Empty
        If _corporationNames.ContainsKey(corporationId) Then Return _corporationNames(corporationId)

        Dim corporationApi As New CorporationApi(EsiHelper.Config)
        Try
            Dim result = Await corporationApi.GetCorporationsCorporationIdAsyncWithHttpInfo(corporationId, Nothing, Nothing)
            If result.StatusCode <> 200 Then
                Log($"Couldn't retrieve corporation info for '{corporationId}'.", logger)
                Return String.Empty
            End If

            ' Only names from a 200 response are cached, so an id that failed before is fetched
            ' again next time.
            _corporationNames.TryAdd(corporationId, result.Data.Name)

            Return result.Data.Name
        Catch ex As Exception
            Log($"Couldn't retrieve corporation info for '{corporationId}': {ex.Message}", logger)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Retrieve the character name which belongs to the provided <paramref name="characterId"/>.
    ''' </summary>
    ''' <param name="characterId"></param>
    ''' <param name="logger"></param>
    ''' <returns></returns>
    Public Async Function GetCharacterName(characterId As Long, Optional logger As Logger = Nothing) As Task(Of String) Implements INameResolver.GetCharacterName
        ' Same guard and cache flow as the other two lookups, backed by the character cache.
        If characterId <= 0 Then Return String.Empty
        If _characterNames.ContainsKey(characterId) Then Return _characterNames(characterId)

        Dim characterApi As New CharacterApi(EsiHelper.Config)
        Try
            Dim result = Await characterApi.GetCharactersCharacterIdAsyncWithHttpInfo(characterId, Nothing, Nothing)
            If result.StatusCode <> 200 OrElse (result.Data Is Nothing AndAlso logger IsNot Nothing) Then
                Log($"Couldn't retrieve character name for '{characterId}'.", logger)
                Return String.Empty
            End If

            _characterNames.TryAdd(characterId, result.Data.Name)

            Return result.Data.Name
        Catch ex As Exception
            Log($"Couldn't retrieve character name for '{characterId}': {ex.Message}", logger)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns all names.
    ''' </summary>
    ''' <param name="characterId"></param>
    ''' <param name="corporationId"></param>
    ''' <param name="allianceId"></param>
    ''' <param name="logger"></param>
    ''' <returns></returns>
    Public Async Function GetAllNames(characterId As Long, corporationId As Long, allianceId As Long,
                      Optional logger As Logger = Nothing) As Task(Of NameInfo) _
                          Implements INameResolver.GetAllNames

        ' The lookups are awaited one after another in the order alliance, corporation, character.
        ' Each one fails on its own, so a failed part stays an empty string while the others are
        ' still filled in.
        Dim ni As New NameInfo
        ni.AllianceName = Await GetAllianceName(allianceId, logger)
        ni.CorporationName = Await GetCorporationName(corporationId, logger)
        ni.CharacterName = Await GetCharacterName(characterId, logger)

        Return ni
    End Function
End Class

End Namespace
