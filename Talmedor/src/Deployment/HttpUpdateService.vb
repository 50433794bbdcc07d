#Region " Imports "

Imports Talmedor.FileSystem
Imports Talmedor.Util

Imports System.Net
Imports System.Reflection
Imports System.IO
Imports System.Text
Imports System.IO.Compression
Imports System.Xml

#End Region

Namespace Deployment

    ''' <summary>
    ''' This class provides methods allowing to update a client application via HTTP from a server application. The server
    ''' application needs to provide a HttpListener configured with SSL and a Httplistener callback (function) that provides
    ''' and receives certain (specified) data. Read information files and writing of data files generaly have to be restricted 
    ''' through credentials, that also have to be provided to this class.
    ''' </summary>
    Public Class HttpUpdateService : Inherits Util.NotifyPropertyChangedExtObject

#Region " DownloadProgress "

        ''' <summary>
        ''' This method delegate allows to return the actual number of Bytes downloaded in the Form of text.
        ''' </summary>
        ''' <param name="sender">The calling object.</param>
        ''' <param name="e">These event arguments will hold the data to report. Click <see cref="Talmedor.Deployment.EventArguments.DownloadEventArgs">here</see> for mor information.</param>
        Public Delegate Sub DownloadedNrOfBytesTextEventHandler(ByVal sender As Object, ByVal e As Talmedor.Deployment.EventArguments.DownloadEventArgs)
        ''' <summary> This method delegate allows to return the actual number of Bytes downloaded. </summary>
        ''' <param name="sender">The calling object.</param>
        ''' <param name="e">These event arguments will hold the data to report. Click <see cref="Talmedor.Deployment.EventArguments.DownloadEventArgs">here</see> for mor information.</param>
        Public Delegate Sub DownloadedNrOfBytesEventHandler(ByVal sender As Object, ByVal e As Talmedor.Deployment.EventArguments.DownloadEventArgs)
        ''' <summary> This method delegate allows to report the cancelation of a download. </summary>
        ''' <param name="sender">The calling object.</param>
        ''' <param name="e">These event arguments will hold the data to report. Click <see cref="Talmedor.Deployment.EventArguments.DownloadEventArgs">here</see> for mor information.</param>
        Public Delegate Sub DownloadCancelledEventHandler(ByVal sender As Object, ByVal e As Talmedor.Deployment.EventArguments.DownloadEventArgs)

        ''' <summary>This event allows to hook up a method that returns the actual number of Bytes downloaded in the form of text. Click <see cref="Talmedor.Deployment.HttpUpdateService.DownloadedNrOfBytesTextEventHandler">here</see> for information about the method type handling the event.</summary>
        Public Event DownloadedNrOfBytesText As DownloadedNrOfBytesTextEventHandler
        ''' <summary>This event allows to hook up a method that returns the actual number of Bytes downloaded. Click <see cref="Talmedor.Deployment.HttpUpdateService.DownloadedNrOfBytesEventHandler">here</see> for information about the method type handling the event.</summary>
        Public Event DownloadedNrOfBytes As DownloadedNrOfBytesEventHandler
        ''' <summary>This event allows to hook up a method that returns the actual number of Bytes downloaded before a download get cancelled. Click <see cref="Talmedor.Deployment.HttpUpdateService.DownloadCancelledEventHandler">here</see> for information about the method type handling the event.</summary>
        Public Event DownloadCancelled As DownloadCancelledEventHandler

        ''' <summary> Set this Property to true to inizialize a cancle of a download </summary>
        Public Property CancelDownload As Boolean

#End Region


#Region " Fields "

        ''' <summary> The HTTP address (or DNS name) of the server on which the HttpListener runs on, as well as the information about the group and language of the client. </summary>
        Private ReadOnly _serverInfo As ServerInformation

        Private _listDirectoryScriptName As String
        Private _downloadFileScriptName As String

#End Region


