' Wraps requests to the public CREST web API in typed calls that report failures as error lists
' rather than as exceptions. GetGenericCrestResponseAsync is the single path for every call. It
' checks the requested entity type against the media-type table and takes the request URI either
' directly or from a parameter object. It then hands off to GenericCrestRequestAsync with the
' cache location and the media type. Each entity has a ...ResponseAsync method, which returns the
' whole response and raises ErrorOccurred only when asked, and a plain method, which returns just
' the data and always raises it; industry systems and market prices first fetch the root and
' follow a link in it, so each such call makes two requests.
Imports Services.Crest.CrestModels
Imports Services.Crest.CrestModels.CrestEntityModels
Imports Services.Crest.CrestModels.CrestParameterObjects
Imports Services.EveOnline.EndPoints
Imports Services.EveOnline.ErrorEntities

Namespace Crest
    Partial Public Class CrestEndPoint
        Inherits EndPointEntity

        ''' <summary>
        ''' Media type sent for the root document; it is also the root's entry in the version table
        ''' below.
        ''' </summary>
        Protected Const _representationVersion As String = "application/vnd.ccp.eve.Api-v3+json"
        ''' <summary>
        ''' Default cache subfolder, used when a caller passes no subfolder or only whitespace.
        ''' </summary>
        Private Const _cacheSubDir = "\Crest"
        ''' <summary>
        ''' Shared by all instances and exposed read-only through RateLimit.
        ''' </summary>
        Private Shared _rateLimit As UInteger = 30
        ''' <summary>
        ''' Maps each entity type this endpoint can return to the media type requested for it. A
        ''' type missing here is rejected with SystemError(10) before any request is made, so a new
        ''' entity needs an entry here as well as a way to reach its URI.
        ''' </summary>
        Private ReadOnly _representationVersions As New Dictionary(Of Type, String) From {
            {GetType(CrestRoot), _representationVersion},
            {GetType(CrestIndustrySystems), "application/vnd.ccp.eve.IndustrySystemCollection-v1+json"},
            {GetType(CrestMarketHistory), "application/vnd.ccp.eve.MarketTypeHistoryCollection-v1+json"},
            {GetType(CrestMarketPrices), "application/vnd.ccp.eve.MarketTypePriceCollection-v1+json"}
            }

        ''' <summary>
        ''' Base for every request: the root document is fetched from it directly, and market
        ''' history paths are resolved relative to it.
        ''' </summary>
        Private _crestRootUri As New Uri("https://public-crest.eveonline.com/")

        Public Property CrestRootUri As Uri
            Get
                Return _crestRootUri
            End Get
            Set(value As Uri)
                ' Compares references, not URI text, so an equal but distinct Uri instance still
                ' replaces the stored one.
                If _crestRootUri IsNot value Then _crestRootUri = value
            End Set
        End Property

        Public Shared ReadOnly Property RateLimit As UInteger
            Get
                Return _rateLimit
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(root As String)
            ' The Uri constructor throws on a malformed or relative string, so a bad root fails
            ' here rather than at request time.
            _crestRootUri = New Uri(root)
        End Sub

        Public Sub New(root As Uri)
            ' Stored as given; a Nothing root makes every root lookup below come back with
            ' SystemError(12), because neither a uri nor parameters reach the generic method.
            _crestRootUri = root
        End Sub

        Private Function IsTypeImplemented(Of T)() As Boolean
            ' Keyed on the exact type, so a subclass of a listed entity does not count as
            ' implemented.
            Return _representationVersions.ContainsKey(GetType(T))
        End Function

        ''' <summary>
        ''' Returns Nothing when the parameters cannot produce a URI, and the caller turns that into
        ''' SystemError(12).
        ''' </summary>
        Private Function GetGenericUri(Of T As {New, CrestEntity})(Optional p As Object = Nothing) As Uri

            ' Without parameters no URI is built for any type, so the CrestRoot case below is
            ' reached only when some non-null object is passed.
            If p Is Nothing Then Return Nothing

            Select Case GetType(T)
                Case GetType(CrestRoot)
                    Return _crestRootUri
                Case GetType(CrestMarketHistory)
                    ' TryCast gives Nothing for a parameter object of the wrong type instead of
                    ' throwing.
                    Dim parameters As CrestMarketHistoryParameters = TryCast(p, CrestMarketHistoryParameters)
                    If parameters Is Nothing Then Return Nothing
                    ' The relative path is resolved against the root: region 10000002 and type 34
                    ' give market/10000002/types/34/history/ under it. If the root had a path
                    ' without a trailing slash, Uri resolution would replace that last segment
                    ' instead of appending.
                    Return New Uri(_crestRootUri, $"market/{parameters.RegionId}/types/{parameters.TypeId}/history/")
                Case Else
                    ' Industry systems and market prices have no parameter-based URI; they are
                    ' reached only through links in the root document.
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Validation failures come back as a response carrying a SystemError list, not as an
        ''' exception. The checks run in a fixed order: entity type, then URI, then the request
        ''' itself.
        ''' </summary>
        Public Async Function GetGenericCrestResponseAsync(Of T As {New, CrestEntity})(uri As Uri, Optional cacheRoot As String = Nothing, Optional cacheSubDir As String = Nothing, Optional cacheFileName As String = Nothing, Optional raiseEvents As Boolean = False, Optional p As Object = Nothing) As Task(Of CrestResponse(Of T))

            'check if the type of crest entity is implemented as response
            If Not IsTypeImplemented(Of T) Then
                ' Events are optional so that wrapper methods can pass False here and raise errors
                ' themselves exactly once.
                If raiseEvents Then
                    'raise error - invalid response type
                    OnErrorOccurred(Me, New ErrorOccurredEventArgs(New List(Of ErrorEntity) _
                                                                    From {New SystemError(10)}))
                End If
                ' The type check comes first, so an unsupported type is reported even when the URI
                ' is also missing.
                Return New CrestResponse(Of T)(New List(Of ErrorEntity) From {New SystemError(10)})
            End If

            'get representation version for the crest entity specified
            Dim repVersion As String = _representationVersions(GetType(T))
            'if caching subdir is null then use default one
            If String.IsNullOrWhiteSpace(cacheSubDir) Then cacheSubDir = _cacheSubDir

            'both, the uri and the parameter are null then invalid uri
            If uri Is Nothing AndAlso p Is Nothing Then
                'handle invalid uri
                If raiseEvents Then
                    'raise error - invalid uri supplied
                    OnErrorOccurred(Me, New ErrorOccurredEventArgs(New List(Of ErrorEntity) _
                                                                    From {New SystemError(12)}))
                End If
                Return New CrestResponse(Of T)(New List(Of ErrorEntity) From {New SystemError(12)})
            End If

            ' An explicit uri wins; p is used only when uri is Nothing, so when both are passed
            ' the parameters are ignored.
            Dim reqUri As Uri

            'uri is null but we have a parameter object - build request uri
            If uri Is Nothing AndAlso p IsNot Nothing Then
                reqUri = GetGenericUri(Of T)(p)
                'if the uriis still null then parameters of the object are incorrect/insufficient
                If reqUri Is Nothing Then
                    'handle invalid uri
                    If raiseEvents Then
                        'raise error - invalid uri supplied
                        OnErrorOccurred(Me, New ErrorOccurredEventArgs(New List(Of ErrorEntity) _
                                                                        From {New SystemError(12)}))
                    End If
                    ' Also reached when p is of a type GetGenericUri does not handle for T.
                    Return New CrestResponse(Of T)(New List(Of ErrorEntity) From {New SystemError(12)})
                End If
            Else
                reqUri = uri
            End If

            'not null then proceed
            'do the crest request
            Dim crestResp As CrestResponse(Of T) = Await GenericCrestRequestAsync(Of CrestResponse(Of T), T)(reqUri, True, cacheRoot, cacheSubDir, cacheFileName, repVersion).ConfigureAwait(False)

            'check for errors before the deserialization
            If crestResp.Errors.Count <> 0 Then
                'crest request returned errors
                If raiseEvents Then _
                    OnErrorOccurred(Me, New ErrorOccurredEventArgs(crestResp.Errors))
            End If

            'returns crest response to the caller
            Return crestResp
        End Function

        'get crest root object from the root uri
        Public Async Function GetCrestRootResponseAsync(Optional raiseEvents As Boolean = False) As Task(Of CrestResponse(Of CrestRoot))
            ' The inner call leaves raiseEvents False, so errors are raised here at most once,
            ' governed by this method's own flag.
            Dim rootResp As CrestResponse(Of CrestRoot) = Await GetGenericCrestResponseAsync(Of CrestRoot)(_crestRootUri).ConfigureAwait(False)

            'check for errors before the deserialization
            If rootResp.Errors.Count <> 0 Then
                'crest request returned errors
                If raiseEvents Then _
                    OnErrorOccurred(Me, New ErrorOccurredEventArgs(rootResp.Errors))
            End If

            'returns crest response to the caller
            Return rootResp
        End Function

        'overload for async calls
        Public Async Function GetCrestRootAsync() As Task(Of CrestRoot)
            Dim rootResp As CrestResponse(Of CrestRoot) = Await GetGenericCrestResponseAsync(Of CrestRoot)(_crestRootUri).ConfigureAwait(False)

            ' This form always raises ErrorOccurred on failure, because its caller receives only
            ' the data and has no other way to see the errors.
            If rootResp.Errors.Count <> 0 Then
                'crest request returned errors
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(rootResp.Errors))
            End If

            'return response data (crest root)
            Return rootResp.ResponseData
        End Function

        'get industry systems object from the server
        Public Async Function GetIndustrySystemsResponseAsync(Optional raiseEvents As Boolean = False) As Task(Of CrestResponse(Of CrestIndustrySystems))
            ' First request: the root document, which holds the link to the industry systems
            ' collection.
            Dim rootResp As CrestResponse(Of CrestRoot) = Await GetGenericCrestResponseAsync(Of CrestRoot)(_crestRootUri).ConfigureAwait(False)

            If rootResp.Errors.Count <> 0 Then
                If raiseEvents Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(rootResp.Errors))
            End If

            'if errors or no response data, return failure
            If rootResp.Errors.Count <> 0 OrElse rootResp.ResponseData Is Nothing Then Return New CrestResponse(Of CrestIndustrySystems)(rootResp.Errors)

            ' Follows the link from the root rather than a fixed path. When the root failed, the
            ' method returned above with a new response carrying the root's error list; that list
            ' is empty when only the data was missing.
            Dim industrySystemsResp As CrestResponse(Of CrestIndustrySystems) = Await GetGenericCrestResponseAsync(Of CrestIndustrySystems)(rootResp.ResponseData.Industry.Systems.Uri).ConfigureAwait(False)

            If industrySystemsResp.Errors.Count <> 0 AndAlso raiseEvents Then _
                 OnErrorOccurred(Me, New ErrorOccurredEventArgs(industrySystemsResp.Errors))

            Return industrySystemsResp
        End Function

        'overload for async calls
        Public Async Function GetIndustrySystemsAsync() As Task(Of CrestIndustrySystems)
            Dim rootResp As CrestResponse(Of CrestRoot) = Await GetGenericCrestResponseAsync(Of CrestRoot)(_crestRootUri).ConfigureAwait(False)

            If rootResp.Errors.Count <> 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(rootResp.Errors))

            'if errors or no response data, return failure
            If rootResp.Errors.Count <> 0 OrElse rootResp.ResponseData Is Nothing Then Return Nothing

            ' Reached only when the root request succeeded with data; a failed root gives Nothing
            ' to the caller of this form.
            Dim industrySystemsResp As CrestResponse(Of CrestIndustrySystems) = Await GetGenericCrestResponseAsync(Of CrestIndustrySystems)(rootResp.ResponseData.Industry.Systems.Uri).ConfigureAwait(False)

            If industrySystemsResp.Errors.Count <> 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(industrySystemsResp.Errors))

            Return industrySystemsResp.ResponseData
        End Function

        Public Async Function GetMarketHistoryResponseAsync(regionId As Long, typeId As Long, Optional raiseEvents As Boolean = False) As Task(Of CrestResponse(Of CrestMarketHistory))
            ' Caches under "\Crest\MarketHistory" with one file per pair, e.g. region 10000002 and
            ' type 34 give "\10000002 - 34.dat". No uri is passed, so the generic method builds it
            ' from the parameter object, which receives the type id first and the region id
            ' second.
            Dim marketHistoryResp As CrestResponse(Of CrestMarketHistory) = Await GetGenericCrestResponseAsync(Of CrestMarketHistory)(Nothing, Nothing, "\Crest\MarketHistory", $"\{regionId} - {typeId}.dat", False, New CrestMarketHistoryParameters(typeId, regionId)).ConfigureAwait(False)

            ' The inner call has raiseEvents False, so this is the only place history errors are
            ' raised.
            If marketHistoryResp.Errors.Count <> 0 AndAlso raiseEvents Then _
                 OnErrorOccurred(Me, New ErrorOccurredEventArgs(marketHistoryResp.Errors))

            Return marketHistoryResp
        End Function

        'overload for async calls
        Public Async Function GetMarketHistoryAsync(regionId As Long, typeId As Long) As Task(Of CrestMarketHistory)
            ' Uses the same cache subfolder and file name as GetMarketHistoryResponseAsync, so
            ' both forms point at one cache entry per region and type.
            Dim marketHistoryResp As CrestResponse(Of CrestMarketHistory) = Await GetGenericCrestResponseAsync(Of CrestMarketHistory)(Nothing, Nothing, "\Crest\MarketHistory", $"\{regionId} - {typeId}.dat", False, New CrestMarketHistoryParameters(typeId, regionId)).ConfigureAwait(False)

            ' Always raised, as in the other data-only forms.
            If marketHistoryResp.Errors.Count <> 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(marketHistoryResp.Errors))

            Return marketHistoryResp.ResponseData
        End Function

        'get market prices object from the server
        Public Async Function GetMarketPricesResponseAsync(Optional raiseEvents As Boolean = False) As Task(Of CrestResponse(Of CrestMarketPrices))
            ' Like industry systems, prices take two requests: the root first, then its market
            ' prices link.
            Dim rootResp As CrestResponse(Of CrestRoot) = Await GetGenericCrestResponseAsync(Of CrestRoot)(_crestRootUri).ConfigureAwait(False)

            If rootResp.Errors.Count <> 0 Then
                If raiseEvents Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(rootResp.Errors))
            End If

            'if errors or no response data, return failure
            If rootResp.Errors.Count <> 0 OrElse rootResp.ResponseData Is Nothing Then Return New CrestResponse(Of CrestMarketPrices)(rootResp.Errors)

            ' Reached only when the root returned data without errors.
            Dim marketPricesResp As CrestResponse(Of CrestMarketPrices) = Await GetGenericCrestResponseAsync(Of CrestMarketPrices)(rootResp.ResponseData.MarketPrices.Uri).ConfigureAwait(False)

            If marketPricesResp.Errors.Count <> 0 AndAlso raiseEvents Then _
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(marketPricesResp.Errors))

            Return marketPricesResp
        End Function

        'overload for async calls
        Public Async Function GetMarketPricesAsync() As Task(Of CrestMarketPrices)
            Dim rootResp As CrestResponse(Of CrestRoot) = Await GetGenericCrestResponseAsync(Of CrestRoot)(_crestRootUri).ConfigureAwait(False)

            ' Root errors are always raised here; when they occur, the caller receives Nothing.
            If rootResp.Errors.Count <> 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(rootResp.Errors))

            'if errors or no response data, return failure
            If rootResp.Errors.Count <> 0 OrElse rootResp.ResponseData Is Nothing Then Return Nothing

            Dim marketPricesResp As CrestResponse(Of CrestMarketPrices) = Await GetGenericCrestResponseAsync(Of CrestMarketPrices)(rootResp.ResponseData.MarketPrices.Uri).ConfigureAwait(False)

            ' Second-request errors are raised as well, and whatever ResponseData holds is still
            ' returned.
            If marketPricesResp.Errors.Count <> 0 Then OnErrorOccurred(Me, New ErrorOccurredEventArgs(marketPricesResp.Errors))

            Return marketPricesResp.ResponseData
        End Function

    End Class
End Namespace
