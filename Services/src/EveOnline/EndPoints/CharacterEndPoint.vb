' Builds and sends character-scoped requests to the EVE Online XML API and returns either the full
' response wrapper or just its data. Every fetch method follows the same path: an optional
' access-mask check against the stored key info, then a query string made from the key and the
' character ID, then a URI from XmlApiBaseUrl plus a relative URL looked up by entity type, then
' GenericRequestAsync with a cache location. Each data type has a pair of methods. The Response
' variant raises ErrorOccurred only when raiseEvents is True, while the plain variant always
' raises it and returns only ResponseData. The key and character ID are fixed at construction and
' shared by all calls.
Imports Services.EveOnline.Requests
Imports Services.EveOnline.Responses
Imports Services.EveOnline.DataEntities.Eve
Imports Services.EveOnline.DataEntities.Character
Imports Services.EveOnline.Enums
Imports Services.EveOnline.DataEntities.Account

Namespace EveOnline.EndPoints

    ''' <summary>
    ''' Marked serializable, so the readonly key info and character ID are carried along when an
    ''' instance is serialized.
    ''' </summary>
    <Serializable>
    Public Class CharacterEndPoint
        Inherits ApiEndPoint

#Region "Fields"

        ''' <summary>
        ''' Stays Nothing when no key info was supplied. In that case every access-mask check below
        ''' is skipped and the request is always sent.
        ''' </summary>
        Private ReadOnly _apiKeyInfo As ApiKeyInfo
        ''' <summary>
        ''' Used as the characterID query value in every request and as the second level of the
        ''' cache root path in all methods except the CharacterInfo pair.
        ''' </summary>
        Private ReadOnly _characterId As Integer

#End Region

