Imports Services.EveOnline.DataEntities.Account
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Responses

Namespace EveOnline.EndPoints
    ''' <summary>
    ''' Serializable client bound to one API key. The key is fixed at construction, and every
    ''' request on this instance uses it. Each query comes in two forms. The ...ResponseAsync form
    ''' returns the whole response and raises errors only when asked. The plain ...Async form
    ''' returns only the data and always raises errors.
    ''' </summary>
    <Serializable>
    Public Class ApiEndPoint
        Inherits EndPointEntity

        ''' <summary>
        ''' Our API Key
        ''' </summary>
        Protected ReadOnly _apiKey As ApiKey

        Public ReadOnly Property ApiKey As ApiKey
            Get
                Return _apiKey
            End Get
        End Property


        ''' <summary>
        ''' No checks are made on keyId or vCode here; they go into ApiKey as given.
        ''' </summary>
        Public Sub New(keyId As Integer, vCode As String)
            _apiKey = New ApiKey(keyId, vCode)
        End Sub

        ''' <summary>
        '''     Returns the valid/invalid status of an Account
        ''' </summary>
        ''' <param name="raiseEvents">Set to true to raise events if errors occur</param>
        ''' <param name="cacheRoot">A root folder to look for a file cache</param>
        ''' <returns>Full response, with error information and the requested DataEntity</returns>
        Public Async Function GetAccountStatusResponseAsync(Optional raiseEvents As Boolean = False,
            Optional cacheRoot As String = Nothing) _
            As Task(Of EveResponse(Of AccountStatus))
            Dim accountStatusResponse As EveResponse(Of AccountStatus)
            Dim queryString As String = GenerateQueryString(_apiKey, Nothing)
            Dim accountStatusRelativeUrl As String = String.Empty
            ' TryGetValue overwrites the String.Empty start value. With no entry for the type, the
            ' path becomes Nothing, which & joins as an empty string, leaving only the host and
            ' the query string.
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.AccountStatus, accountStatusRelativeUrl)
            ' The host is the same for every call; only the path from the dictionary and the query
            ' string vary.
            Dim accountStatusUri As New Uri(XmlApiBaseUrl & accountStatusRelativeUrl & queryString)
            ' "/" & KeyId turns key 12345 into "/12345". ConfigureAwait(False) lets the rest of
            ' this method, including the error event, run on a thread-pool thread, so listeners
            ' that touch UI must marshal themselves.
            accountStatusResponse =
                Await _
                    GenericRequestAsync(Of EveResponse(Of AccountStatus), AccountStatus)(accountStatusUri, True,
                        "/" & ApiKey.KeyId, cacheRoot, Nothing).ConfigureAwait(False)
            ' Errors must not be Nothing here, or Count throws. The errors stay in the returned
            ' response either way; the event is only an extra notice when raiseEvents is True.
            If accountStatusResponse.Errors.Count <> 0 AndAlso raiseEvents Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(accountStatusResponse.Errors))
            End If
            Return accountStatusResponse
        End Function

        ''' <summary>
        '''     Returns the valid/invalid status of an Account
        ''' </summary>
        ''' <param name="cacheRoot">A root folder to look for a file cache</param>
        ''' <returns>DataEntity</returns>
        Public Async Function GetAccountStatusAsync(Optional cacheRoot As String = Nothing) As _
            Task(Of AccountStatus)
            Dim accountStatusResponse As EveResponse(Of AccountStatus)
            Dim queryString As String = GenerateQueryString(_apiKey, Nothing)
            Dim accountStatusRelativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.AccountStatus, accountStatusRelativeUrl)
            Dim accountStatusUri As New Uri(XmlApiBaseUrl & accountStatusRelativeUrl & queryString)
            accountStatusResponse =
                Await _
                    GenericRequestAsync(Of EveResponse(Of AccountStatus), AccountStatus)(accountStatusUri, True,
                        "/" & ApiKey.KeyId, cacheRoot, Nothing).ConfigureAwait(False)
            ' Errors are always raised here because the caller receives only ResponseData and
            ' could not see them otherwise.
            If accountStatusResponse.Errors.Count <> 0 Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(accountStatusResponse.Errors))
            End If
            ' ResponseData is returned even when Errors is non-empty, so a returned value is no
            ' proof that the call succeeded.
            Return accountStatusResponse.ResponseData
        End Function


        ''' <summary>
        '''     Returns metadata regarding current API key
        ''' </summary>
        ''' <param name="raiseEvents">Set to true to raise events if errors occur</param>
        ''' <param name="cacheRoot">A root folder to look for a file cache</param>
        ''' <returns>Full response, with error information and the requested DataEntity</returns>
        Public Async Function GetApiKeyInfoResponseAsync(Optional raiseEvents As Boolean = False,
            Optional cacheRoot As String = Nothing) _
            As Task(Of EveResponse(Of ApiKeyInfo))
            Dim apiKeyInfoResponse As EveResponse(Of ApiKeyInfo)
            Dim queryString As String = GenerateQueryString(_apiKey, Nothing)
            Dim apiKeyInfoRelativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.ApiKeyInfo, apiKeyInfoRelativeUrl)
            Dim apiKeyInfoUri As New Uri(XmlApiBaseUrl & apiKeyInfoRelativeUrl & queryString)
            apiKeyInfoResponse =
                Await _
                    GenericRequestAsync(Of EveResponse(Of ApiKeyInfo), ApiKeyInfo)(apiKeyInfoUri, True,
                        "/" & ApiKey.KeyId, cacheRoot, Nothing).ConfigureAwait(False)
            ' Raised only when asked; the full response still carries the errors.
            If apiKeyInfoResponse.Errors.Count <> 0 AndAlso raiseEvents Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(apiKeyInfoResponse.Errors))
            End If
            Return apiKeyInfoResponse
        End Function

        ''' <summary>
        '''     Returns metadata regarding current API key
        ''' </summary>
        ''' <param name="cacheRoot">A root folder to look for a file cache</param>
        ''' <returns>DataEntity</returns>
        Public Async Function GetApiKeyInfoAsync(Optional cacheRoot As String = Nothing) As Task(Of ApiKeyInfo)
            Dim apiKeyInfoResponse As EveResponse(Of ApiKeyInfo)
            Dim queryString As String = GenerateQueryString(_apiKey, Nothing)
            Dim apiKeyInfoRelativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.ApiKeyInfo, apiKeyInfoRelativeUrl)
            Dim apiKeyInfoUri As New Uri(XmlApiBaseUrl & apiKeyInfoRelativeUrl & queryString)
            apiKeyInfoResponse =
                Await _
                    GenericRequestAsync(Of EveResponse(Of ApiKeyInfo), ApiKeyInfo)(apiKeyInfoUri, True,
                        "/" & ApiKey.KeyId, cacheRoot, Nothing).ConfigureAwait(False)
            ' Always raised, since only ResponseData leaves this method.
            If apiKeyInfoResponse.Errors.Count <> 0 Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(apiKeyInfoResponse.Errors))
            End If
            Return apiKeyInfoResponse.ResponseData
        End Function

        ''' <summary>
        '''     Returns list of Characters and corporations associated with the account on the API Key
        ''' </summary>
        ''' <param name="raiseEvents">Set to true to raise events if errors occur</param>
        ''' <param name="cacheRoot">A root folder to look for a file cache</param>
        ''' <returns>Full response, with error information and the requested DataEntity</returns>
        Public Async Function GetCharacterListResponseAsync(Optional raiseEvents As Boolean = False,
            Optional cacheRoot As String = Nothing) _
            As Task(Of EveResponse(Of ApiCharacterList))
            Dim characterListResponse As EveResponse(Of ApiCharacterList)
            Dim queryString As String = GenerateQueryString(_apiKey, Nothing)
            Dim characterListRelativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.ApiCharacterList, characterListRelativeUrl)
            Dim characterListUri As New Uri(XmlApiBaseUrl & characterListRelativeUrl & queryString)
            characterListResponse =
                Await _
                    GenericRequestAsync(Of EveResponse(Of ApiCharacterList), ApiCharacterList)(characterListUri, True,
                        "/" & ApiKey.KeyId, cacheRoot, Nothing).ConfigureAwait(False)
            ' Raised only when asked; the full response still carries the errors.
            If characterListResponse.Errors.Count <> 0 AndAlso raiseEvents Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(characterListResponse.Errors))
            End If
            Return characterListResponse
        End Function

        ''' <summary>
        '''     Returns list of Characters and corporations associated with the account on the API Key
        ''' </summary>
        ''' <param name="cacheRoot">A root folder to look for a file cache</param>
        ''' <returns>DataEntity</returns>
        Public Async Function GetCharacterListAsync(Optional cacheRoot As String = Nothing) _
            As Task(Of ApiCharacterList)
            Dim characterListResponse As EveResponse(Of ApiCharacterList)
            Dim queryString As String = GenerateQueryString(_apiKey, Nothing)
            Dim characterListRelativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.ApiCharacterList, characterListRelativeUrl)
            Dim characterListUri As New Uri(XmlApiBaseUrl & characterListRelativeUrl & queryString)
            characterListResponse =
                Await _
                    GenericRequestAsync(Of EveResponse(Of ApiCharacterList), ApiCharacterList)(characterListUri, True,
                        "/" & ApiKey.KeyId, cacheRoot, Nothing).ConfigureAwait(False)
            ' Always raised, since only ResponseData leaves this method.
            If characterListResponse.Errors.Count <> 0 Then
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(characterListResponse.Errors))
            End If
            Return characterListResponse.ResponseData
        End Function
    End Class
End Namespace