#Region " Eigenschaften "

        ''' <summary>Set the name of the LISTDIR script here. This string will automatically get appended to the end of the URL
        ''' in <see cref="Talmedor.Deployment.ServerInformation.Url">serverInfo.Url</see>.
        ''' e.g. "http://www.server.example/servercontrols";  "ListDirectory.ashx". You can also use entire sub diretories appended to the end of the server address.
        ''' Example: "servercontrols/ListDirectory.ashx" Note: Type "Nothing" to set the URL in <see cref="Talmedor.Deployment.ServerInformation.Url">serverInfo.Url</see> to the
        ''' direct target of a ListDirectorySWD / ListDirectorySND script.</summary>
        Public Property ListDirectoryScriptName As String
            Get
                Return _listDirectoryScriptName
            End Get
            Set(ByVal value As String)
                If Not _listDirectoryScriptName = value Then
                    _listDirectoryScriptName = value
                    OnPropertyChanged("ListDirectoryScriptName")
                End If
            End Set
        End Property

        ''' <summary>Set the name of the DOWNLOADFILE script here. This string will automatically get appended to the end of the URL
        ''' in <see cref="Talmedor.Deployment.ServerInformation.Url">serverInfo.Url</see>.
        ''' e.g. "http://www.server.example/servercontrols";  "DownloadFile.ashx". You can also use entire sub diretories appended to the end of the server address.
        ''' Example: "servercontrols/DownloadFile.ashx" Note: Use "Nothing" to set the URL in <see cref="Talmedor.Deployment.ServerInformation.Url">serverInfo.Url</see> to the
        ''' direct target of a DownloadFileSWD / DownloadFileSND script.</summary>
        Public Property DownloadFileScriptName As String
            Get
                Return _downloadFileScriptName
            End Get
            Set(ByVal value As String)
                If Not _downloadFileScriptName = value Then
                    _downloadFileScriptName = value
                    OnPropertyChanged("DownloadFileScriptName")
                End If
            End Set
        End Property

#End Region


