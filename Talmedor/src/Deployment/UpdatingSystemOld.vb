Imports System.Management
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Windows.Threading
Imports Talmedor.Crypto


Namespace Deployment
    ''' <summary>
    ''' Checks an FTP server for newer copies of a set of local files, downloads them and hands them
    ''' to an external patcher. The usual order is CheckForUpdates, then StartDownload, then
    ''' StartPatchingProcess; each later step works on the _updateInformation list that the check
    ''' filled.
    ''' </summary>
    Public Class UpdatingSystemOld

        ''' <summary>
        ''' These are the local files that remote entries are compared against. Matching is by name
        ''' plus extension only, so the folder part of a path plays no role.
        ''' </summary>
        Private ReadOnly _filesToMonitor As List(Of FileSystem.FileInformationExtended)
        Private ReadOnly _remoteUpdateInformationFileName As String
        ''' <summary>
        ''' Filled by ListDirectory at the start of each CheckForUpdates. It is used to find the
        ''' version info file and to supply the size and timestamp of each parsed entry.
        ''' </summary>
        Private _remoteFileListing As List(Of FtpLineResult)
        Private _guiDispatcher As Dispatcher
        Public Property GuiDispatcher As Dispatcher
            Get
                Return _guiDispatcher
            End Get
            Set(value As Dispatcher)
                ' The comparison is by reference, so assigning the same dispatcher again does
                ' nothing.
                If _guiDispatcher Is value Then Return
                _guiDispatcher = value
            End Set
        End Property

        Public Event CheckForUpdatesStarted(sender As Object, e As EventArgs)
        Public Event CheckForUpdatesEnded(sender As Object, e As EventArgs)
        Public Event DownloadedNrOfBytesText(sender As Object, e As Deployment.EventArguments.DownloadEventArgs)
        Public Event DownloadedNrOfBytes(sender As Object, e As Deployment.EventArguments.DownloadEventArgs)
        Public Event UpdateAvailable(sender As Object, e As Deployment.EventArguments.UpdateAvailableEventArgs)
        Public Event UpdateDownloadStarted(sender As Object, e As Deployment.EventArguments.UpdateDownloadStartedEventArgs)
        Public Event UpdateDownloadFinished(sender As Object, e As Deployment.EventArguments.UpdateDownloadStartedEventArgs)

        ''' <summary>
        ''' These delegates give BeginInvoke a typed target when progress events are marshalled to
        ''' the GUI dispatcher.
        ''' </summary>
        Public Delegate Sub DownloadedNrOfBytesDelegate(sender As Object, e As Deployment.EventArguments.DownloadEventArgs)
        Public Delegate Sub DownloadedNrOfBytesTextDelegate(sender As Object, e As Deployment.EventArguments.DownloadEventArgs)

        Private WithEvents _myFtp As Ftp
        ''' <summary>
        ''' With a dispatcher, the event is queued with BeginInvoke and raised later on the
        ''' dispatcher's thread, without blocking the download. Without one, it is raised directly
        ''' on whatever thread the Ftp object raised it.
        ''' </summary>
        Private Sub _myFtp_DownloadedNrOfBytes(sender As Object, e As EventArguments.DownloadEventArgs) Handles _myFtp.DownloadedNrOfBytes
            If (GuiDispatcher Is Nothing) Then
                Me.OnDownloadedNrOfBytes(sender, e)
            Else
                Dim handler As New DownloadedNrOfBytesDelegate(AddressOf OnDownloadedNrOfBytes)
                GuiDispatcher.BeginInvoke(handler, sender, e)
            End If
        End Sub

        Private Sub OnDownloadedNrOfBytes(sender As Object, e As Deployment.EventArguments.DownloadEventArgs)
            RaiseEvent DownloadedNrOfBytes(sender, e)
        End Sub

        ''' <summary>
        ''' This routes the text progress event to the GUI thread in the same way as the byte-count
        ''' event.
        ''' </summary>
        Private Sub _myFtp_DownloadedNrOfBytesText(sender As Object, e As EventArguments.DownloadEventArgs) Handles _myFtp.DownloadedNrOfBytesText
            If (GuiDispatcher Is Nothing) Then
                Me.OnDownloadedNrOfBytesText(sender, e)
            Else
                Dim handler As New DownloadedNrOfBytesTextDelegate(AddressOf OnDownloadedNrOfBytesText)
                GuiDispatcher.BeginInvoke(handler, sender, e)
            End If
        End Sub
        Private Sub OnDownloadedNrOfBytesText(sender As Object, e As Deployment.EventArguments.DownloadEventArgs)
            RaiseEvent DownloadedNrOfBytesText(sender, e)
        End Sub

        Public ReadOnly Property IsUpdateAvailable As Boolean
            Get
                ' This is False before any check has run, because the list starts empty.
                Return (_updateInformation.Count <> 0)
            End Get
        End Property

        ''' <summary>
        ''' Only the failure paths set this, and nothing resets it, so after a later successful
        ''' check it still holds the last failure message.
        ''' </summary>
        Private _status As String
        Public ReadOnly Property Status As String
            Get
                Return _status
            End Get
        End Property

        Private ReadOnly _updateDownloadDirectory As String
        Private ReadOnly _patcherInfo As FileSystem.FileInformationExtended
        Private ReadOnly _serverInfo As ServerInformation
        Private ReadOnly _fileToRun As FileSystem.FileInformationExtended
        Private ReadOnly _iconToUse As FileSystem.FileInformationExtended

        ''' <summary>
        ''' VersionPattern is tried first. For "bin/App.exe:1.2.3 -- fix" it gives RelativeFilePath
        ''' "bin/App.exe" and Version "1.2.3". For "data/cfg.xml: / -Checksum -- note"
        ''' VersionPattern fails, because after the colon the space cannot start " -- ". ModePattern
        ''' then gives RelativeFilePath "data/cfg.xml", Mode "Checksum" and Description "note".
        ''' </summary>
        Private ReadOnly _patternsTable As New Dictionary(Of String, Regex) From {
            {"ModePattern", New Regex("^(?<RelativeFilePath>.*): \/ -(?<Mode>[^\s]*)( -- (?<Description>.*))?$",
                RegexOptions.Compiled)},
            {"VersionPattern", New Regex("^(?<RelativeFilePath>.*):(?<Version>[^\/\s]*)( -- (?<Description>.*))?$",
                RegexOptions.Compiled)}
        }

        Private ReadOnly _updateInformation As New List(Of FileSystem.RemoteFileInformationExt)
        ''' <summary>
        ''' This returns the live list rather than a copy, so changes a caller makes here are what
        ''' StartDownload and StartPatchingProcess use.
        ''' </summary>
        Public ReadOnly Property UpdateInformation As List(Of FileSystem.RemoteFileInformationExt)
            Get
                Return _updateInformation
            End Get
        End Property

        ''' <summary>
        ''' The Ftp client is created here from serverInfo and handles every listing and download.
        ''' No argument is checked.
        ''' </summary>
        Public Sub New(filesToMonitor As List(Of FileSystem.FileInformationExtended), updateDownloadDirectory As String, patcherInfo As FileSystem.FileInformationExtended, serverInfo As ServerInformation, remoteUpdateInformationFileName As String, iconToUse As FileSystem.FileInformationExtended, fileToRun As FileSystem.FileInformationExtended, Optional uiDispatcher As Dispatcher = Nothing)
            _filesToMonitor = filesToMonitor
            _updateDownloadDirectory = updateDownloadDirectory
            _patcherInfo = patcherInfo
            _serverInfo = serverInfo
            _myFtp = New Ftp(serverInfo)
            _remoteUpdateInformationFileName = remoteUpdateInformationFileName
            GuiDispatcher = uiDispatcher
            _fileToRun = fileToRun
            _iconToUse = iconToUse
        End Sub

        ''' <summary>
        ''' The command line is: the quoted run-file name followed by " Patcher", the icon path, the
        ''' run-file path, and then one quoted path per queued update inside the download folder.
        ''' With two updates the patcher gets five quoted arguments. It returns False when nothing
        ''' is queued or the patcher file is missing. Process.Start does not wait for the patcher to
        ''' finish.
        ''' </summary>
        Public Function StartPatchingProcess() As Boolean
            If (_updateInformation.Count = 0) Then Return False
            If (_patcherInfo.Exists()) Then
                Dim args As String = $"""{_fileToRun.Name} Patcher"""
                args &= $" ""{_iconToUse.FullPath}"""
                args &= $" ""{_fileToRun.FullPath}"""
                For Each remoteFile As FileSystem.RemoteFileInformationExt In _updateInformation
                    args &= $" ""{_updateDownloadDirectory}\{remoteFile.NameAndExtension}"""
                Next
                Process.Start(_patcherInfo.FullPath, args)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Each line is tried as a version line, then as a mode line, and a line that matches
        ''' neither is skipped. A match is kept only if the listing holds a file with the same name
        ''' and extension; the first such entry supplies the size and timestamp. Version lines pass
        ''' an empty mode and Nothing as the description. Mode lines pass an empty version.
        ''' </summary>
        Private Function ParseResult(resultLines As String(), fileList As List(Of FtpLineResult)) As List(Of FileSystem.RemoteFileInformationExt)
            Dim returnList As New List(Of FileSystem.RemoteFileInformationExt)
            Dim regexResult As Match
            For Each sLine As String In resultLines
                regexResult = _patternsTable("VersionPattern").Match(sLine)
                If (regexResult.Success) Then
                    Dim relativeFilePath As String = regexResult.Groups("RelativeFilePath").Value
                    Dim version As String = regexResult.Groups("Version").Value
                    Dim fiTmp = New FileSystem.FileInformation(relativeFilePath)
                    Dim flrTmp As FtpLineResult = Nothing
                    For Each lineResult As FtpLineResult In fileList
                        If lineResult.Name = fiTmp.NameAndExtension Then
                            flrTmp = lineResult
                            Exit For
                        End If
                    Next
                    ' The URL is the server Url followed directly by the relative path, with no
                    ' separator added, so Url must end in one.
                    If flrTmp IsNot Nothing Then _
                        returnList.Add(New FileSystem.RemoteFileInformationExt(_serverInfo.Url + relativeFilePath, String.Empty,
                            version, CType(flrTmp.Size, ULong), flrTmp.TimeStamp, Nothing))
                Else
                    regexResult = _patternsTable("ModePattern").Match(sLine)
                    If regexResult.Success Then
                        Dim relativeFilePath As String = regexResult.Groups("RelativeFilePath").Value
                        Dim mode As String = regexResult.Groups("Mode").Value
                        Dim description As String = regexResult.Groups("Description").Value
                        Dim fiTmp = New FileSystem.FileInformation(relativeFilePath)
                        Dim flrTmp As FtpLineResult = Nothing
                        For Each lineResult As FtpLineResult In fileList
                            If lineResult.Name = fiTmp.NameAndExtension Then
                                flrTmp = lineResult
                                Exit For
                            End If
                        Next
                        If flrTmp IsNot Nothing Then _
                            returnList.Add(New FileSystem.RemoteFileInformationExt(_serverInfo.Url + relativeFilePath,
                                mode, String.Empty, CType(flrTmp.Size, ULong), flrTmp.TimeStamp, description))
                    End If
                End If
            Next
            Return returnList
        End Function

        ''' <summary>
        ''' Being an Async Sub, this cannot be awaited, so callers learn that it finished through
        ''' CheckForUpdatesEnded. The directory listing runs synchronously on the calling thread.
        ''' Only the download and the comparison run on the thread pool, and code after each Await
        ''' resumes on the caller's context.
        ''' </summary>
        Public Async Sub CheckForUpdates()
            If (_filesToMonitor.Count = 0) Then Return
            _updateInformation.Clear()
            RaiseEvent CheckForUpdatesStarted(Me, Nothing)
            _remoteFileListing = New List(Of FtpLineResult)
            _myFtp.ListDirectory(_remoteFileListing)

            Dim remoteFileSize As ULong
            Dim infoFileExists As Boolean
            ' The listed size of the info file is passed to the download as its expected length.
            For Each fileInfo In _remoteFileListing
                If (fileInfo.Name = _remoteUpdateInformationFileName) Then
                    remoteFileSize = CType(fileInfo.Size, ULong)
                    infoFileExists = True
                    Exit For
                End If
            Next
            If Not infoFileExists Then
                _status = "Couldn't locate a version info file on the server."
                RaiseEvent CheckForUpdatesEnded(Me, Nothing)
                Return
            End If

            Dim versionInfoFileContent As String = String.Empty
            ' Content is read from versionInfoFileContent after the await, so DownloadTextFile has
            ' to fill it through that argument.
            Dim res As Boolean = Await Task.Run(
                Function() _myFtp.DownloadTextFile(_serverInfo.Url & _remoteUpdateInformationFileName, versionInfoFileContent, remoteFileSize, 4096, True))

            If Not res Then
                _status = "Couldn't download the version info file from the server."
                RaiseEvent CheckForUpdatesEnded(Me, Nothing)
                Return
            End If

            ' Blank entries are dropped, so empty lines between CRLF breaks never reach
            ' ParseResult.
            Dim results() As String = versionInfoFileContent.Split({vbCrLf},
                StringSplitOptions.RemoveEmptyEntries)

            Dim parsedResult As List(Of FileSystem.RemoteFileInformationExt) = ParseResult(results, _remoteFileListing)

            ' CheckUpdateInformation appends to _updateInformation on a pool thread. The events
            ' below fire only after it completes.
            Await Task.Run(Sub() CheckUpdateInformation(parsedResult))

            RaiseEvent CheckForUpdatesEnded(Me, Nothing)
            ' UpdateAvailable follows CheckForUpdatesEnded and fires only when something was
            ' queued. It passes the live list.
            If (Me.IsUpdateAvailable) Then _
                RaiseEvent UpdateAvailable(Me, New Deployment.EventArguments.UpdateAvailableEventArgs(_updateInformation, False))
        End Sub

        ''' <summary>
        ''' A remote file with no local counterpart of the same name is always queued. Otherwise its
        ''' CheckMode decides: Version queues it when the remote version is higher, and Checksum
        ''' when the local SHA-512 differs. CreationAndSize queues it when the sizes differ, or when
        ''' the sizes are equal but the remote creation time is later than the local last write. For
        ''' example, 1000 bytes each, remote 10:05 and local 10:00, so it is queued. A mode outside
        ''' these three queues nothing.
        ''' </summary>
        Private Sub CheckUpdateInformation(ByRef updateInfo As List(Of FileSystem.RemoteFileInformationExt))
            Dim fiTmp As FileSystem.FileInformationExtended = Nothing

            For Each remoteFileInfo As FileSystem.RemoteFileInformationExt In updateInfo
                fiTmp = Nothing
                For Each fileInfo As FileSystem.FileInformationExtended In _filesToMonitor
                    If fileInfo.NameAndExtension = remoteFileInfo.NameAndExtension Then
                        fiTmp = fileInfo
                        Exit For
                    End If
                Next
                If fiTmp Is Nothing Then
                    _updateInformation.Add(remoteFileInfo)
                    Continue For
                End If
                Select Case remoteFileInfo.CheckMode
                    Case Deployment.Enums.UpdateCheckModes.Version
                        If (remoteFileInfo.FileVersion > fiTmp.FileVersion) Then _updateInformation.Add(remoteFileInfo)
                    Case Deployment.Enums.UpdateCheckModes.CreationAndSize
                        If remoteFileInfo.Size <> fiTmp.Size Then
                            _updateInformation.Add(remoteFileInfo)
                        ElseIf Not remoteFileInfo.CreationTime <= fiTmp.LastWriteTime Then
                            _updateInformation.Add(remoteFileInfo)
                        End If
                    Case Deployment.Enums.UpdateCheckModes.Checksum
                        If CryptoAlgorithms.GetChecksum(fiTmp.FullPath, Crypto.Enums.HashAlgorithms.Sha512) _
                            <> remoteFileInfo.Checksum Then _updateInformation.Add(remoteFileInfo)
                End Select
            Next
        End Sub

        Private Sub SerializeUpdateInfo()
            Dim fi As New IO.FileInfo(_updateDownloadDirectory)
            If Not fi.Directory.Exists Then fi.Directory.Create()
            Using fs As New IO.FileStream(_updateDownloadDirectory + "updateInfo.dat", IO.FileMode.Create,
                                          IO.FileAccess.ReadWrite, IO.FileShare.Read)
                ' The whole list is written with BinaryFormatter, and FileMode.Create replaces any
                ' earlier file.
                Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                bf.Serialize(fs, _updateInformation)
            End Using
        End Sub

        ''' <summary>
        ''' The total announced to listeners is the sum of all queued sizes; for example, 100 and
        ''' 250 bytes are reported as 350. Files download one at a time on the thread pool, in list
        ''' order.
        ''' </summary>
        Public Async Sub StartDownload()
            Dim downloadSize As ULong = 0UL
            If _updateInformation.Count = 0 Then Return
            For Each remoteFileInfo As FileSystem.RemoteFileInformationExt In _updateInformation
                downloadSize += remoteFileInfo.Size
            Next
            RaiseEvent UpdateDownloadStarted(Me, New Deployment.EventArguments.UpdateDownloadStartedEventArgs(downloadSize))
            For Each remoteFileInfo As FileSystem.RemoteFileInformationExt In _updateInformation
                Dim downloaded As Boolean = Await Task.Run(
                    Function() _myFtp.DownloadFile(remoteFileInfo.FullPath, _updateDownloadDirectory, remoteFileInfo.Size,
                        4096))
                ' The first failure stops the loop. Files already fetched stay on disk, and
                ' UpdateDownloadFinished is not raised, so only Status reports the failure.
                If Not downloaded Then
                    _status = "Couldn't download an update file from the server."
                    Return
                End If
            Next
            RaiseEvent UpdateDownloadFinished(Me, New Deployment.EventArguments.UpdateDownloadStartedEventArgs(downloadSize))
        End Sub

    End Class

End Namespace