#Region "Ctor"

        ''' <summary>
        ''' keyId and vCode go to the base class, and characterId is stored for all later calls.
        ''' Passing apiKeyInfo lets the gated methods refuse, without a network call, to request
        ''' data whose bit the key's mask lacks.
        ''' </summary>
        Public Sub New(keyId As Int32, vCode As [String], characterId As Int32, Optional apiKeyInfo As ApiKeyInfo = Nothing)
            MyBase.New(keyId, vCode)

            If apiKeyInfo IsNot Nothing Then
                _apiKeyInfo = apiKeyInfo
            End If

            _characterId = characterId
        End Sub

#End Region

#Region "Public Methods"

#Region "CharacterSheet"

        ''' <summary>
        ''' Tests the bit with value 8 in the access mask. When key info is present and that bit is
        ''' clear, the task completes with Nothing instead of an EveResponse, so callers must check
        ''' for Nothing before reading Errors or ResponseData.
        ''' </summary>
        Public Async Function GetCharacterSheetResponseAsync(Optional raiseEvents As Boolean = False, Optional cacheRoot As String = Nothing) As Task(Of EveResponse(Of CharacterSheet))
            ' if the API KEY doesn't have access
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 8L) = 0L Then
                ' Returned before any URI is built, so neither a request nor a cache lookup
                ' happens.
                Return Nothing
            End If

            ' The character ID is passed as one name=value pair, and GenerateQueryString combines
            ' it with the stored key.
            Dim path As String = GenerateQueryString(_apiKey, $"characterID={_characterId}")
            Dim relativeUrl As String = String.Empty
            ' The relative URL is chosen by entity type, so the DataEntityTypes value is what
            ' points a method at its API page.
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterSheet, relativeUrl)
            Dim uri As New Uri(XmlApiBaseUrl & relativeUrl & path)
            ' The cache root is key then character; for example, key 123 and character 456 give
            ' /123/456, so different characters on one key are kept under separate paths.
            Dim rootPath As String = $"/{ApiKey.KeyId.ToString()}/{_characterId.ToString()}"

            ' Because of ConfigureAwait(False), the rest of the method, including the
            ' OnErrorOccurred call, may run on a thread-pool thread. Event handlers that touch UI
            ' must therefore marshal themselves.
            Dim eveResponse = Await GenericRequestAsync(Of EveResponse(Of CharacterSheet), CharacterSheet)(uri, True, rootPath, cacheRoot, Nothing).ConfigureAwait(False)

            ' Errors go through the event only when asked for, but either way they remain in the
            ' returned response for the caller to inspect.
            If eveResponse.Errors.Count <> 0 AndAlso raiseEvents Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(eveResponse.Errors))
            End If

            Return eveResponse
        End Function

        ''' <summary>
        ''' Uses the same request and cache path as GetCharacterSheetResponseAsync. It raises
        ''' ErrorOccurred whenever Errors is non-empty and returns only ResponseData, so the caller
        ''' learns of errors only through the event.
        ''' </summary>
        Public Async Function GetCharacterSheetAsync(Optional cacheRoot As String = Nothing) As Task(Of CharacterSheet)
            ' if the API KEY doesn't have access
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 8L) = 0L Then
                Return Nothing
            End If

            Dim path As String = GenerateQueryString(_apiKey, $"characterID={_characterId}")
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterSheet, relativeUrl)
            Dim uri As New Uri(XmlApiBaseUrl & relativeUrl & path)
            Dim rootPath As String = $"/{ApiKey.KeyId.ToString()}/{_characterId.ToString()}"

            Dim eveResponse = Await GenericRequestAsync(Of EveResponse(Of CharacterSheet), CharacterSheet)(uri, True, rootPath, cacheRoot, Nothing).ConfigureAwait(False)

            If eveResponse.Errors.Count <> 0 Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(eveResponse.Errors))
            End If

            Return eveResponse.ResponseData
        End Function

#End Region

#Region "MarketOrders"

        ''' <summary>
        ''' Gated on the mask bit with value 4096. Otherwise it matches the character sheet pair in
        ''' URL building, cache path and error handling, differing only in entity type.
        ''' </summary>
        Public Async Function GetMarketOrdersResponseAsync(Optional raiseEvents As Boolean = False, Optional cacheRoot As String = Nothing) As Task(Of EveResponse(Of MarketOrders))
            ' if the API KEY doesn't have access
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 4096L) = 0L Then
                Return Nothing
            End If

            Dim path As String = GenerateQueryString(_apiKey, $"characterID={_characterId}")
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.MarketOrders, relativeUrl)
            Dim uri As New Uri(XmlApiBaseUrl & relativeUrl & path)
            Dim rootPath As String = $"/{ApiKey.KeyId.ToString()}/{_characterId.ToString()}"

            Dim eveResponse = Await GenericRequestAsync(Of EveResponse(Of MarketOrders), MarketOrders)(uri, True, rootPath, cacheRoot, Nothing).ConfigureAwait(False)

            If eveResponse.Errors.Count <> 0 AndAlso raiseEvents Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(eveResponse.Errors))
            End If

            Return eveResponse
        End Function

        ''' <summary>
        ''' Data-only counterpart of GetMarketOrdersResponseAsync. It returns Nothing when the 4096
        ''' bit is clear, and otherwise returns ResponseData after always raising ErrorOccurred on
        ''' errors.
        ''' </summary>
        Public Async Function GetMarketOrdersAsync(Optional cacheRoot As String = Nothing) As Task(Of MarketOrders)
            ' if the API KEY doesn't have access
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 4096L) = 0L Then
                Return Nothing
            End If

            Dim path As String = GenerateQueryString(_apiKey, $"characterID={_characterId}")
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.MarketOrders, relativeUrl)
            Dim uri As New Uri(XmlApiBaseUrl & relativeUrl & path)
            Dim rootPath As String = $"/{ApiKey.KeyId.ToString()}/{_characterId.ToString()}"

            Dim eveResponse = Await GenericRequestAsync(Of EveResponse(Of MarketOrders), MarketOrders)(uri, True, rootPath, cacheRoot, Nothing).ConfigureAwait(False)

            If eveResponse.Errors.Count <> 0 Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(eveResponse.Errors))
            End If

            Return eveResponse.ResponseData
        End Function

#End Region

