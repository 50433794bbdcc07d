Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports Services.EveOnline.Enums
Imports Services.EveOnline.ErrorEntities

Namespace Crest
    ''' <summary>
    ''' Keeps one CREST response in a binary file under the assembly folder, as the XML API's
    ''' CacheStore does: &lt;assembly dir&gt;&lt;cacheRoot&gt;&lt;cacheSubDir&gt;&lt;cacheFileName&gt;.
    ''' Without a file name the entity's type name is used.
    ''' </summary>
    Public Class CrestCacheStore(Of TU As {New, CrestResponse(Of T)}, T As {New, CrestEntity})

#Region "Data"
        ''' <summary>
        ''' Every cache path starts at the folder of the executing assembly, and the parts are
        ''' joined by plain concatenation, so each part must carry its own leading separator.
        ''' </summary>
        Private ReadOnly _appDir As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
        Private ReadOnly _cacheDir As String = "/Cache"
        Private ReadOnly _cacheSubDir As String = String.Empty
        ''' <summary>
        ''' Default name comes from T, so for an entity type named Alliance this is "/Alliance.dat",
        ''' giving "&lt;dir&gt;/Cache/Alliance.dat" with the default root and empty subfolder.
        ''' </summary>
        Private ReadOnly _cacheFileName As String = "/" & GetType(T).Name & ".dat"
        ''' <summary>
        ''' Last response loaded or stored; the properties and every StoreToCache overload share it,
        ''' and it stays Nothing until one of them succeeds.
        ''' </summary>
        Private _currentCacheData As TU
#End Region

#Region "Properties"
        ''' <summary>
        ''' True when the cache file exists.
        ''' </summary>
        Public ReadOnly Property IsCrestEntityCached() As Boolean
            Get
                ' Checks only that the file exists, not that it can be read or deserialized.
                Return File.Exists(CacheFilePath)
            End Get
        End Property

        ''' <summary>
        ''' True when a cached response without system errors is there and has not expired.
        ''' </summary>
        Public ReadOnly Property IsCacheValid() As Boolean
            Get
                ' Loads from disk only when nothing is in memory, so once data is held a newer
                ' file on disk is not picked up here.
                If _currentCacheData Is Nothing AndAlso Not LoadFromCache() Then Return False
                Return Not ContainsSystemErrors AndAlso Not _currentCacheData.CacheExpired
            End Get
        End Property

        Public ReadOnly Property ContainsSystemErrors() As Boolean
            Get
                ' A missing response or a missing error list counts as having no system errors;
                ' only errors of the SystemError type make the cache invalid.
                If _currentCacheData Is Nothing OrElse _currentCacheData.Errors Is Nothing Then Return False
                Return _currentCacheData.Errors.Any(Function(e) e.ErrorEntityType = ErrorEntityTypes.SystemError)
            End Get
        End Property

        Public ReadOnly Property CurrentCacheData() As TU
            Get
                Return _currentCacheData
            End Get
        End Property

        Private ReadOnly Property CacheFilePath() As String
            Get
                Return _appDir & _cacheDir & _cacheSubDir & _cacheFileName
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Null or whitespace arguments keep the field defaults; ReadOnly fields can still be
        ''' assigned here because this is the constructor.
        ''' </summary>
        Public Sub New(Optional ByVal cacheRoot As String = Nothing, Optional ByVal cacheSubDir As String = Nothing, Optional ByVal cacheFileName As String = Nothing)
            If Not String.IsNullOrWhiteSpace(cacheRoot) Then _cacheDir = cacheRoot
            If Not String.IsNullOrWhiteSpace(cacheSubDir) Then _cacheSubDir = cacheSubDir
            If Not String.IsNullOrWhiteSpace(cacheFileName) Then _cacheFileName = cacheFileName
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' Reads the cache file, retrying while another process holds it.
        ''' </summary>
        Friend Function LoadFromCache(Optional retryCount As Integer = 5) As Boolean
            ' A missing file returns False and leaves any data already in memory untouched.
            If Not IsCrestEntityCached Then Return False
            Do
                Try
                    ' FileShare.Read allows other readers at the same time, while a process
                    ' writing the file makes the open fail with an IOException.
                    Using fs = New FileStream(CacheFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                        _currentCacheData = CType(New BinaryFormatter().Deserialize(fs), TU)
                    End Using
                    Return True
                Catch ex As IOException
                    Thread.Sleep(50)
                    retryCount -= 1
                Catch ex As Exception
                    Return False
                End Try
            Loop While retryCount > 0
            Return False
        End Function

        ''' <summary>
        ''' Parses a good response and stores it.
        ''' </summary>
        Friend Function StoreToCache(ByVal jsonData As String, ByVal deprecated As Boolean, ByVal serverTime As Date, ByVal cacheStatus As String, ByVal cacheLength As Integer, ByVal contentType As String, ByVal source As ResponseSource) As TU
            ' Replaces the held response with a new one, so nothing from earlier data survives.
            _currentCacheData = New TU
            _currentCacheData.Parse(jsonData, deprecated, serverTime, cacheStatus, cacheLength, contentType)
            _currentCacheData._Source = source
            Return Save()
        End Function

        ''' <summary>
        ''' Stores an error response with the headers of the reply.
        ''' </summary>
        Friend Function StoreToCache(ByVal errorList As List(Of ErrorEntity), ByVal deprecated As Boolean, ByVal serverTime As Date, ByVal cacheStatus As String, ByVal cacheLength As Integer, ByVal contentType As String) As TU
            _currentCacheData = New TU
            _currentCacheData.CreateErrorResponse(errorList, deprecated, serverTime, cacheStatus, cacheLength, contentType)
            _currentCacheData._Source = ResponseSource.Error
            Return Save()
        End Function

        ''' <summary>
        ''' Records the errors on the cached response, keeping its data.
        ''' </summary>
        Friend Function StoreToCache(ByVal errorList As List(Of ErrorEntity)) As TU
            ' Unlike the other overloads this keeps the held response when there is one, adding
            ' the errors to it.
            If _currentCacheData Is Nothing Then _currentCacheData = New TU
            _currentCacheData.CreateErrorResponse(errorList)
            Return Save()
        End Function

        Private Function Save() As TU
            Directory.CreateDirectory(Path.GetDirectoryName(CacheFilePath))
            ' FileMode.Create overwrites any existing file; the directory was created just before,
            ' so the open does not fail on a missing folder.
            Using fs = New FileStream(CacheFilePath, FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
                Call New BinaryFormatter().Serialize(fs, _currentCacheData)
            End Using
            ' Returns the very instance held in memory, so the caller and this store share it.
            Return _currentCacheData
        End Function
#End Region

    End Class
End Namespace
