' Builds and sends corporation requests to the XML API, one pair of methods per data set:
' container logs, locations, assets, contracts, contract items and contract bids. Every method
' follows the same steps. It checks the key's access mask, builds the query string from the stored
' key and corporation id, and looks up the relative path for the data type. It then forms a cache
' sub-key and hands the URL to the inherited GenericRequestAsync. Each "Response" variant returns
' the whole EveResponse and raises ErrorOccurred only on request, while its plain twin always
' raises on errors and returns just ResponseData.
Imports Services.EveOnline.DataEntities.Account
Imports Services.EveOnline.DataEntities.Corporation
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Responses

Namespace EveOnline.EndPoints
    ''' <summary>
    ''' Endpoint bound to one API key and one corporation id; the id is fixed at construction and
    ''' used in every query string and cache sub-key.
    ''' </summary>
    <Serializable>
    Public Class CorporationEndPoint
        Inherits ApiEndPoint

        ''' <summary>
        ''' Stays Nothing unless the caller passes key info, and in that case every access-mask
        ''' check below is skipped and the request is always sent.
        ''' </summary>
        Private ReadOnly _apiKeyInfo As ApiKeyInfo
        ''' <summary>
        ''' Holds the corporation id given to the constructor; it is sent as the characterID query
        ''' parameter and forms the second segment of each cache sub-key.
        ''' </summary>
        Private ReadOnly _characterId As Integer

        ''' <summary>
        ''' Key id and vCode go to the base class, which owns the key used by GenerateQueryString
        ''' and ApiKey.KeyId.
        ''' </summary>
        Public Sub New(ByVal keyId As Integer, ByVal vCode As String, ByVal corporationId As Integer, Optional ByVal apiKeyInfo As ApiKeyInfo = Nothing)
            MyBase.New(keyId, vCode)
            ' Only a non-null key info is stored, so omitting it disables the permission
            ' pre-checks rather than failing them.
            If apiKeyInfo IsNot Nothing Then
                _apiKeyInfo = apiKeyInfo
            End If
            _characterId = corporationId
        End Sub

        Public Async Function GetCorpContainerLogResponseAsync(Optional ByVal raiseEvents As Boolean = False,
                                                               Optional ByVal cacheRoot As String = Nothing) As Task(Of EveResponse(Of ContainerLogs))

            ' When key info is present and bit value 32 of its access mask is clear, the method
            ' returns Nothing without any network or cache work, so callers must handle a Nothing
            ' result as well as error responses.
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 32) = 0 Then Return Nothing
            Dim parameterString As String = GenerateQueryString(_apiKey, {String.Format("characterID={0}", _characterId)})
            Dim subUrl As String = String.Empty
            ' If the type has no entry, TryGetValue leaves subUrl as Nothing, and the & below
            ' treats that as empty, so the request goes to the base URL plus query string.
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.ContainerLogs, subUrl)
            Dim requestUrl As New Uri(XmlApiBaseUrl & subUrl & parameterString)


            ' With key id 123 and corporation 456 this yields "/123/456", so each key and
            ' corporation pair has its own cache entry for this data type.
            Dim cacheSubKey As String = String.Format("/{0}/{1}", ApiKey.KeyId.ToString, _characterId.ToString)
            Dim result As EveResponse(Of ContainerLogs) = Await GenericRequestAsync(Of EveResponse(Of ContainerLogs), ContainerLogs)(requestUrl, True, cacheSubKey, cacheRoot).ConfigureAwait(False)
            ' Errors are raised as an event only when raiseEvents is True; the caller gets the
            ' full response either way and can inspect Errors itself.
            If result.Errors.Count <> 0 AndAlso raiseEvents Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(result.Errors))
            Return result
        End Function

        ''' <summary>
        ''' Same request as the Response variant, but errors always raise ErrorOccurred and only
        ''' ResponseData is returned, so error details reach the caller only through the event.
        ''' </summary>
        Public Async Function GetCorpContainerLogAsync(Optional ByVal cacheRoot As String = Nothing) As Task(Of ContainerLogs)
            ' Same bit-32 check as the Response variant, so both paths agree on when no request is
            ' made.
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 32) = 0 Then Return Nothing
            Dim parameterString As String = GenerateQueryString(_apiKey, {String.Format("characterID={0}", _characterId)})
            Dim subUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.ContainerLogs, subUrl)
            Dim requestUrl As New Uri(XmlApiBaseUrl & subUrl & parameterString)

            Dim cacheSubKey As String = String.Format("/{0}/{1}", ApiKey.KeyId.ToString, _characterId.ToString)
            Dim result As EveResponse(Of ContainerLogs) = Await GenericRequestAsync(Of EveResponse(Of ContainerLogs), ContainerLogs)(requestUrl, True, cacheSubKey, cacheRoot).ConfigureAwait(False)
            If result.Errors.Count <> 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(result.Errors))
            Return result.ResponseData
        End Function

        Public Async Function GetCorpLocationsResponseAsync(ByVal itemIds As Long(), Optional ByVal ignoreCache As Boolean = False, Optional ByVal raiseEvents As Boolean = False,
                                                            Optional ByVal cacheRoot As String = Nothing) As Task(Of EveResponse(Of CorporationLocations))
            ' Locations are gated by the bit value 16777216 of the access mask instead of the bits
            ' used by the other data sets.
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 16777216) = 0 Then Return Nothing
            ' Builds a comma-separated id list without a trailing comma; for {10, 20, 30} the loop
            ' appends "10,", "20," and then "30" to give "10,20,30", and an empty array leaves ids
            ' empty.
            Dim ids As String = String.Empty
            For i As Integer = 0 To itemIds.Count - 1
                If i = itemIds.Count - 1 Then
                    ids &= itemIds(i).ToString
                Else
                    ids &= itemIds(i).ToString & ","
                End If
            Next
            ' Unlike the other requests, this one adds a second IDs parameter holding the joined
            ' list.
            Dim parameterString As String = GenerateQueryString(_apiKey, {String.Format("characterID={0}", _characterId),
                                                    String.Format("IDs={0}", ids)})
            Dim subUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CorporationLocations, subUrl)
            Dim requestUrl As New Uri(XmlApiBaseUrl & subUrl & parameterString)

            ' The cache key holds the key id, corporation id and a hash of the requested item ids.
            Dim cacheSubKey As String = String.Format("/{0}/{1}/{2}", ApiKey.KeyId.ToString, _characterId.ToString, ComputeHash(ids))
            ' Unlike the other methods, which pass True here, this one passes the inverse of
            ' ignoreCache, so the caller decides that argument.
            Dim result As EveResponse(Of CorporationLocations) = Await GenericRequestAsync(Of EveResponse(Of CorporationLocations), CorporationLocations)(requestUrl, Not ignoreCache, cacheSubKey, cacheRoot).ConfigureAwait(False)
            ' Same opt-in error event as the other Response variants.
            If result.Errors.Count <> 0 AndAlso raiseEvents Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(result.Errors))
            Return result
        End Function

        Public Async Function GetCorpLocationsAsync(ByVal itemIds As Long(), Optional ByVal ignoreCache As Boolean = False, Optional ByVal cacheRoot As String = Nothing) As Task(Of CorporationLocations)
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 16777216) = 0 Then Return Nothing
            ' Same joining loop as the Response variant; the two must stay identical so that both
            ' build the same query and hash the same string for the cache key.
            Dim ids As String = String.Empty
            For i As Integer = 0 To itemIds.Count - 1
                If i = itemIds.Count - 1 Then
                    ids &= itemIds(i).ToString
                Else
                    ids &= itemIds(i).ToString & ","
                End If
            Next
            Dim parameterString As String = GenerateQueryString(_apiKey, {String.Format("characterID={0}", _characterId),
                                                    String.Format("IDs={0}", ids)})
            Dim subUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CorporationLocations, subUrl)
            Dim requestUrl As New Uri(XmlApiBaseUrl & subUrl & parameterString)

            ' Hashing the joined string means the same ids in a different order give a different
            ' string and so a separate cache entry.
            Dim cacheSubKey As String = String.Format("/{0}/{1}/{2}", ApiKey.KeyId.ToString, _characterId.ToString, ComputeHash(ids))
            Dim result As EveResponse(Of CorporationLocations) = Await GenericRequestAsync(Of EveResponse(Of CorporationLocations), CorporationLocations)(requestUrl, Not ignoreCache, cacheSubKey, cacheRoot).ConfigureAwait(False)
            ' Errors always raise the event here, whatever ignoreCache is.
            If result.Errors.Count <> 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(result.Errors))
            Return result.ResponseData
        End Function

        Public Async Function GetCorpAssetListResponseAsync(Optional ByVal raiseEvents As Boolean = False,
                                                            Optional ByVal cacheRoot As String = Nothing) As Task(Of EveResponse(Of CorporationAssets))

            ' Assets are gated by bit value 2 of the access mask.
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 2) = 0 Then Return Nothing
            Dim parameterString As String = GenerateQueryString(_apiKey, {String.Format("characterID={0}", _characterId)})
            Dim subUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CorporationAssets, subUrl)
            Dim requestUrl As New Uri(XmlApiBaseUrl & subUrl & parameterString)


            ' Same two-segment key as container logs; the separate relative URL and response type
            ' keep the two data sets apart.
            Dim cacheSubKey As String = String.Format("/{0}/{1}", ApiKey.KeyId.ToString, _characterId.ToString)
            Dim result As EveResponse(Of CorporationAssets) = Await GenericRequestAsync(Of EveResponse(Of CorporationAssets), CorporationAssets)(requestUrl, True, cacheSubKey, cacheRoot).ConfigureAwait(False)
            If result.Errors.Count <> 0 AndAlso raiseEvents Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(result.Errors))
            Return result
        End Function

        Public Async Function GetCorpAssetListAsync(Optional ByVal cacheRoot As String = Nothing) As Task(Of CorporationAssets)
            ' Must test the same bit as GetCorpAssetListResponseAsync so both entry points allow
            ' and deny the same keys.
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 2) = 0 Then Return Nothing
            Dim parameterString As String = GenerateQueryString(_apiKey, {String.Format("characterID={0}", _characterId)})
            Dim subUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CorporationAssets, subUrl)
            Dim requestUrl As New Uri(XmlApiBaseUrl & subUrl & parameterString)

            Dim cacheSubKey As String = String.Format("/{0}/{1}", ApiKey.KeyId.ToString, _characterId.ToString)
            Dim result As EveResponse(Of CorporationAssets) = Await GenericRequestAsync(Of EveResponse(Of CorporationAssets), CorporationAssets)(requestUrl, True, cacheSubKey, cacheRoot).ConfigureAwait(False)
            If result.Errors.Count <> 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(result.Errors))
            Return result.ResponseData
        End Function

        Public Async Function GetCorpContractsResponseAsync(Optional ByVal contractId As Long = 0, Optional ByVal raiseEvents As Boolean = False,
                                                            Optional ByVal cacheRoot As String = Nothing) As Task(Of EveResponse(Of CorporationContracts))

            ' All contract requests, including items and bids, share the bit value 8388608 of the
            ' access mask.
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 8388608) = 0 Then Return Nothing
            ' IIf returns Object, hence CStr; a contractId of 0 puts an empty string in the
            ' parameter list instead of a contractID filter. IIf evaluates both branches, so the
            ' String.Format call runs even when its result is discarded.
            Dim parameterString As String = GenerateQueryString(_apiKey, {String.Format("characterID={0}", _characterId),
                                                                          CStr(IIf(contractId = 0, String.Empty, String.Format("contractID={0}", contractId)))})
            Dim subUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CorporationContracts, subUrl)
            Dim requestUrl As New Uri(XmlApiBaseUrl & subUrl & parameterString)


            ' The contract id is a third cache key segment, so each contract filter is cached
            ' separately.
            Dim cacheSubKey As String = String.Format("/{0}/{1}/{2}", ApiKey.KeyId, _characterId, contractId)
            ' With key 123, corporation 456 and no filter, the sub-key is "/123/456/0", while
            ' contract 789 gives "/123/456/789".
            Dim result As EveResponse(Of CorporationContracts) = Await GenericRequestAsync(Of EveResponse(Of CorporationContracts), CorporationContracts)(requestUrl, True, cacheSubKey, cacheRoot).ConfigureAwait(False)
            If result.Errors.Count <> 0 AndAlso raiseEvents Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(result.Errors))
            Return result
        End Function

        ''' <summary>
        ''' Defaulting contractId to 0 requests all contracts, matching the empty-parameter branch
        ''' below.
        ''' </summary>
        Public Async Function GetCorpContractsAsync(Optional ByVal contractId As Long = 0, Optional ByVal cacheRoot As String = Nothing) As Task(Of CorporationContracts)
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 8388608) = 0 Then Return Nothing
            ' Must match the Response variant's query so both methods build the same request for
            ' the same contractId.
            Dim parameterString As String = GenerateQueryString(_apiKey, {String.Format("characterID={0}", _characterId),
                                                                          CStr(IIf(contractId = 0, String.Empty, String.Format("contractID={0}", contractId)))})
            Dim subUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CorporationContracts, subUrl)
            Dim requestUrl As New Uri(XmlApiBaseUrl & subUrl & parameterString)

            ' Same three-segment key as the Response variant, so both methods share a cache entry
            ' for the same contract filter.
            Dim cacheSubKey As String = String.Format("/{0}/{1}/{2}", ApiKey.KeyId, _characterId, contractId)
            Dim result As EveResponse(Of CorporationContracts) = Await GenericRequestAsync(Of EveResponse(Of CorporationContracts), CorporationContracts)(requestUrl, True, cacheSubKey, cacheRoot).ConfigureAwait(False)
            If result.Errors.Count <> 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(result.Errors))
            Return result.ResponseData
        End Function

        ''' <summary>
        ''' contractId is required here and is always sent, even when it is 0, because no IIf guard
        ''' is applied.
        ''' </summary>
        Public Async Function GetCorpContractItemsResponseAsync(ByVal contractId As Long, Optional ByVal raiseEvents As Boolean = False,
                                                                Optional ByVal cacheRoot As String = Nothing) As Task(Of EveResponse(Of CorporationContractItems))

            ' Contract items use the same access-mask bit as contracts, so a key that can list
            ' contracts can also read their items.
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 8388608) = 0 Then Return Nothing
            Dim parameterString As String = GenerateQueryString(_apiKey, {String.Format("characterID={0}", _characterId),
                                                                          String.Format("contractID={0}", contractId)})
            Dim subUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CorporationContractItems, subUrl)
            Dim requestUrl As New Uri(XmlApiBaseUrl & subUrl & parameterString)


            ' This has the same shape as the contracts sub-key, so for a given contractId both
            ' produce the same string; they are told apart only by the different relative URL and
            ' response type passed to GenericRequestAsync.
            Dim cacheSubKey As String = String.Format("/{0}/{1}/{2}", ApiKey.KeyId, _characterId, contractId)
            Dim result As EveResponse(Of CorporationContractItems) = Await GenericRequestAsync(Of EveResponse(Of CorporationContractItems), CorporationContractItems)(requestUrl, True, cacheSubKey, cacheRoot).ConfigureAwait(False)
            If result.Errors.Count <> 0 AndAlso raiseEvents Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(result.Errors))
            Return result
        End Function

        ''' <summary>
        ''' Plain variant for contract items: errors always raise the event and only ResponseData is
        ''' returned.
        ''' </summary>
        Public Async Function GetCorpContractItemsAsync(ByVal contractId As Long, Optional ByVal cacheRoot As String = Nothing) As Task(Of CorporationContractItems)
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 8388608) = 0 Then Return Nothing
            Dim parameterString As String = GenerateQueryString(_apiKey, {String.Format("characterID={0}", _characterId),
                                                                          String.Format("contractID={0}", contractId)})
            Dim subUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CorporationContractItems, subUrl)
            Dim requestUrl As New Uri(XmlApiBaseUrl & subUrl & parameterString)

            Dim cacheSubKey As String = String.Format("/{0}/{1}/{2}", ApiKey.KeyId, _characterId, contractId)
            Dim result As EveResponse(Of CorporationContractItems) = Await GenericRequestAsync(Of EveResponse(Of CorporationContractItems), CorporationContractItems)(requestUrl, True, cacheSubKey, cacheRoot).ConfigureAwait(False)
            ' The event fires before the return, so handlers run before the caller receives the
            ' data.
            If result.Errors.Count <> 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(result.Errors))
            Return result.ResponseData
        End Function

        ''' <summary>
        ''' Bids take no contract filter and are fetched for the whole corporation.
        ''' </summary>
        Public Async Function GetCorpContractBidsResponseAsync(Optional ByVal raiseEvents As Boolean = False,
                                                               Optional ByVal cacheRoot As String = Nothing) As Task(Of EveResponse(Of CorporationContractBids))

            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 8388608) = 0 Then Return Nothing
            Dim parameterString As String = GenerateQueryString(_apiKey, {String.Format("characterID={0}", _characterId)})
            Dim subUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CorporationContractBids, subUrl)
            Dim requestUrl As New Uri(XmlApiBaseUrl & subUrl & parameterString)

            ' This is a two-segment key, because bids are requested without a contract id.
            Dim cacheSubKey As String = String.Format("/{0}/{1}", ApiKey.KeyId, _characterId)
            Dim result As EveResponse(Of CorporationContractBids) = Await GenericRequestAsync(Of EveResponse(Of CorporationContractBids), CorporationContractBids)(requestUrl, True, cacheSubKey, cacheRoot).ConfigureAwait(False)
            ' Same opt-in error event pattern as the other Response variants.
            If result.Errors.Count <> 0 AndAlso raiseEvents Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(result.Errors))
            Return result
        End Function

        ''' <summary>
        ''' Same bids request as above; errors always raise the event and only ResponseData is
        ''' returned.
        ''' </summary>
        Public Async Function GetCorpContractBidsAsync(Optional ByVal cacheRoot As String = Nothing) As Task(Of CorporationContractBids)
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 8388608) = 0 Then Return Nothing
            Dim parameterString As String = GenerateQueryString(_apiKey, {String.Format("characterID={0}", _characterId)})
            Dim subUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CorporationContractBids, subUrl)
            Dim requestUrl As New Uri(XmlApiBaseUrl & subUrl & parameterString)

            ' Must stay equal to the Response variant's key so both methods read and write the
            ' same cached bids.
            Dim cacheSubKey As String = String.Format("/{0}/{1}", ApiKey.KeyId, _characterId)
            Dim result As EveResponse(Of CorporationContractBids) = Await GenericRequestAsync(Of EveResponse(Of CorporationContractBids), CorporationContractBids)(requestUrl, True, cacheSubKey, cacheRoot).ConfigureAwait(False)
            If result.Errors.Count <> 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(result.Errors))
            Return result.ResponseData
        End Function

    End Class

End Namespace
