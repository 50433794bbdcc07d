' Base class for the endpoint classes that fetch data from the XML API, the market statistics
' service, CREST and the image server. The two generic request methods follow the same path:
' return valid cached data if caching is on, otherwise send an HTTP request, turn failures into
' ErrorEntity entries, then fall back to stale cached data, store the errors, or parse the body
' into the typed response. Most failures come back as entries in the response's error list rather
' than as exceptions. Helper methods build query strings that subclasses append to a base address
' plus a path from the relative URL table.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Services.Crest
Imports Services.Crest.CrestModels
Imports Services.EveCentral
Imports Services.EveOnline.ErrorEntities
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports Services.EveOnline.Responses
Imports System.Threading.Tasks
Imports System.Xml
Imports Services.EveOnline.DataEntities

Namespace EveOnline.EndPoints
    <Serializable()>
    Public MustInherit Class EndPointEntity

#Region "Constants"
        Protected Const _baseUrl As String = "https://api.eveonline.com"
        Protected Const _eveCentralBaseUrl = "http://api.eve-central.com/api"
        Protected Const _imagesBaseUrl = "https://imageserver.eveonline.com"
        Protected Const _zKillBoardBaseUrl = "https://zkillboard.com/api"
#End Region

#Region "Settings"
        ''' <summary>
        ''' Base address of the XML API, used by every XML API call. The real one unless a run points
        ''' it elsewhere.
        ''' </summary>
        Public Shared Property XmlApiBaseUrl As String = _baseUrl
        ''' <summary>
        ''' Base address of the market statistics service.
        ''' </summary>
        Public Shared Property MarketStatisticsBaseUrl As String = _eveCentralBaseUrl
        ''' <summary>
        ''' Base address of the image server.
        ''' </summary>
        Public Shared Property ImageServerBaseUrl As String = _imagesBaseUrl
#End Region

#Region "Data"
        ''' <summary>
        ''' Maps each data type to the path appended to a base address. MarketStatisticsList uses
        ''' "/marketstat", which belongs under the market statistics base rather than the XML API
        ''' base. Each instance builds its own copy of this table.
        ''' </summary>
        Protected _relativeUrlDictionary As Dictionary(Of DataEntityTypes, String) = New Dictionary(Of DataEntityTypes, String) From {
        {DataEntityTypes.AccountStatus, "/account/AccountStatus.xml.aspx"},
        {DataEntityTypes.ApiKeyInfo, "/account/APIKeyInfo.xml.aspx"},
        {DataEntityTypes.ApiCharacterList, "/account/Characters.xml.aspx"},
        {DataEntityTypes.CharacterSheet, "/char/CharacterSheet.xml.aspx"},
        {DataEntityTypes.MarketOrders, "/char/MarketOrders.xml.aspx"},
        {DataEntityTypes.ContainerLogs, "/corp/ContainerLog.xml.aspx"},
        {DataEntityTypes.CorporationLocations, "/corp/Locations.xml.aspx"},
        {DataEntityTypes.CorporationAssets, "/corp/AssetList.xml.aspx"},
        {DataEntityTypes.CharacterContracts, "/char/Contracts.xml.aspx"},
        {DataEntityTypes.CorporationContracts, "/corp/Contracts.xml.aspx"},
        {DataEntityTypes.CharacterContractItems, "/char/ContractItems.xml.aspx"},
        {DataEntityTypes.CorporationContractItems, "/corp/ContractItems.xml.aspx"},
        {DataEntityTypes.CharacterContractBids, "/char/ContractBids.xml.aspx"},
        {DataEntityTypes.CorporationContractBids, "/corp/ContractBids.xml.aspx"},
        {DataEntityTypes.ConquerableStations, "/eve/ConquerableStationList.xml.aspx"},
        {DataEntityTypes.CharacterIds, "/eve/CharacterID.xml.aspx"},
        {DataEntityTypes.OwnerIds, "/eve/OwnerID.xml.aspx"},
        {DataEntityTypes.CharacterNames, "/eve/CharacterName.xml.aspx"},
        {DataEntityTypes.ServerStatus, "/server/ServerStatus.xml.aspx"},
        {DataEntityTypes.CharacterInfo, "/eve/CharacterInfo.xml.aspx"},
        {DataEntityTypes.MarketStatisticsList, "/marketstat"}}

        ''' <summary>
        ''' Sent as the Content-Type header on XML API requests only; CREST requests do not set it.
        ''' </summary>
        Protected Const _contentType As String = "application/x-www-form-urlencoded"
        ''' <summary>
        ''' Sent as the User-Agent header on both XML API and CREST requests.
        ''' </summary>
        Protected Const _usrAgent As String = ""

        ''' <summary>
        ''' Reads the digits after "max-age=" in a Cache-Control header. For "public, max-age=300"
        ''' the maxAge group is "300". Callers look the pattern up by the exact key "MaxAgePattern";
        ''' any other key throws KeyNotFoundException.
        ''' </summary>
        Private ReadOnly _patternsTable As Dictionary(Of String, Regex) = New Dictionary(Of String, Regex) From {
        {"MaxAgePattern", New Regex("max-age=(?<maxAge>\d+)", RegexOptions.Compiled)}}
