' Builds Eve XML API requests and returns their parsed results asynchronously. Each method joins
' XmlApiBaseUrl, a relative path looked up in _relativeUrlDictionary by DataEntityTypes key, and a
' query string into one Uri, then passes it to GenericRequestAsync. Every call except the
' conquerable station list hashes that Uri into a "/hash.dat" file name and passes it with a
' per-entity folder such as "/CharacterIds". Each entity has two methods. The ...Response variant
' returns the whole EveResponse and raises ErrorOccurred only if raiseEvents is True. The plain
' variant raises it whenever Errors is non-empty and returns only ResponseData.
Option Strict On
Option Explicit On
Option Infer Off

Imports Services.EveOnline.DataEntities.Eve
Imports Services.EveOnline.DataEntities
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Requests
Imports Services.EveOnline.Responses

Namespace EveOnline.EndPoints

    <Serializable()>
    Partial Public Class EveEndPoint

        Inherits EndPointEntity

        ''' <summary>
        ''' The caller gets the full EveResponse and can inspect Errors itself, so raising the event
        ''' is opt-in through raiseEvents.
        ''' </summary>
        Public Async Function GetConquerableStationsResponseAsync(Optional ByVal raiseEvents As Boolean = False, Optional ByVal cacheRoot As String = Nothing) _
            As Task(Of EveResponse(Of ConquerableStations))

            ' The station list takes no parameters, so the query string stays empty and the Uri is
            ' just base plus relative path.
            Dim queryString As String = String.Empty
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.ConquerableStations, relativeUrl)

            Dim requestUri As Uri = New Uri(XmlApiBaseUrl & relativeUrl & queryString)
            ' Folder and file name are both Nothing here, so no hash is computed; only cacheRoot
            ' is forwarded.
            Dim response As EveResponse(Of ConquerableStations) =
                    Await GenericRequestAsync(Of EveResponse(Of ConquerableStations), ConquerableStations)(requestUri, True, Nothing, cacheRoot, Nothing).ConfigureAwait(False)

            ' The event fires only when errors exist and raiseEvents is True; otherwise the
            ' response is returned with its Errors untouched.
            If response.Errors.Count > 0 Then
                If raiseEvents Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If

            Return response
        End Function

        ''' <summary>
        ''' There is no raiseEvents switch, and the caller receives only ResponseData, so the
        ''' ErrorOccurred event is the caller's only way to learn of errors.
        ''' </summary>
        Public Async Function GetConquerableStationsAsync(Optional ByVal cacheRoot As String = Nothing) As Task(Of ConquerableStations)
            Dim queryString As String = String.Empty
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.ConquerableStations, relativeUrl)

            Dim requestUri As Uri = New Uri(XmlApiBaseUrl & relativeUrl & queryString)
            Dim response As EveResponse(Of ConquerableStations) =
                    Await GenericRequestAsync(Of EveResponse(Of ConquerableStations), ConquerableStations)(requestUri, True, Nothing, cacheRoot, Nothing).ConfigureAwait(False)

            ' This raises the event unconditionally whenever errors are present.
            If response.Errors.Count > 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))

            Return response.ResponseData
        End Function