#Region "CharacterInfo"

        ''' <summary>
        ''' Makes no access-mask check, so it sends the request even when key info is supplied. It
        ''' takes no cacheRoot and passes Nothing for it, unlike GetCharacterInfoAsync.
        ''' </summary>
        Public Async Function GetCharacterInfoAsyncResponse(Optional raiseEvents As Boolean = False) As Task(Of EveResponse(Of CharacterInfo))
            Dim path As String = GenerateQueryString(_apiKey, $"characterID={_characterId}")
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterInfo, relativeUrl)
            Dim uri As New Uri(XmlApiBaseUrl & relativeUrl & path)

            ' The full URI string, query included, is hashed on a thread-pool thread. Since
            ' characterID is part of the query, each character ID produces a different string to
            ' hash.
            Dim hash As String = Await Task.Run(Function() ComputeHash(uri.ToString()))
            Dim fileName As String = $"/{hash}.dat"

            ' All character info shares the fixed root /CharacterInfo instead of a key/character
            ' path, so the hashed file name is what separates entries.
            Dim eveResponse = Await GenericRequestAsync(Of EveResponse(Of CharacterInfo), CharacterInfo)(uri, True, "/CharacterInfo", Nothing, fileName).ConfigureAwait(False)

            If eveResponse.Errors.Count <> 0 AndAlso raiseEvents Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(eveResponse.Errors))
            End If

            Return eveResponse
        End Function

        ''' <summary>
        ''' Same as the Response variant, except that a caller-supplied cacheRoot reaches
        ''' GenericRequestAsync, errors always raise ErrorOccurred, and only ResponseData is
        ''' returned.
        ''' </summary>
        Public Async Function GetCharacterInfoAsync(Optional cacheRoot As String = Nothing) As Task(Of CharacterInfo)
            Dim path As String = GenerateQueryString(_apiKey, $"characterID={_characterId}")
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterInfo, relativeUrl)
            Dim uri As New Uri(XmlApiBaseUrl & relativeUrl & path)

            ' The cacheRoot is passed on; the file name comes from the URI hash.
            Dim hash As String = Await Task.Run(Function() ComputeHash(uri.ToString()))
            Dim fileName As String = $"/{hash}.dat"

            Dim eveResponse = Await GenericRequestAsync(Of EveResponse(Of CharacterInfo), CharacterInfo)(uri, True, "/CharacterInfo", cacheRoot, fileName).ConfigureAwait(False)

            If eveResponse.Errors.Count <> 0 Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(eveResponse.Errors))
            End If

            Return eveResponse.ResponseData
        End Function

#End Region

#Region "Character Contracts"

        ''' <summary>
        ''' contractId defaults to 0, which sends no contract filter. The method is gated on the
        ''' mask bit with value 67108864, which the contract items and bids methods also check.
        ''' </summary>
        Public Async Function GetCharacterContractsResponseAsync(Optional contractId As Int64 = Nothing, Optional raiseEvents As Boolean = False, Optional cacheRoot As String = Nothing) As Task(Of EveResponse(Of CharacterContracts))
            ' if the API KEY doesn't have access
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 67108864L) = 0L Then
                Return Nothing
            End If

            ' IIf yields an empty string for contractId 0 and, for example, contractID=789 for
            ' 789. CStr turns IIf's Object result back into a String.
            Dim path As String = GenerateQueryString(_apiKey, $"characterID={_characterId}", CStr(IIf(contractId = 0, String.Empty, $"contractID={contractId}")))
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterContracts, relativeUrl)
            Dim uri As New Uri(XmlApiBaseUrl & relativeUrl & path)
            ' contractId is a third path level, so each contract filter is cached separately.
            Dim rootPath As String = $"/{ApiKey.KeyId}/{_characterId}/{contractId}"

            Dim eveResponse = Await GenericRequestAsync(Of EveResponse(Of CharacterContracts), CharacterContracts)(uri, True, rootPath, cacheRoot, Nothing).ConfigureAwait(False)

            If eveResponse.Errors.Count <> 0 AndAlso raiseEvents Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(eveResponse.Errors))
            End If

            Return eveResponse
        End Function

        ''' <summary>
        ''' Data-only counterpart of GetCharacterContractsResponseAsync, with the same contractId
        ''' rule, mask bit and cache path.
        ''' </summary>
        Public Async Function GetCharacterContractsAsync(Optional contractId As Int64 = Nothing, Optional cacheRoot As String = Nothing) As Task(Of CharacterContracts)
            ' if the API KEY doesn't have access
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 67108864L) = 0L Then
                Return Nothing
            End If

            Dim path As String = GenerateQueryString(_apiKey, $"characterID={_characterId}", CStr(IIf(contractId = 0, String.Empty, $"contractID={contractId}")))
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterContracts, relativeUrl)
            Dim uri As New Uri(XmlApiBaseUrl & relativeUrl & path)
            ' Unfiltered calls land under a path ending in /0, such as /123/456/0, apart from any
            ' single-contract request.
            Dim rootPath As String = $"/{ApiKey.KeyId}/{_characterId}/{contractId}"

            Dim eveResponse = Await GenericRequestAsync(Of EveResponse(Of CharacterContracts), CharacterContracts)(uri, True, rootPath, cacheRoot, Nothing).ConfigureAwait(False)

            If eveResponse.Errors.Count <> 0 Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(eveResponse.Errors))
            End If

            Return eveResponse.ResponseData
        End Function

#End Region

#Region "Character Contract Items"

        ''' <summary>
        ''' contractId is required here and is always sent, with no zero check, so passing 0 sends
        ''' contractID=0.
        ''' </summary>
        Public Async Function GetCharacterContractItemsResponseAsync(contractId As Int64, Optional raiseEvents As Boolean = False, Optional cacheRoot As String = Nothing) As Task(Of EveResponse(Of CharacterContractItems))
            ' if the API KEY doesn't have access
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 67108864L) = 0L Then
                Return Nothing
            End If

            ' Unlike the contracts list, the contract ID is passed directly as a second pair,
            ' without the IIf choice.
            Dim path As String = GenerateQueryString(_apiKey, $"characterID={_characterId}", $"contractID={contractId}")
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterContractItems, relativeUrl)
            Dim uri As New Uri(XmlApiBaseUrl & relativeUrl & path)
            ' Items are cached per contract, for example /123/456/789, which is the same root path
            ' the contracts list uses when filtered to contract 789.
            Dim rootPath As String = $"/{ApiKey.KeyId}/{_characterId}/{contractId}"

            Dim eveResponse = Await GenericRequestAsync(Of EveResponse(Of CharacterContractItems), CharacterContractItems)(uri, True, rootPath, cacheRoot, Nothing).ConfigureAwait(False)

            If eveResponse.Errors.Count <> 0 AndAlso raiseEvents Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(eveResponse.Errors))
            End If

            Return eveResponse
        End Function

        ''' <summary>
        ''' Data-only counterpart of GetCharacterContractItemsResponseAsync. It returns Nothing when
        ''' the contract mask bit is clear, and otherwise returns ResponseData after raising
        ''' ErrorOccurred on errors.
        ''' </summary>
        Public Async Function GetCharacterContractItemsAsync(contractId As Int64, Optional cacheRoot As String = Nothing) As Task(Of CharacterContractItems)
            ' if the API KEY doesn't have access
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 67108864L) = 0L Then
                Return Nothing
            End If

            Dim path As String = GenerateQueryString(_apiKey, $"characterID={_characterId}", $"contractID={contractId}")
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterContractItems, relativeUrl)
            Dim uri As New Uri(XmlApiBaseUrl & relativeUrl & path)
            Dim rootPath As String = $"/{ApiKey.KeyId}/{_characterId}/{contractId}"

            Dim eveResponse = Await GenericRequestAsync(Of EveResponse(Of CharacterContractItems), CharacterContractItems)(uri, True, rootPath, cacheRoot, Nothing).ConfigureAwait(False)

            If eveResponse.Errors.Count <> 0 Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(eveResponse.Errors))
            End If

            Return eveResponse.ResponseData
        End Function