#End Region


#Region "Events"
        ''' <summary>
        ''' Overridable so subclasses can act before or instead of raising the event; RaiseEvent
        ''' does nothing when no handler is attached.
        ''' </summary>
        Protected Overridable Sub OnErrorOccurred(sender As EndPointEntity, e As ErrorOccurredEventArgs)
            RaiseEvent ErrorOccurred(sender, e)
        End Sub


        Public Event ErrorOccurred(sender As EndPointEntity, e As ErrorOccurredEventArgs)
#End Region


#Region "Methods"

        ''' <summary>
        ''' Builds "?keyID=..&amp;vCode=.." when a key is given, then appends each non-blank
        ''' argument with "&amp;". With no key, the first argument is appended without "&amp;". For
        ''' example, no key and args {"ids=1", "x=2"} gives "?ids=1&amp;x=2", and no key with no
        ''' args gives just "?". Arguments are inserted exactly as given, so they must already be in
        ''' name=value form.
        ''' </summary>
        Protected Function GenerateQueryString(ByRef apiKey As ApiKey, ParamArray args As String()) As String
            Dim queryString As String = "?"
            If Not apiKey Is Nothing Then
                queryString &= String.Format("keyID={0}&vCode={1}", apiKey.KeyId.ToString(), apiKey.VerCode)
            End If

            If Not args Is Nothing Then
                For i = 0 To args.Count - 1
                    ' Without a key, the first argument needs no separator and is added even if
                    ' blank. Later blank arguments are skipped.
                    If apiKey Is Nothing AndAlso i = 0 Then queryString &= args(i) : Continue For
                    If Not String.IsNullOrWhiteSpace(args(i)) Then
                        queryString &= "&" & args(i)
                    End If
                Next
            End If
            Return queryString
        End Function

        ''' <summary>
        ''' Produces "?identifier=" followed by the arguments joined with commas. For example,
        ''' "typeid" with {"34", "35"} gives "?typeid=34,35". Nothing or an empty array leaves
        ''' "?typeid=". Blank entries are kept, so they show up as empty items between commas.
        ''' </summary>
        Protected Function GenerateCommaSeparatedQueryString(identifier As String, Optional args As String() = Nothing) As String
            Dim queryString As String = "?" & identifier & "="
            If Not args Is Nothing Then
                For i = 0 To args.Count - 1
                    If i = 0 Then
                        queryString &= args(i)
                    Else
                        queryString &= "," & args(i)
                    End If
                Next
            End If
            Return queryString
        End Function

        ''' <summary>
        ''' Same as the String overload, but each Long is turned into text by the &amp; operator.
        ''' For example, {34, 35} gives "?id=34,35".
        ''' </summary>
        Protected Function GenerateCommaSeparatedQueryString(identifier As String, Optional args As Long() = Nothing) As String
            Dim queryString As String = "?" & identifier & "="
            If Not args Is Nothing Then
                For i = 0 To args.Count - 1
                    If i = 0 Then
                        queryString &= args(i)
                    Else
                        queryString &= "," & args(i)
                    End If
                Next
            End If
            Return queryString
        End Function

        ''' <summary>
        ''' Returns the SHA-256 of the UTF-8 bytes of str as uppercase hex with no separators.
        ''' BitConverter gives "AB-CD-..", and removing the dashes leaves 64 characters for the
        ''' 32-byte hash.
        ''' </summary>
        Protected Function ComputeHash(str As String) As String
            Dim result = Encoding.UTF8.GetBytes(str)
            Dim sha256 = New SHA256Managed()
            Dim hash = sha256.ComputeHash(result)
            Return BitConverter.ToString(hash).Replace("-", String.Empty)
        End Function
#End Region

#Region "Request Methods"

        ''' <summary>
        ''' XML API and market statistics request. Note that the cache arguments are passed to
        ''' CacheStore in the order subdir, root, file name, which differs from the CREST method.
        ''' The error-branch returns are the same three-way choice repeated: stale cached data, the
        ''' stored error entity, or a new TU carrying the errors.
        ''' </summary>
        Protected Async Function GenericRequestAsync(Of TU As {New, ResponseBase(Of T)}, T As {New, DataEntity})(uri As Uri, Optional useCache As Boolean = True,
                                                                                  Optional cacheSubDir As String = Nothing, Optional cacheRoot As String = Nothing, Optional cacheFileName As String = Nothing) As Task(Of TU)

            Dim req = WebRequest.CreateHttp(uri)

            ' With no proxy set, the request goes straight to the host instead of through a
            ' configured proxy.
            req.Proxy = Nothing
            req.ContentType = _contentType
            req.UserAgent = _usrAgent

            'Initialize a cachestore instance in case the option is chosen
            Dim cache As CacheStore(Of TU, T) = Nothing
            ' When useCache is False, cache stays Nothing; later steps check useCache or IsNot
            ' Nothing before touching it.
            If useCache Then
                cache = New CacheStore(Of TU, T)(cacheSubDir, cacheRoot, cacheFileName)

                'If cache is valid, load from cache and return cached data
                If cache.IsCacheValid Then
                    ' Marks the cached entity so callers can tell it came from a valid cache
                    ' rather than the network.
                    cache.CurrentCacheData._Source = ResponseSource.CacheValid
                    Return cache.CurrentCacheData

                End If
            End If

            'prepare variables for webresponse parsing results
            Dim data As String = String.Empty
            Dim errorList = New List(Of ErrorEntity)()

            Try
                ' GetResponseAsync throws WebException for non-success status codes, so error
                ' bodies are read in the handler below. ConfigureAwait(False) keeps the
                ' continuation off the caller's context.
                Using webResponse As HttpWebResponse = CType(Await req.GetResponseAsync().ConfigureAwait(False), HttpWebResponse),
                    objStream As StreamReader = New StreamReader(webResponse.GetResponseStream())
                    data = Await objStream.ReadToEndAsync().ConfigureAwait(False)
                End Using
            Catch ex As WebException

                'Check if web response is empty, which will usually be the case if server doesn't reply at all
                If ex.Response Is Nothing Then
                    ' No response at all: the error is recorded and the jump skips reading a body.
                    ' data stays empty, so the empty-response check below also adds its own code 5
                    ' error.
                    errorList.Add(New SystemError(3, ex.Message))
                    GoTo proceed
                End If

                Try
                    'Read out WebResponse message
                    Using sr As StreamReader = New StreamReader(ex.Response.GetResponseStream())
                        ' The error body is kept in data, so the XML validity check below also
                        ' runs on it.
                        data = sr.ReadToEnd()
                    End Using

                    ' The type test is exact, so only TU equal to EveResponse(Of T) or
                    ' EveCentralResponse(Of T) turns the body into an error entry. Other TU types
                    ' add nothing here.
                    Try
                        'Check if TU is an EveResponse type
                        If GetType(TU) = GetType(EveResponse(Of T)) Then

                            'Create EveApiError from EveResponse
                            errorList.Add(New EveApiError(data))
                        ElseIf GetType(TU) = GetType(EveCentralResponse(Of T)) Then
                            errorList.Add(New EveCentralError(data))
                        End If

                    Catch parseEx As Exception
                        'WebResponse parse error
                        errorList.Add(New SystemError(2, parseEx.Message))
                    End Try
                Catch webResponseEx As Exception
                    ' Reached when the error response stream itself cannot be read.
                    errorList.Add(New SystemError(4, webResponseEx.Message))
                End Try
            End Try

proceed:

            'Check if no response is given
            If String.IsNullOrWhiteSpace(data) Then
                'No response, throw respective error
                errorList.Add(New SystemError(5, "The returned response is empty."))

                ' Load entity from cache if chosen, else store the error response
                If useCache Then
                    ' The binary If returns LoadStaleData's result when it is not Nothing. Only
                    ' otherwise does it call StoreToCache with the errors and return that.
                    Return If(cache.LoadStaleData(errorList), cache.StoreToCache(errorList))
                End If

                'Initialize new entity
                Dim entityError = Activator.CreateInstance(Of TU)()
                entityError._Source = ResponseSource.Error
                entityError._ErrorList = errorList

                Return entityError
            End If


            '**CHECK IF RESPONSE IS VALID XML
            Try
                ' Built only to see whether data parses as XML; the helper object is then dropped.
                ' A body that fails here never reaches Parse.
                Dim xml As New XmlHelper(data)
            Catch xmlHelperEx As Exception
                ' Invalid Xml, so return default EveEntity
                errorList.Add(New SystemError(5, "The returned response is invalid xml and couldn't be parsed."))
                ' Load entity from cache if chosen, else store the error response
                If useCache Then
                    Return If(cache.LoadStaleData(errorList), cache.StoreToCache(errorList))
                End If

                'Initialize new entity
                Dim entityError = Activator.CreateInstance(Of TU)()
                entityError._Source = ResponseSource.Error
                entityError._ErrorList = errorList

                Return entityError
            End Try

            '**CHECK NON FATAL ERROR AND USE CACHED DATA IF AVAILABLE
            If errorList.Count <> 0 Then
                ' Errors from an error body that was valid XML land here. Stale cached data wins
                ' when LoadStaleData yields something, and the method then returns
                ' CurrentCacheData.
                If cache IsNot Nothing AndAlso cache.LoadStaleData(errorList) IsNot Nothing Then
                    Return cache.CurrentCacheData
                Else
                    ' Store the error response if chosen
                    If useCache Then
                        ' useCache being True guarantees cache was created above.
                        Return cache.StoreToCache(errorList)
                    End If

                    'Initialize new entity
                    Dim entityError = Activator.CreateInstance(Of TU)()
                    entityError._Source = ResponseSource.Error
                    entityError._ErrorList = errorList

                    Return entityError
                End If
            End If


            '**SUCCESSFULL RESPONSE, PARSE TO ENTITY
            Dim obj As TU = Nothing

            ' Any exception from StoreToCache or Parse is caught here, and an error entity
            ' carrying the collected errors is returned instead.
            Try
                If useCache Then
                    ' With caching on, the cache store produces the entity from the raw body and
                    ' keeps it. With caching off, a fresh TU parses the body directly.
                    obj = cache.StoreToCache(data, ResponseSource.HttpWebRequest)
                Else

                    'Initialize new entity
                    Dim singleInstance = Activator.CreateInstance(Of TU)()
                    singleInstance._Source = ResponseSource.HttpWebRequest
                    obj = singleInstance
                    ' _Source is set before Parse, so it is already in place if parsing succeeds.
                    obj.Parse(data)
                End If
            Catch xmlEx As XmlException
                ' XML parse failures are recorded with code 5 and any other exception with code 6.
                ' Either way, obj is abandoned below.
                errorList.Add(New SystemError(5, xmlEx.Message))
            Catch ex As Exception
                errorList.Add(New SystemError(6, ex.Message))
            End Try

            ' On failure the returned entity is a new TU carrying only the errors; no partially
            ' parsed data is returned.
            If errorList.Count <> 0 Then
                Dim entityError = Activator.CreateInstance(Of TU)()
                entityError._Source = ResponseSource.Error
                entityError._ErrorList = errorList

                Return entityError
            End If

            Return obj
        End Function
#End Region

#Region "Crest Methods"

        ''' <summary>
        ''' CREST variant. Cache arguments go to CrestCacheStore as root, subdir, file name. Beyond
        ''' the body, it reads the Date, X-Deprecated, X-Cache-Status, Content-Type and
        ''' Cache-Control headers and hands them to the cache store along with the data.
        ''' </summary>
        Protected Async Function GenericCrestRequestAsync(Of TU As {New, CrestResponse(Of T)}, T As {New, CrestEntity})(
                                                    uri As Uri,
                                                    Optional useCache As Boolean = True,
                                                    Optional cacheRoot As String = Nothing,
                                                    Optional cacheSubDir As String = Nothing,
                                                    Optional cacheFileName As String = Nothing,
                                                     Optional representationVersion As String = Nothing) As Task(Of TU)

            'initialize cachestore instance in case the option is chosen
            Dim cache As CrestCacheStore(Of TU, T) = Nothing
            If useCache Then
                cache = New CrestCacheStore(Of TU, T)(cacheRoot, cacheSubDir, cacheFileName)

                'If cache is valid, load from cache and return cached data
                If cache.IsCacheValid Then
                    cache.CurrentCacheData._Source = ResponseSource.CacheValid
                    Return cache.CurrentCacheData
                End If
            End If

            '****GET FROM CREST****
            Dim req = WebRequest.CreateHttp(uri)
            req.Proxy = Nothing
            ' The representation version is the media type asked for.
            req.Accept = representationVersion
            req.UserAgent = _usrAgent

            'Prepare variables to store WebResponse data
            Dim data As String = String.Empty
            Dim errorList = New List(Of ErrorEntity)()

            ' These defaults (False, DateTime default, empty strings, 0) are what get stored when
            ' the matching headers are absent.
            Dim isDeprecated As Boolean
            Dim responseCacheOption = String.Empty 'hit miss
            Dim responseDate As DateTime 'date
            Dim responseContentType = String.Empty
            Dim maxAge = 0

            Try
                Using webResponse As HttpWebResponse = CType(Await req.GetResponseAsync().ConfigureAwait(False), HttpWebResponse)

                    'Retrieve webResponse data
                    Using objStream As StreamReader = New StreamReader(webResponse.GetResponseStream())
                        data = Await objStream.ReadToEndAsync().ConfigureAwait(False)
                    End Using

                    'Retrieve webResponse cache options
                    Dim ddate As String = webResponse.GetResponseHeader("Date")
                    Dim deprecationCode As String = webResponse.GetResponseHeader("X-Deprecated")
                    Dim cachestatus As String = webResponse.GetResponseHeader("X-Cache-Status")
                    Dim contentType As String = webResponse.GetResponseHeader("Content-Type")
                    Dim cc = webResponse.GetResponseHeader("Cache-Control")

                    'parse responseCacheOption
                    If Not String.IsNullOrWhiteSpace(cachestatus) Then
                        responseCacheOption = cachestatus
                    End If

                    'parse responseDate
                    If Not String.IsNullOrWhiteSpace(ddate) Then
                        responseDate = DateTime.Parse(ddate)
                    End If

                    'parse deprecationCode
                    If Not String.IsNullOrWhiteSpace(deprecationCode) Then
                        ' is deprecated
                        isDeprecated = True
                    End If

                    'parse ContentType
                    If Not String.IsNullOrWhiteSpace(contentType) Then
                        ' Keeps only the media type, so "application/json; charset=utf-8" becomes
                        ' "application/json".
                        responseContentType = contentType.Split(";"c)(0)
                    End If

                    'parse maxAge
                    If Not String.IsNullOrWhiteSpace(cc) Then
                        Dim match As Match = _patternsTable("MaxAgePattern").Match(cc)
                        If match.Success Then
                            Dim maxAgeGroup = match.Groups("maxAge")
                            ' The named group is part of the pattern, so it is present whenever
                            ' the match succeeds. CInt throws if the digits exceed the Integer
                            ' range.
                            If Not maxAgeGroup Is Nothing Then
                                maxAge = CInt(maxAgeGroup.Value)
                            Else
                                maxAge = 0
                            End If
                        End If
                    End If

                End Using
            Catch ex As WebException

                'Check if response is empty, which will usually be the case if server doesn't reply at all
                If ex.Response Is Nothing Then
                    ' Same as the XML path: no body is read, and the non-empty error list sends
                    ' control into the error branch below.
                    errorList.Add(New SystemError(3, ex.Message))
                    GoTo proceed
                End If

                Try
                    'Read out WebResponse message
                    Using sr As StreamReader = New StreamReader(ex.Response.GetResponseStream())
                        data = sr.ReadToEnd()
                    End Using
                    Try
                        'Create CrestError from EveResponse
                        errorList.Add(JsonConvert.DeserializeObject(Of CrestError)(data))
                    Catch parseEx As Exception
                        'WebResponse parse error
                        errorList.Add(New SystemError(2, parseEx.Message))
                    End Try
                Catch webResponseEx As Exception
                    errorList.Add(New SystemError(4, webResponseEx.Message))
                End Try
            End Try