#Region " Character Ids "
        Public Async Function GetCharacterIdAsyncResponse(ByVal ownerNames() As String, Optional ByVal raiseEvents As Boolean = False) As _
            Task(Of EveResponse(Of CharacterIds))

            ' All names go into a single "names" parameter, so one request covers the whole array
            ' rather than one request per name.
            Dim queryString As String = GenerateCommaSeparatedQueryString("names", ownerNames)
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterIds, relativeUrl)

            Dim requestUri As Uri = New Uri(XmlApiBaseUrl & relativeUrl & queryString)
            ' The full Uri string is hashed on the thread pool. Identical requests give the same
            ' hash and so map to the same cache file name.
            Dim hash As String = Await Task.Run(Function() ComputeHash(requestUri.ToString)).ConfigureAwait(False)
            ' For example, a hash of "abc" gives "/abc.dat". The leading slash matches the
            ' slash-prefixed folder "/CharacterIds" passed below.
            Dim fileName As String = $"/{hash}.dat"

            ' The cache root is Nothing here, so only the folder and the hashed file name identify
            ' the cached data.
            Dim response As EveResponse(Of CharacterIds) =
                    Await GenericRequestAsync(Of EveResponse(Of CharacterIds), CharacterIds)(requestUri, True, "/CharacterIds", Nothing, fileName).ConfigureAwait(False)

            If response.Errors.Count > 0 Then
                If raiseEvents Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If

            Return response
        End Function

        ''' <summary>
        ''' This follows the same steps and caching as GetCharacterIdAsyncResponse, but surfaces
        ''' errors only through the event.
        ''' </summary>
        Public Async Function GetCharacterIdAsync(ByVal ownerNames() As String) As Task(Of CharacterIds)
            Dim queryString As String = GenerateCommaSeparatedQueryString("names", ownerNames)
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterIds, relativeUrl)

            Dim requestUri As Uri = New Uri(XmlApiBaseUrl & relativeUrl & queryString)
            Dim hash As String = Await Task.Run(Function() ComputeHash(requestUri.ToString)).ConfigureAwait(False)
            Dim fileName As String = $"/{hash}.dat"

            Dim response As EveResponse(Of CharacterIds) =
                    Await GenericRequestAsync(Of EveResponse(Of CharacterIds), CharacterIds)(requestUri, True, "/CharacterIds", Nothing, fileName).ConfigureAwait(False)

            If response.Errors.Count > 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))

            Return response.ResponseData
        End Function
#End Region

#Region " Character Name "
        Public Async Function GetCharacterNameAsyncResponse(ByVal characterIds() As Long, Optional ByVal raiseEvents As Boolean = False) As _
            Task(Of EveResponse(Of CharacterNames))

            ' The Long ids are joined into one "ids" parameter, so the cache file name depends on
            ' the exact list passed.
            Dim queryString As String = GenerateCommaSeparatedQueryString("ids", characterIds)
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterNames, relativeUrl)

            Dim requestUri As Uri = New Uri(XmlApiBaseUrl & relativeUrl & queryString)

            ' ConfigureAwait(False) lets the rest of the method continue off the caller's
            ' synchronization context.
            Dim hash As String = Await Task.Run(Function() ComputeHash(requestUri.ToString)).ConfigureAwait(False)


            Dim fileName As String = $"/{hash}.dat"

            ' vbNullString is the null String, so these arguments match the Nothing passed by
            ' GetCharacterNameAsync.
            Dim response As EveResponse(Of CharacterNames) =
                    Await GenericRequestAsync(Of EveResponse(Of CharacterNames), CharacterNames)(requestUri, True, "/CharacterNames", vbNullString, fileName).ConfigureAwait(False)

            If response.Errors.Count > 0 Then
                If raiseEvents Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If

            Return response
        End Function

        ''' <summary>
        ''' This mirrors GetCharacterNameAsyncResponse but returns only ResponseData and always
        ''' raises the event on errors.
        ''' </summary>
        Public Async Function GetCharacterNameAsync(ByVal characterIds() As Long) As Task(Of CharacterNames)
            Dim queryString As String = GenerateCommaSeparatedQueryString("ids", characterIds)
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterNames, relativeUrl)

            Dim requestUri As Uri = New Uri(XmlApiBaseUrl & relativeUrl & queryString)
            Dim hash As String = Await Task.Run(Function() ComputeHash(requestUri.ToString)).ConfigureAwait(False)
            Dim fileName As String = $"/{hash}.dat"


            Dim response As EveResponse(Of CharacterNames) =
                    Await GenericRequestAsync(Of EveResponse(Of CharacterNames), CharacterNames)(requestUri, True, "/CharacterNames", Nothing, fileName).ConfigureAwait(False)

            If response.Errors.Count > 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))

            Return response.ResponseData
        End Function