#End Region

#Region "Character Contract Bids"

        ''' <summary>
        ''' Uses the same contract mask bit as contracts and items but takes no contract ID, so only
        ''' characterID is sent in the query.
        ''' </summary>
        Public Async Function GetCharacterContractBidsResponseAsync(Optional raiseEvents As Boolean = False, Optional cacheRoot As String = Nothing) As Task(Of EveResponse(Of CharacterContractBids))
            ' if the API KEY doesn't have access
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 67108864L) = 0L Then
                Return Nothing
            End If

            Dim path As String = GenerateQueryString(_apiKey, $"characterID={_characterId}")
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterContractBids, relativeUrl)
            Dim uri As New Uri(XmlApiBaseUrl & relativeUrl & path)
            ' A two-level cache root, key then character, since this request carries no contract
            ' filter.
            Dim rootPath As String = $"/{ApiKey.KeyId}/{_characterId}"

            Dim eveResponse = Await GenericRequestAsync(Of EveResponse(Of CharacterContractBids), CharacterContractBids)(uri, True, rootPath, cacheRoot, Nothing).ConfigureAwait(False)

            If eveResponse.Errors.Count <> 0 AndAlso raiseEvents Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(eveResponse.Errors))
            End If

            Return eveResponse
        End Function

        ''' <summary>
        ''' Data-only counterpart of GetCharacterContractBidsResponseAsync. It returns Nothing when
        ''' the contract mask bit is clear, and otherwise returns ResponseData after errors raise
        ''' ErrorOccurred.
        ''' </summary>
        Public Async Function GetCharacterContractBidsAsync(Optional cacheRoot As String = Nothing) As Task(Of CharacterContractBids)
            ' if the API KEY doesn't have access
            If _apiKeyInfo IsNot Nothing AndAlso (_apiKeyInfo.AccessMask And 67108864L) = 0L Then
                Return Nothing
            End If

            Dim path As String = GenerateQueryString(_apiKey, $"characterID={_characterId}")
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.CharacterContractBids, relativeUrl)
            Dim uri As New Uri(XmlApiBaseUrl & relativeUrl & path)
            Dim rootPath As String = $"/{ApiKey.KeyId}/{_characterId}"

            Dim eveResponse = Await GenericRequestAsync(Of EveResponse(Of CharacterContractBids), CharacterContractBids)(uri, True, rootPath, cacheRoot, Nothing).ConfigureAwait(False)

            If eveResponse.Errors.Count <> 0 Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(eveResponse.Errors))
            End If

            Return eveResponse.ResponseData
        End Function

#End Region


#End Region

    End Class

End Namespace
