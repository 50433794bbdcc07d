Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports Services.EveOnline.EndPoints
Imports Services.EveOnline.ErrorEntities
Imports Services.EveOnline.Enums
Imports Services.zKillBoard.DataEntities

Namespace zKillBoard
    ''' <summary>
    ''' Fetches zKillBoard kill data for a URI built from ZkbSettings and keeps each result on disk
    ''' in a file named by the SHA-256 of that URI. The two public methods share this cache, so a
    ''' call through either one can satisfy the other.
    ''' </summary>
    Public Class ZkbEndPoint
        Inherits EndPointEntity

        ''' <summary>
        ''' Every cache path is built by joining strings onto this folder, the directory of the
        ''' executing assembly, so a caller's cacheRoot is read as relative to it rather than as an
        ''' absolute path.
        ''' </summary>
        Private ReadOnly _appDir As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        ''' <summary>
        ''' Both segments start with a slash because they are joined directly onto _appDir with no
        ''' separator of their own.
        ''' </summary>
        Private ReadOnly _cacheDir As String = "/Cache"
        Private ReadOnly _cacheSubDir As String = "/zKillBoard"

#Region "Caching Methods"
        ''' <summary>
        ''' Only checks that the file exists; whether its contents are still fresh is decided by the
        ''' caller through CacheExpired.
        ''' </summary>
        Private Function IsCached(filePath As String) As Boolean
            Return File.Exists(filePath)
        End Function

        ''' <summary>
        ''' SHA-256 gives 32 bytes; BitConverter writes them as "AB-CD-..." (95 characters), and
        ''' dropping the dashes leaves 64 uppercase hex characters. The same URI always maps to the
        ''' same cache file name.
        ''' </summary>
        Private Function ComputeHash(str As String) As String
            Dim strBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(str)
            Dim hash As Byte() = New SHA256Managed().ComputeHash(strBytes)
            Return BitConverter.ToString(hash).Replace("-", String.Empty)
        End Function

        ''' <summary>
        ''' A corrupt or incompatible file makes Deserialize throw; both callers read inside a Try,
        ''' so this becomes an error response rather than a crash.
        ''' </summary>
        Private Function LoadCachedResponse(filePath As String) As ZkbResponse(Of ZkbKills)
            Using cachedFile As Stream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim formatter As New BinaryFormatter
                Return DirectCast(formatter.Deserialize(cachedFile), ZkbResponse(Of ZkbKills))
            End Using
        End Function

        ''' <summary>
        ''' FileMode.Create truncates any existing file, so the newest response always replaces the
        ''' old entry.
        ''' </summary>
        Private Sub StoreToCache(filePath As String, response As ZkbResponse(Of ZkbKills))
            Using cachedFile As Stream = New FileStream(filePath, FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
                Dim formatter As New BinaryFormatter
                formatter.Serialize(cachedFile, response)
            End Using
        End Sub
#End Region

#Region "Raw JSON"

        ''' <summary>
        ''' Returns the full response wrapper, including source, errors and expiry. A cached entry
        ''' is reused unless it has expired or holds errors, in which case a fresh request is made.
        ''' </summary>
        Public Async Function GetKillMailsResponseAsync(settings As ZkbSettings, Optional raiseEvents As Boolean = False, Optional cacheRoot As String = Nothing) As Task(Of ZkbResponse(Of ZkbKills))
            Dim uri As Uri = settings.CreateUri

            ' Each directory level is created on its own, first the root and then the zKillBoard
            ' subfolder, before the two are joined into cacheFolder.
            Dim cacheFolder As String = _appDir
            If String.IsNullOrWhiteSpace(cacheRoot) Then
                If Not Directory.Exists(_appDir & _cacheDir) Then
                    Directory.CreateDirectory(_appDir & _cacheDir)
                End If
                If Not Directory.Exists(_appDir & _cacheDir & _cacheSubDir) Then
                    Directory.CreateDirectory(_appDir & _cacheDir & _cacheSubDir)
                End If
                cacheFolder &= _cacheDir & _cacheSubDir
            Else
                If Not Directory.Exists(_appDir & cacheRoot) Then
                    Directory.CreateDirectory(_appDir & cacheRoot)
                End If
                If Not Directory.Exists(_appDir & cacheRoot & _cacheSubDir) Then
                    Directory.CreateDirectory(_appDir & cacheRoot & _cacheSubDir)
                End If
                cacheFolder &= cacheRoot & _cacheSubDir
            End If

            ' Hashing runs on the thread pool. The URI string is the cache key, so any change in
            ' the settings that alters the URI gives a separate file.
            Dim checksum As String = Await Task.Run(Function() ComputeHash(uri.ToString))
            Dim cacheFile As String = $"{cacheFolder}\{checksum}.dat"

            Dim response As ZkbResponse(Of ZkbKills)

            Try
                If IsCached(cacheFile) Then
                    response = LoadCachedResponse(cacheFile)
                    ' The source is marked CacheValid first; if a refetch follows, GetResponse
                    ' sets its own source on the new object.
                    response._Source = ResponseSource.CacheValid
                    ' Unlike GetKillMailsAsync, a cached response that carries errors is refetched
                    ' here instead of being served.
                    If response.CacheExpired OrElse response.Errors.Count > 0 Then
                        response = Await GetResponse(uri)
                    End If
                Else
                    response = Await GetResponse(uri)
                End If
            Catch ex As Exception
                ' Any failure, such as a cache file that can't be read, becomes an error response.
                ' Error code 7 marks failures in this method, apart from those GetResponse
                ' reports.
                response = New ZkbResponse(Of ZkbKills)(New List(Of ErrorEntity) From {New SystemError(7, ex.Message)})
                response._Source = ResponseSource.Error
            End Try

            If response.Errors.Count <> 0 AndAlso raiseEvents Then _
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))

            ' Every outcome is written back, including error responses and unchanged cache hits.
            ' This call sits outside the Try, so a write failure propagates to the caller.
            StoreToCache(cacheFile, response)

            Return response
        End Function

#End Region

#Region "Deserialized JSON"

        ''' <summary>
        ''' Follows the same cache flow but returns only ResponseData. A cached error response is
        ''' served again here until CacheExpired reports it as expired.
        ''' </summary>
        Public Async Function GetKillMailsAsync(settings As ZkbSettings, Optional raiseEvents As Boolean = False, Optional cacheRoot As String = Nothing) As Task(Of ZkbKills)
            Dim uri As Uri = settings.CreateUri

            Dim cacheFolder As String = _appDir
            If String.IsNullOrWhiteSpace(cacheRoot) Then
                cacheFolder &= _cacheDir & _cacheSubDir
            Else
                cacheFolder &= cacheRoot & _cacheSubDir
            End If
            ' CreateDirectory builds any missing intermediate folders and does nothing if the path
            ' already exists, so one call covers both levels.
            Directory.CreateDirectory(cacheFolder)

            Dim checksum As String = Await Task.Run(Function() ComputeHash(uri.ToString))
            Dim cacheFile As String = $"{cacheFolder}\{checksum}.dat"

            Dim response As ZkbResponse(Of ZkbKills)

            Try
                If IsCached(cacheFile) Then
                    response = LoadCachedResponse(cacheFile)
                    response._Source = ResponseSource.CacheValid
                    If response.CacheExpired Then
                        response = Await GetResponse(uri)
                    End If
                Else
                    response = Await GetResponse(uri)
                End If
            Catch ex As Exception
                response = New ZkbResponse(Of ZkbKills)(New List(Of ErrorEntity) From {New SystemError(7, ex.Message)})
                response._Source = ResponseSource.Error
            End Try

            If response.Errors.Count <> 0 AndAlso raiseEvents Then _
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))

            StoreToCache(cacheFile, response)

            Return response.ResponseData
        End Function

#End Region

#Region "ApiRequestWrapper"

        ''' <summary>
        ''' Request failures never throw out of this method; they come back as a response whose
        ''' Errors list is filled and whose source is Error.
        ''' </summary>
        Private Async Function GetResponse(uri As Uri) As Task(Of ZkbResponse(Of ZkbKills))
            Dim errors As New List(Of ErrorEntity)

            Try
                Dim request As HttpWebRequest = WebRequest.CreateHttp(uri)
                request.Proxy = Nothing
                request.ContentType = _contentType
                request.UserAgent = _usrAgent
                ' This asks for gzip, but the body is only decompressed when the server's
                ' Content-Encoding says gzip was actually used.
                request.Headers.Add("Accept-Encoding", "gzip")
                Using response As HttpWebResponse = DirectCast(Await request.GetResponseAsync().ConfigureAwait(False), HttpWebResponse)
                    Dim json As String
                    If response.ContentEncoding = "gzip" Then
                        Using gzip = New GZipStream(response.GetResponseStream(), CompressionMode.Decompress)
                            Using reader = New StreamReader(gzip)
                                json = Await reader.ReadToEndAsync().ConfigureAwait(False)
                            End Using
                        End Using
                    Else
                        Using reader = New StreamReader(response.GetResponseStream())
                            json = Await reader.ReadToEndAsync().ConfigureAwait(False)
                        End Using
                    End If
                    Dim expiresHeader As String = response.GetResponseHeader("Expires")
                    Dim dateHeader As String = response.GetResponseHeader("Date")
                    Dim requestCountHeader As String = response.GetResponseHeader("X-Bin-Request-Count")
                    Dim maxRequestsHeader As String = response.GetResponseHeader("X-Bin-Max-Requests")
                    Dim expires As DateTime
                    Dim currentNow As DateTime
                    Dim requestCount As Integer
                    Dim maxReqests As Integer

                    ' A missing header leaves its variable at its default, DateTime.MinValue or 0.
                    ' A malformed header makes Parse throw, which the general catch records as
                    ' code 6.
                    If Not String.IsNullOrWhiteSpace(expiresHeader) Then _
                        expires = DateTime.Parse(expiresHeader)

                    If Not String.IsNullOrWhiteSpace(dateHeader) Then _
                        currentNow = DateTime.Parse(dateHeader)

                    If Not String.IsNullOrWhiteSpace(requestCountHeader) Then _
                        requestCount = Integer.Parse(requestCountHeader)

                    If Not String.IsNullOrWhiteSpace(maxRequestsHeader) Then _
                        maxReqests = Integer.Parse(maxRequestsHeader)
                    ' The expiry is the server's lifetime added to the local clock. Example:
                    ' Expires 12:05:00 and Date 12:00:00 give 5 minutes, so the entry expires at
                    ' Now plus 5 minutes. If both headers are missing, the difference is zero and
                    ' the entry expires immediately.
                    Dim returnObject = _
                        New ZkbResponse(Of ZkbKills)(json, DateTime.Now + (expires - currentNow), CUInt(requestCount),
                                                   CUInt(maxReqests))
                    returnObject._Source = ResponseSource.HttpWebRequest
                    Return returnObject
                End Using
            Catch ex As WebException
                ' When no response came back (for example, the connection failed), the error gets
                ' code 3; when the server answered with an error status, it gets code 8.
                If ex.Response Is Nothing Then
                    errors.Add(New SystemError(3, ex.Message))
                Else
                    errors.Add(New SystemError(8, ex.Message))
                End If
            Catch ex As Exception
                errors.Add(New SystemError(6, ex.Message))
            End Try

            ' This is reached only after one of the catches has added an error, since a successful
            ' request returns from inside the Using block.
            Dim errorResponse = New ZkbResponse(Of ZkbKills)(errors)
            errorResponse._Source = ResponseSource.Error
            Return errorResponse
        End Function

#End Region

    End Class
End Namespace