#Region " Konstruktor "

        ''' <summary>Create a new instance of this class. Use this Constructor ONLY if you have provided scripts for ListDirectory
        ''' and DownloadFile functionality.
        ''' The advantage of such a script allows you to select a wide range of files to which the client has read access to an even
        ''' apply filters for compressed transmission and multiple file transmission in a single compressed file.</summary>
        ''' <param name="serverInfo">Information about the URL, Login/Password, Group and Language of the client. This object is designed for storing this information.</param>
        Public Sub New(ByVal serverInfo As ServerInformation)

            _serverInfo = serverInfo

        End Sub

#End Region


#Region " ListAndDownloadFile "

        ''' <summary>
        ''' This method generates a <see cref="Talmedor.FileSystem.RemoteFileInformation">RemoteFileInformation</see> object containing all files in a remote 
        ''' directory reachable through the given URL. This class needs to be set to direct the request to a server listener
        ''' (Use <see cref="Talmedor.Deployment.ServerInformation.Url">ServerAddress</see> auch in Combination with its
        ''' <see cref="Talmedor.Deployment.ServerInformation.Username">Username</see> and <see cref="Talmedor.Deployment.ServerInformation.Password">Password</see> to restrict access) which returns an string containing file and
        ''' directory names. Callback listeners can be easily setup.
        ''' </summary>
        ''' <param name="result">A list for <see cref="Talmedor.FileSystem.RemoteFileInformation">RemoteFileInformation</see> entries.</param>
        Public Function ListDirectory(ByRef result As IList(Of RemoteFileInformation)) As Boolean

            Try
                If String.IsNullOrWhiteSpace(_serverInfo.Url) Then Return False

                Dim listDirectoryReq As HttpWebRequest = WebRequest.CreateHttp(New Uri(If(String.IsNullOrWhiteSpace(_listDirectoryScriptName), _serverInfo.Url, String.Format("{0}/{1}", _serverInfo.Url, _listDirectoryScriptName))))
                listDirectoryReq.Method = "GET"
                listDirectoryReq.ContentType = "text/xml"
                listDirectoryReq.Credentials = New NetworkCredential(_serverInfo.Username, _serverInfo.Password)

                If result Is Nothing Then result = New List(Of RemoteFileInformation)

                Dim remoteXml As String
                Using listDirectoryResponse As HttpWebResponse = DirectCast(listDirectoryReq.GetResponse(), HttpWebResponse)
                    Using requestStream As New StreamReader(listDirectoryResponse.GetResponseStream)
                        remoteXml = requestStream.ReadToEnd
                    End Using
                End Using

                Dim xmlPathInfo As New XmlHelper(remoteXml, False, False)
                result = xmlPathInfo.ParseToListValue(Of RemoteFileInformation)("PathInfo")

                ' Remove all directories from search reuslt. For now this software update process only downloads files!
                For i As Int32 = result.Count - 1 To 0 Step -1
                    If result.Item(i).IsDirectory Then result.RemoveAt(i)
                Next

                Return True
            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' This method downloads a text file reachable through the given URL and returns it in a string object. For this method to work you HAVE
        ''' TO configure the DownloadFileSWD / DownloadFileSND callback function appropriately by passing a file name matching a server
        ''' search query and (optionally) ListDirectory.
        ''' </summary>
        ''' <param name="fileName">Name of the file to be downloaded.</param>
        ''' <param name="result">Reference to a string object which gets the text of the downloaded file.</param>
        ''' <param name="remoteFileSize">Size of the remote file. If this is set to 0, the file size will be determined in respect to the Server-folder.</param>
        ''' <param name="chunkSize">Sets a chunk size for download actions. Default 8192. Minimum 4096.</param>
        ''' <param name="convertLfToCrLf">If this is true (default) stand alone Lf are replaced by CrLf.</param>
        Public Function DownloadTextFile(fileName As String,
                                         ByRef result As String,
                                         Optional remoteFileSize As ULong = 0,
                                         Optional chunkSize As UInteger = 8192UI,
                                         Optional convertLfToCrLf As Boolean = True) As Boolean

            If String.IsNullOrWhiteSpace(fileName) Then Return False

            Dim installFileDownloadRequest As HttpWebRequest = WebRequest.CreateHttp(New Uri(String.Format("{0}/{1}?fileName={2}&chunkSize={3}", _serverInfo.Url, _downloadFileScriptName, Uri.EscapeDataString(fileName), chunkSize)))
            installFileDownloadRequest.Method = "GET"
            installFileDownloadRequest.ContentType = "text/plain"
            installFileDownloadRequest.Credentials = New NetworkCredential(_serverInfo.Username, _serverInfo.Password)

            ' Get file size information from server if file size has not been provided in header (Such lazyness is not recommended, though
            ' but used for responsiveness.)
            If remoteFileSize = 0 Then
                Dim remoteFileInfoList As New List(Of RemoteFileInformation)
                Dim snd As IList(Of RemoteFileInformation) = remoteFileInfoList
                ' ReSharper disable once RedundantAssignment
                If ListDirectory(snd) Then
                    remoteFileInfoList = snd
                    For Each rfi As RemoteFileInformation In remoteFileInfoList
                        If rfi.NameAndExtension = fileName Then remoteFileSize = rfi.Size
                    Next
                End If
            End If

            Dim downloadFile As New FileInformation(fileName)

            Try
                Using installFileDownloadResponse As HttpWebResponse = DirectCast(installFileDownloadRequest.GetResponse, HttpWebResponse)
                    Using responseStream As Stream = installFileDownloadResponse.GetResponseStream()
                        Dim actualBuffer(chunkSize - 1) As Byte
                        Dim actualNrOfReadBytes As ULong
                        Dim downloadedBytes As ULong
                        Dim lastByte As Byte
                        Do
                            ' Cancel download
                            If CancelDownload Then
                                CancelDownload = False
                                installFileDownloadRequest.Abort()
                                installFileDownloadResponse.Close()

                                RaiseEvent DownloadCancelled(Me, New EventArguments.DownloadEventArgs(downloadedBytes, remoteFileSize, downloadFile.NameAndExtension, String.Empty, String.Empty))

                                Return False
                            End If

                            actualNrOfReadBytes = responseStream.Read(actualBuffer, 0, actualBuffer.Length)
                            downloadedBytes += actualNrOfReadBytes
                            If Not actualNrOfReadBytes = 0L Then
                                ' Shrink array containing the last received bytes only
                                If actualNrOfReadBytes < chunkSize Then ReDim Preserve actualBuffer(Convert.ToInt32(actualNrOfReadBytes - 1))

                                Dim result2 As New StringBuilder(actualBuffer.Length)
                                For i As UInteger = 0UI To actualBuffer.Length - 1UI
                                    If (actualBuffer(i) = 10) And convertLfToCrLf Then
                                        ' Replace stand alone Unix line ending character LF by CrLf
                                        If CType(i, UInt64) > 0 Then
                                            If Not actualBuffer(i - 1UI) = 13 Then
                                                result2.Append(vbCrLf)
                                            Else
                                                result2.Append(Chr(actualBuffer(i)))
                                            End If
                                        Else
                                            If Not lastByte = 13 Then
                                                result2.Append(vbCrLf)
                                            Else
                                                result2.Append(Chr(actualBuffer(i)))
                                            End If
                                        End If
                                    Else
                                        result2.Append(Chr(actualBuffer(i)))
                                    End If
                                Next
                                lastByte = actualBuffer(actualBuffer.Length - 1)

                                result &= result2.ToString  ' Add new text!

                                RaiseEvent DownloadedNrOfBytesText(Me, New EventArguments.DownloadEventArgs(actualNrOfReadBytes, remoteFileSize, downloadFile.NameAndExtension, String.Empty, String.Empty))
                            End If
                        Loop While Not actualNrOfReadBytes = 0
                    End Using
                End Using

                Return True
            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' This method downloads a file reachable through the given URL and Saves it in the specified directory. For this method to work you HAVE
        ''' TO configure the DownloadFileSWD / DownloadFileSND callback function appropriately by passing a file name matching a server
        ''' search query and (optionally) ListDirectory.
        ''' </summary>
        ''' <param name="remoteFileName">Name of the remote file to download. WildCards are acceptable.</param>
        ''' <param name="clientSavePath">The local path where the file should be saved. If left out, this will default to the local directory of the calling assembly.</param>
        ''' <param name="remoteFileSize">Size of the remote file. If this is left at 0, the file size will be determined in respect to the Server-folder.</param>
        ''' <param name="chunkSize">Sets a chunk size for download actions. Default 8192. Minimum 4096.</param>
        Public Function DownloadFile(remoteFileName As String, Optional clientSavePath As String = Nothing, Optional remoteFileSize As ULong = 0, Optional chunkSize As UInteger = 8192) As Boolean

            If String.IsNullOrWhiteSpace(clientSavePath) Then clientSavePath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
            If clientSavePath.EndsWith("\") Then clientSavePath = clientSavePath.Remove(clientSavePath.LastIndexOf("\", StringComparison.Ordinal))
            If String.IsNullOrWhiteSpace(remoteFileName) Then Return False

            Dim installFileDownloadRequest As HttpWebRequest = WebRequest.CreateHttp(New Uri(String.Format("{0}/{1}?fileName={2}&chunkSize={3}", _serverInfo.Url, _downloadFileScriptName, Uri.EscapeDataString(remoteFileName), chunkSize)))

            installFileDownloadRequest.Method = "GET"
            installFileDownloadRequest.ContentType = "application/octet-stream"
            installFileDownloadRequest.Credentials = New NetworkCredential(_serverInfo.Username, _serverInfo.Password)

            ' Get file size information from server if file size has not been provided in header (Such lazyness is not recommended, though
            ' but used for responsiveness.)
            If remoteFileSize = 0 Then
                Dim remoteFileInfoList As New List(Of RemoteFileInformation)
                ' ReSharper disable once RedundantAssignment
                Dim snd As IList(Of RemoteFileInformation) = remoteFileInfoList
                If ListDirectory(snd) Then
                    remoteFileInfoList = snd
                    For Each rfi As RemoteFileInformation In remoteFileInfoList
                        If rfi.NameAndExtension = remoteFileName Then remoteFileSize = rfi.Size
                    Next
                End If
            End If
            Dim downloadFileInfo As New FileInformation(remoteFileName)

            If Not Directory.Exists(clientSavePath) Then Directory.CreateDirectory(clientSavePath)

            Try
                Using downloadFileStream As New FileStream(clientSavePath & "\" & downloadFileInfo.NameAndExtension, FileMode.Create, FileAccess.Write, FileShare.Read)
                    Using writeDownloadedFileStream As New BinaryWriter(downloadFileStream)

                        Using installFileDownloadResponse As HttpWebResponse = DirectCast(installFileDownloadRequest.GetResponse, HttpWebResponse)
                            Using responseStream As Stream = installFileDownloadResponse.GetResponseStream
                                Dim actualBuffer(chunkSize - 1) As Byte
                                Dim actualNrOfReadBytes As ULong
                                Dim downloadedBytes As ULong
                                Dim downloadedBytesDuringSecond As ULong

                                ' Continuously measure downloaded data to infer actual transfer rate (used to calculate a 
                                ' fitting chunkRate which allows to transmit data in one second chunks)
                                Dim sw As New Stopwatch
                                sw.Start()

                                Do
                                    ' Cancel download
                                    If CancelDownload Then
                                        CancelDownload = False
                                        writeDownloadedFileStream.Close()
                                        installFileDownloadRequest.Abort()
                                        installFileDownloadResponse.Close()
                                        ' Delete target file after cancel.
                                        Dim f As New FileInfo(clientSavePath & "\" & downloadFileInfo.NameAndExtension)
                                        f.Delete()

                                        RaiseEvent DownloadCancelled(Me, New EventArguments.DownloadEventArgs(downloadedBytes, remoteFileSize, downloadFileInfo.NameAndExtension, String.Empty, String.Empty))

                                        Return False
                                    End If

                                    actualNrOfReadBytes = responseStream.Read(actualBuffer, 0, actualBuffer.Length)
                                    downloadedBytes += actualNrOfReadBytes
                                    If Not actualNrOfReadBytes = 0L Then
                                        ' Shrink array containing the last received bytes only before writing data to file. Dont shrink buffer as you read from stream
                                        ' Besides actualBuffer must be able to contain up to chunkSize Bytes to minimize latency before an actual download progress event gets raised.
                                        If actualNrOfReadBytes < chunkSize Then ReDim Preserve actualBuffer(Convert.ToInt32(actualNrOfReadBytes - 1))

                                        writeDownloadedFileStream.Write(actualBuffer, 0, actualNrOfReadBytes)   ' Open writer process

                                        If sw.ElapsedMilliseconds >= 1000 Then

                                            downloadedBytesDuringSecond += actualNrOfReadBytes

                                            RaiseEvent DownloadedNrOfBytes(Me, New EventArguments.DownloadEventArgs(downloadedBytesDuringSecond, remoteFileSize, downloadFileInfo.NameAndExtension, clientSavePath, Web.WebHelper.ByteValueConverter(downloadedBytesDuringSecond, 0UL) & "/s"))

                                            downloadedBytesDuringSecond = 0L
                                            sw.Restart()
                                        Else

                                            downloadedBytesDuringSecond += actualNrOfReadBytes

                                        End If
                                    End If
                                Loop While Not actualNrOfReadBytes = 0

                            End Using
                        End Using
                    End Using
                End Using

                Return True
            Catch ex As WebException
                DeletePartialFile(clientSavePath & "\" & downloadFileInfo.NameAndExtension)
                Return False
            Catch ex As Exception
                DeletePartialFile(clientSavePath & "\" & downloadFileInfo.NameAndExtension)
                Return False
            End Try

        End Function

        Private Shared Sub DeletePartialFile(ByVal filePath As String)
            Try
                System.IO.File.Delete(filePath)
            Catch
            End Try
        End Sub

#End Region

    End Class

End Namespace