proceed:

            'Check if WebResponse has an error or if CrestEntity is dererecated
            If errorList.Count <> 0 OrElse (isDeprecated AndAlso useCache) Then

                ' Cachestore initialized, teiher cached data fetched from cachestore, or cachestore created to throw later
                If cache IsNot Nothing Then

                    ' If cache is valid, load from cache and apply errorlist
                    If cache.IsCrestEntityCached AndAlso Not cache.ContainsSystemErrors AndAlso cache.LoadFromCache() Then

                        'Add to errorlist if requested endpoint is deprecated
                        cache.CurrentCacheData._ErrorList = errorList
                        ' _ErrorList already points at this same list, so the code 11 entry added
                        ' here also appears on the returned cached data.
                        If isDeprecated Then
                            errorList.Add(New SystemError(11, "The requested crest endpoint has been deprecated."))
                        End If

                        ' Writes the cached entity back with the new error list before returning
                        ' it.
                        cache.StoreToCache(errorList)
                        Return cache.CurrentCacheData
                    End If
                End If

                If useCache Then
                    'Add to errorlist if requested endpoint is deprecated
                    If isDeprecated Then
                        errorList.Add(New SystemError(11, "The requested crest endpoint has been deprecated."))
                    End If
                    ' No usable cached entity: the cache store records the errors together with
                    ' the header values and returns the resulting entity.
                    Return cache.StoreToCache(errorList, isDeprecated, responseDate, responseCacheOption, maxAge, responseContentType)
                End If

                'Initialize new entity
                Dim entityError = Activator.CreateInstance(Of TU)()
                entityError._Source = ResponseSource.Error
                entityError._ErrorList = errorList

                Return entityError

            Else

                Dim obj As TU = Nothing

                Try
                    If useCache Then
                        'Store requested entity into cache and throws it
                        obj = cache.StoreToCache(data, isDeprecated, responseDate, responseCacheOption, maxAge, responseContentType, ResponseSource.HttpWebRequest)
                    Else
                        ' Store requested entity and throws it
                        Dim item = Activator.CreateInstance(Of TU)()
                        item._Source = ResponseSource.HttpWebRequest
                        obj = item
                        obj.Parse(data)
                    End If
                Catch xmlEx As XmlException
                    ' Code 5 is used for XmlException and code 6 for anything else, the same as
                    ' the XML path.
                    errorList.Add(New SystemError(5, xmlEx.Message))
                Catch ex As Exception
                    errorList.Add(New SystemError(6, ex.Message))
                End Try

                ' Any parse or store failure replaces the result with a new TU holding only the
                ' errors.
                If errorList.Count <> 0 Then
                    Dim entityError = Activator.CreateInstance(Of TU)()
                    entityError._Source = ResponseSource.Error
                    entityError._ErrorList = errorList

                    Return entityError
                End If

                'Add to errorlist if requested endpoint is deprecated
                If isDeprecated Then
                    ' Added to the parsed entity's own list, so a successful result can still
                    ' carry this one entry.
                    obj._ErrorList.Add(New SystemError(11, "The requested crest endpoint has been deprecated."))
                End If

                Return obj

            End If

        End Function

