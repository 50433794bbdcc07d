Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports Services.EveOnline.DataEntities.Account
Imports Services.EveOnline.DataEntities.Character
Imports Services.EveOnline.DataEntities.Corporation
Imports Services.EveOnline.DataEntities.Server
Imports Services.EveOnline.Enums
Imports Services.EveOnline.ErrorEntities

Namespace EveOnline.Util

    ''' <summary>
    ''' Caches one API response of type TU on disk for each data entity type T, and keeps an
    ''' in-memory copy in _currentCacheData that every load and store replaces. A cache file path is
    ''' built by plain concatenation of four parts with no separator added, so a custom root or
    ''' subdirectory must begin with "/" like the defaults. For example: appDir &amp; "/Cache" &amp;
    ''' "/Corp1" &amp; "/CorpAssets.dat".
    ''' </summary>
    Public Class CacheStore(Of TU As {Responses.ResponseBase(Of T), New}, T As {DataEntities.DataEntity, New})

        ''' <summary>
        ''' Paths are relative to the folder holding this assembly, not to the working directory.
        ''' </summary>
        Private ReadOnly _appDir As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
        Private ReadOnly _cacheDir As String = "/Cache"
        Private ReadOnly _cacheSubDir As String = String.Empty
        Private ReadOnly _cacheFileName As String = String.Empty

        ''' <summary>
        ''' Keyed by the data entity type T, not the response type TU. It is consulted only when no
        ''' explicit file name was given to the constructor.
        ''' </summary>
        Private ReadOnly _cacheFileNamesTable As New Generic.Dictionary(Of Type, String) From {
            {GetType(AccountStatus), "/AccountStatus.dat"},
            {GetType(ApiKeyInfo), "/ApiKeyInfo.dat"},
            {GetType(ApiCharacterList), "/ApiCharacters.dat"},
            {GetType(CharacterSheet), "/CharacterSheet.dat"},
            {GetType(MarketOrders), "/MarketOrders.dat"},
            {GetType(ContainerLogs), "/ContainerLogs.dat"},
            {GetType(CorporationLocations), "/CorpLocations.dat"},
            {GetType(CorporationAssets), "/CorpAssets.dat"},
            {GetType(CorporationContracts), "/CorpContracts.dat"},
            {GetType(CharacterContracts), "/CharContracts.dat"},
            {GetType(CorporationContractItems), "/CorpContractItems.dat"},
            {GetType(CharacterContractItems), "/CharContractItems.dat"},
            {GetType(CorporationContractBids), "/CorpContractBids.dat"},
            {GetType(CharacterContractBids), "/CharContractBids.dat"},
            {GetType(DataEntities.Eve.ConquerableStations), "/ConquerableStations.dat"},
            {GetType(ServerStatus), "/ServerStatus.dat"}
        }
        ''' <summary>
        ''' Nothing until LoadFromCache or StoreToCache sets it; IsCacheValid loads it lazily.
        ''' </summary>
        Private _currentCacheData As TU

        ''' <summary>
        ''' Only checks that the file exists, without reading it. Throws ArgumentException when T
        ''' has no table entry and no explicit file name was set.
        ''' </summary>
        Public ReadOnly Property IsDataEntityCached() As Boolean
            Get
                ' Sanity check.

                If Not Directory.Exists(_appDir & _cacheDir) Then
                    Return False
                End If

                ' An empty subdirectory adds nothing to the path, so only a non-blank one needs
                ' its own directory check.
                If Not String.IsNullOrWhiteSpace(_cacheSubDir) AndAlso _
                    Not Directory.Exists(_appDir & _cacheDir & _cacheSubDir) Then
                    Return False
                End If

                ' Retrieve file name.

                Dim fileName As String = String.Empty

                If String.IsNullOrWhiteSpace(_cacheFileName) Then
                    If Not _cacheFileNamesTable.TryGetValue(GetType(T), fileName) Then
                        Throw New ArgumentException("Couldn't find a name for the cache file.")
                    End If
                Else
                    fileName = _cacheFileName
                End If

                ' Will return true if the file exists.

                Return File.Exists(_appDir & _cacheDir & _cacheSubDir & fileName)
            End Get
        End Property

        Public ReadOnly Property IsCacheValid() As Boolean
            Get
                ' Quick sanity check.

                If Not IsDataEntityCached Then
                    Return False
                End If

                ' Make sure we have something in memory.

                If _currentCacheData Is Nothing Then
                    ' LoadFromCache repeats the existence check and may retry the read for up to
                    ' about 250 ms.
                    If Not LoadFromCache() Then
                        Return False
                    End If
                End If

                ' Check for system errors.

                If ContainsSystemErrors Then
                    ' A cached system error always makes the cache invalid, whatever its expiry.
                    Return False
                End If

                ' Cached error entities refresh whenever CachedUntil is reached.

                For Each apiError As EveApiError In _currentCacheData.Errors.OfType(Of EveApiError)()

                    ' Any EveApiError still within its CachedUntil keeps the whole entry valid,
                    ' even if the data's own CachedUntil has passed. With an error cached until
                    ' 12:05, data cached until 11:55 and the time now 12:00, this returns True.
                    If apiError.CachedUntil > Date.Now Then
                        Return True
                    End If

                Next

                ' Cached data entities refresh whenever CachedUntil is reached.

                If Date.Now > _currentCacheData.CachedUntil Then
                    ' Reached only when no cached error is still current, so the data's own expiry
                    ' decides.
                    Return False
                End If

                Return True
            End Get
        End Property

        Public ReadOnly Property ContainsSystemErrors() As Boolean
            Get
                ' Reads the _ErrorList field for the count, but iterates Errors.
                If _currentCacheData Is Nothing OrElse _currentCacheData._ErrorList.Count = 0 Then
                    Return False
                End If

                For Each errorEntry As ErrorEntity In _currentCacheData.Errors
                    If errorEntry.ErrorEntityType = ErrorEntityTypes.SystemError Then
                        Return True
                    End If
                Next

                Return False
            End Get
        End Property

        Public ReadOnly Property CurrentCacheData() As TU
            Get
                Return _currentCacheData
            End Get
        End Property

        ''' <summary>
        ''' ReadOnly fields can still be assigned here. Arguments that are Nothing, empty or
        ''' whitespace keep the defaults.
        ''' </summary>
        Public Sub New(Optional ByVal cacheSubDir As String = Nothing, Optional ByVal cacheRoot As String = Nothing, Optional ByVal cacheFileName As String = Nothing)
            If Not String.IsNullOrWhiteSpace(cacheRoot) Then
                _cacheDir = cacheRoot
            End If
            If Not String.IsNullOrWhiteSpace(cacheSubDir) Then
                _cacheSubDir = cacheSubDir
            End If
            If Not String.IsNullOrWhiteSpace(cacheFileName) Then
                _cacheFileName = cacheFileName
            End If
        End Sub

        ''' <summary>
        ''' Always reads from disk and replaces _currentCacheData, even when data is already in
        ''' memory.
        ''' </summary>
        Friend Function LoadFromCache(Optional retryCount As Integer = 5) As Boolean
            ' Sanity check.

            If Not IsDataEntityCached Then
                Return False
            End If

            ' Retrieve file name.

            Dim fileName As String = String.Empty

            If String.IsNullOrWhiteSpace(_cacheFileName) Then
                If Not _cacheFileNamesTable.TryGetValue(GetType(T), fileName) Then
                    Throw New ArgumentException("Couldn't find a name for the cache file.")
                End If
            Else
                fileName = _cacheFileName
            End If

            ' Retry the specified number of times.

            Do

                Try

                    ' FileShare.Read lets readers share the file, but opening fails with
                    ' IOException while StoreToCache holds it open for writing. The retry loop
                    ' below absorbs that failure.
                    Using fs = New FileStream(_appDir & _cacheDir & _cacheSubDir & fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                        Dim formatter = New BinaryFormatter()
                        _currentCacheData = CType(formatter.Deserialize(fs), TU)
                    End Using

                    ' Ends the loop after a successful read.
                    retryCount = 0
                Catch ex As IOException

                    ' Each IOException waits 50 ms. With the default of 5, this gives up after the
                    ' fifth failure, about 250 ms in all.
                    Thread.Sleep(50)
                    retryCount -= 1
                    If retryCount = 0 Then
                        Return False
                    End If
                Catch ex As Exception

                    ' Any other failure, such as a file that does not deserialize to TU, returns
                    ' False at once without retrying.
                    Return False
                End Try
            Loop While retryCount <> 0

            Return True
        End Function

        ''' <summary>
        ''' Loads the cached data when a copy without system errors is cached, and attaches the errors
        ''' of the failed request to it. Returns Nothing when there is no such copy.
        ''' </summary>
        Friend Function LoadStaleData(errorList As Generic.List(Of ErrorEntity)) As TU
            ' Because LoadFromCache rereads the file, the data returned is the last stored copy,
            ' not what was already in memory.
            If Not IsDataEntityCached OrElse Not LoadFromCache(5) OrElse ContainsSystemErrors Then Return Nothing
            ' The new errors and the source are set only in memory; the file on disk keeps its
            ' stored errors.
            _currentCacheData._ErrorList = errorList
            _currentCacheData._Source = ResponseSource.CacheInValid
            Return _currentCacheData
        End Function

        ''' <summary>
        ''' Parses xmlData into a fresh TU, records its source and overwrites the cache file. The
        ''' in-memory copy is replaced before parsing, so if Parse throws, the file is untouched but
        ''' _currentCacheData holds the new object.
        ''' </summary>
        Friend Function StoreToCache(ByVal xmlData As String, ByVal source As ResponseSource) As TU
            ' Create directory (if needed).

            If Not Directory.Exists(_appDir & _cacheDir) Then
                Directory.CreateDirectory(_appDir & _cacheDir)
            End If
            If Not String.IsNullOrWhiteSpace(_cacheSubDir) AndAlso _
                Not Directory.Exists(_appDir & _cacheDir & _cacheSubDir) Then
                Directory.CreateDirectory(_appDir & _cacheDir & _cacheSubDir)
            End If

            ' Retrieve file name.

            Dim fileName As String = String.Empty

            If String.IsNullOrWhiteSpace(_cacheFileName) Then
                If Not _cacheFileNamesTable.TryGetValue(GetType(T), fileName) Then
                    Throw New ArgumentException("Couldn't find a name for the cache file.")
                End If
            Else
                fileName = _cacheFileName
            End If

            ' Re-create current data.

            _currentCacheData = New TU

            ' Parse the api response.

            _currentCacheData.Parse(xmlData)
            _currentCacheData._Source = source

            ' Store data to cache.

            Using fs = New FileStream(_appDir & _cacheDir & _cacheSubDir & fileName, FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
                Dim formatter = New BinaryFormatter()
                formatter.Serialize(fs, _currentCacheData)
            End Using

            Return _currentCacheData
        End Function

        ''' <summary>
        ''' Caches an error response. IsCacheValid then reports it valid while any of its
        ''' EveApiError entries is within CachedUntil, unless it holds a system error.
        ''' </summary>
        Friend Function StoreToCache(errorList As Generic.List(Of ErrorEntity)) As TU
            ' Create directory (if needed).

            If Not Directory.Exists(_appDir & _cacheDir) Then
                Directory.CreateDirectory(_appDir & _cacheDir)
            End If
            If Not String.IsNullOrWhiteSpace(_cacheSubDir) AndAlso _
                Not Directory.Exists(_appDir & _cacheDir & _cacheSubDir) Then
                Directory.CreateDirectory(_appDir & _cacheDir & _cacheSubDir)
            End If

            ' Retrieve file name.

            Dim fileName As String = String.Empty

            If String.IsNullOrWhiteSpace(_cacheFileName) Then
                If Not _cacheFileNamesTable.TryGetValue(GetType(T), fileName) Then
                    Throw New ArgumentException("Couldn't find a name for the cache file.")
                End If
            Else
                fileName = _cacheFileName
            End If

            ' Re-create current data.

            _currentCacheData = New TU

            ' Create the error response.

            _currentCacheData.CreateErrorResponse(errorList)
            ' The source is always Error here, whatever produced the error list.
            _currentCacheData._Source = ResponseSource.Error

            ' Store data to cache.

            Using fs = New FileStream(_appDir & _cacheDir & _cacheSubDir & fileName, FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
                Dim formatter = New BinaryFormatter()
                formatter.Serialize(fs, _currentCacheData)
            End Using

            Return _currentCacheData
        End Function

    End Class

End Namespace