#End Region

        Public Async Function GetCharacterInfoAsyncResponse(ByVal characterId As Long, Optional ByVal raiseEvents As Boolean = False) As _
            Task(Of EveResponse(Of CharacterInfo))

            ' A single id becomes one name=value pair. For example, characterId 12345 yields
            ' "characterID=12345" for GenerateQueryString to format.
            Dim queryString As String = GenerateQueryString(Nothing, $"characterID={characterId}")
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterInfo, relativeUrl)

            Dim requestUri As Uri = New Uri(XmlApiBaseUrl & relativeUrl & queryString)
            Dim hash As String = Await Task.Run(Function() ComputeHash(requestUri.ToString)).ConfigureAwait(False)
            Dim fileName As String = $"/{hash}.dat"


            ' This variant has no cacheRoot parameter, so it passes Nothing, while
            ' GetCharacterInfoAsync forwards the one it is given.
            Dim response As EveResponse(Of CharacterInfo) =
                    Await GenericRequestAsync(Of EveResponse(Of CharacterInfo), CharacterInfo)(requestUri, True, "/CharacterInfo", Nothing, fileName).ConfigureAwait(False)

            If response.Errors.Count > 0 Then
                If raiseEvents Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If

            Return response
        End Function

        ''' <summary>
        ''' The cacheRoot given here is forwarded to the request below, so the data is cached and
        ''' read under that root.
        ''' </summary>
        Public Async Function GetCharacterInfoAsync(ByVal characterId As Long, Optional ByVal cacheRoot As String = Nothing) As Task(Of CharacterInfo)
            ' This builds the same Uri as GetCharacterInfoAsyncResponse, so both methods hash to
            ' the same file name within "/CharacterInfo".
            Dim queryString As String = GenerateQueryString(Nothing, $"characterID={characterId}")
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterInfo, relativeUrl)

            Dim requestUri As Uri = New Uri(XmlApiBaseUrl & relativeUrl & queryString)
            Dim hash As String = Await Task.Run(Function() ComputeHash(requestUri.ToString)).ConfigureAwait(False)
            Dim fileName As String = $"/{hash}.dat"

            ' The cacheRoot is passed together with the folder and hashed file name, so the same
            ' characterId under different roots is cached separately.
            Dim response As EveResponse(Of CharacterInfo) =
                    Await GenericRequestAsync(Of EveResponse(Of CharacterInfo), CharacterInfo)(requestUri, True, "/CharacterInfo", cacheRoot, fileName).ConfigureAwait(False)

            If response.Errors.Count > 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))

            Return response.ResponseData
        End Function

#Region "OwnerIds"
        ''' <summary>
        ''' This follows the character id pattern, but under the "/OwnerIds" folder, so the same
        ''' name list is cached separately for each entity type.
        ''' </summary>
        Public Async Function GetOwnerIdAsyncResponse(ByVal ownerNames() As String, Optional ByVal raiseEvents As Boolean = False) As _
        Task(Of EveResponse(Of OwnerIds))

            Dim queryString As String = GenerateCommaSeparatedQueryString("names", ownerNames)
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.OwnerIds, relativeUrl)

            Dim requestUri As Uri = New Uri(XmlApiBaseUrl & relativeUrl & queryString)
            Dim hash As String = Await Task.Run(Function() ComputeHash(requestUri.ToString)).ConfigureAwait(False)
            Dim fileName As String = $"/{hash}.dat"

            Dim response As EveResponse(Of OwnerIds) =
                    Await GenericRequestAsync(Of EveResponse(Of OwnerIds), OwnerIds)(requestUri, True, "/OwnerIds", Nothing, fileName).ConfigureAwait(False)

            ' The event is only raised when errors exist and raiseEvents is True.
            If response.Errors.Count > 0 Then
                If raiseEvents Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If

            Return response
        End Function

        ''' <summary>
        ''' Like GetOwnerIdAsyncResponse, this passes Nothing for the cache root, so only the folder
        ''' and hash locate the cached file.
        ''' </summary>
        Public Async Function GetOwnerIdAsync(ByVal ownerNames() As String) As Task(Of OwnerIds)
            Dim queryString As String = GenerateCommaSeparatedQueryString("names", ownerNames)
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.OwnerIds, relativeUrl)

            Dim requestUri As Uri = New Uri(XmlApiBaseUrl & relativeUrl & queryString)
            Dim hash As String = Await Task.Run(Function() ComputeHash(requestUri.ToString)).ConfigureAwait(False)
            Dim fileName As String = $"/{hash}.dat"

            Dim response As EveResponse(Of OwnerIds) =
                    Await GenericRequestAsync(Of EveResponse(Of OwnerIds), OwnerIds)(requestUri, True, "/OwnerIds", Nothing, fileName).ConfigureAwait(False)

            ' Errors are reported only through the event, because the return value below carries
            ' just the data.
            If response.Errors.Count > 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))

            Return response.ResponseData
        End Function
#End Region


    End Class
End Namespace