#End Region

#Region "Externally Hosted Image Request Methods"
        ''' <summary>
        ''' An existing file at localFilePath is returned as cached no matter its age, and no
        ''' download is attempted. freezeImage is passed through to ImageResponse unchanged.
        ''' </summary>
        Protected Async Function RequestImageAsync(uri As Uri, localFilePath As String, Optional freezeImage As Boolean = True) As Task(Of ImageResponse)

            'check if image exists, return response without downloading if true
            Dim file = New FileInfo(localFilePath)
            If file.Exists Then
                Return New ImageResponse(localFilePath, ResponseSource.CacheValid, 5, 1000, freezeImage)
            End If

            'Initialize directory if non existend
            If Not file.Directory.Exists Then
                ' Creates the missing parent folders so the download can write its file.
                file.Directory.Create()
            End If

            'prepare variables to store WebResponse data
            Dim errorList = New List(Of ErrorEntity)()

            'Download image
            Try
                Using wc As New WebClient
                    ' Downloads the image straight into localFilePath.
                    Await wc.DownloadFileTaskAsync(uri, localFilePath)
                End Using
            Catch ex As Exception
                ' Any download failure becomes a single ImageError with the exception message.
                errorList.Add(New ImageError(ex.Message))
            End Try

            'Check error state
            If errorList.Count <> 0 Then
                ' On error the response carries only the error list, with no file path.
                Return New ImageResponse(errorList)
            End If

            'Return ImageResponse
            Return New ImageResponse(localFilePath, ResponseSource.FtpDownload, 5, 1000, freezeImage)
        End Function
#End Region

    End Class
End Namespace
