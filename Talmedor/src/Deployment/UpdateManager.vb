Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Windows.Threading
Imports Talmedor.Deployment.EventArguments
Imports Talmedor.Util
Imports Talmedor.Util.EventArguments

Namespace Deployment

    ''' <summary>
    ''' Checks whether local files are out of date against a version-info text file on an FTP or
    ''' HTTP update server, downloads the outdated files into a local directory and starts an
    ''' external patcher process that receives their paths. CheckForUpdates lists the remote
    ''' directory, downloads the info file and parses its lines against that listing.
    ''' CheckUpdateInformation then compares each entry with the monitored local files and fills
    ''' _updateInformation, which IsUpdateAvailable, StartDownload and StartPatchingProcess all
    ''' read. Callers must construct the manager, call Initialize, then CheckForUpdates, and only
    ''' after UpdateAvailable call StartDownload and finally StartPatchingProcess. Progress events
    ''' from the transfer services are marshalled onto the WPF dispatcher.
    ''' </summary>
    Public Class UpdateManager

        Inherits NotifyPropertyChangedExtObject

#Region "Fields"
        ''' <summary>
        ''' Local files compared with the server's entries by file name and extension;
        ''' CheckForUpdates does nothing while this list is empty.
        ''' </summary>
        Private ReadOnly _filesToMonitor As List(Of FileSystem.FileInformationExtended)

        ''' <summary>
        ''' Target folder for downloads, also used to build the file paths handed to the patcher.
        ''' </summary>
        Private ReadOnly _updateDownloadDirectory As String

        ''' <summary>
        ''' Executable started by StartPatchingProcess; nothing is launched if it does not exist.
        ''' </summary>
        Private _patcherInfo As FileSystem.FileInformationExtended

        ''' <summary>
        ''' Shared with both transfer services; its Url is prefixed to FTP file paths.
        ''' </summary>
        Private ReadOnly _serverInfo As ServerInformation

        Private _fileToRun As FileSystem.FileInformationExtended

        Private _iconToUse As FileSystem.FileInformationExtended

        ''' <summary>
        ''' Name of the version-info file looked up in the remote listing during each check.
        ''' </summary>
        Private _remoteUpdateInformationFileName As String

        ''' <summary>
        ''' When blank, StartDownload skips fetching update instructions altogether.
        ''' </summary>
        Private _remoteUpdateInstructionsFileName As String

        Private _listDirectoryScriptName As String

        Private _fileDownloadScriptName As String

        ''' <summary>
        ''' Alternative script names used only when CheckSecondarySource is set and both secondary
        ''' names are non-blank.
        ''' </summary>
        Private _listDirectoryScriptNameSecondary As String

        Private _fileDownloadScriptNameSecondary As String

        Private ReadOnly _patternsTable As New Dictionary(Of String, Regex) From {{
            "ModePattern",
            New Regex("^(?<RelativeFilePath>.*): \/ -(?<Mode>[^\s]*)( -- (?<Description>.*))?$",
                        RegexOptions.Compiled)},
                                                                                  {"VersionPattern",
                                                                                   New Regex(
                                                                                       "^(?<RelativeFilePath>.*):(?<Version>[^\/\s]*)( -- (?<Description>.*))?$",
                                                                                       RegexOptions.Compiled)}}

        ''' <summary>
        ''' Listing from the last HTTP check, reused by GetUpdateInstructionsHttp so the directory
        ''' is not listed twice.
        ''' </summary>
        Private _remoteFileListing As List(Of FileSystem.RemoteFileInformation)

        ''' <summary>
        ''' WithEvents lets the Handles clauses below forward this service's progress events.
        ''' </summary>
        Private WithEvents _ftpManager As Ftp

        Private WithEvents _httpUpdateManager As HttpUpdateService

        ''' <summary>
        ''' Defaults to HTTP; selects the transport in both CheckForUpdates and StartDownload.
        ''' </summary>
        Private _updateMode As Deployment.Enums.UpdateModes = Enums.UpdateModes.Http

        ''' <summary>
        ''' Cleared at the start of every check and filled only by CheckUpdateInformation with the
        ''' files that need replacing.
        ''' </summary>
        Private ReadOnly _updateInformation As List(Of FileSystem.RemoteFileInformationExt) =
                    New List(Of FileSystem.RemoteFileInformationExt)()

        Private _updateInstructions As List(Of UpdateInstruction) = New List(Of UpdateInstruction)()

        ''' <summary>
        ''' Enables the retry against the secondary scripts when the primary HTTP check finds
        ''' nothing.
        ''' </summary>
        Private _checkSecondarySource As Boolean
#End Region

#Region "Properties"
        Public ReadOnly Property FtpManager As Ftp
            Get
                Return _ftpManager
            End Get
        End Property

        Public ReadOnly Property HttpUpdateManager As HttpUpdateService
            Get
                Return _httpUpdateManager
            End Get
        End Property

        ''' <summary>
        ''' Raises PropertyChanged only on a real change. Changing it between a check and
        ''' StartDownload makes the download use a different transport than the check.
        ''' </summary>
        Public Property UpdateMode As Enums.UpdateModes
            Get
                Return _updateMode
            End Get
            Set
                If _updateMode <> Value Then
                    _updateMode = Value
                    OnPropertyChanged("UpdateMode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Derived from the list on every read, so no change notification is raised for it.
        ''' </summary>
        Public ReadOnly Property IsUpdateAvailable As Boolean
            Get
                Return _updateInformation.Count <> 0
            End Get
        End Property

        ''' <summary>
        ''' Returns the live list rather than a copy; it is emptied by the next CheckForUpdates.
        ''' </summary>
        Public ReadOnly Property UpdateInformation As List(Of FileSystem.RemoteFileInformationExt)
            Get
                Return _updateInformation
            End Get
        End Property

        ''' <summary>
        ''' ParseInstructions assigns the field directly, so instructions loaded during a download
        ''' raise no PropertyChanged.
        ''' </summary>
        Public Property UpdateInstructions As List(Of UpdateInstruction)
            Get
                Return _updateInstructions
            End Get
            Set
                If _updateInstructions IsNot Value Then
                    _updateInstructions = Value
                    OnPropertyChanged("UpdateInstructions")
                End If
            End Set
        End Property

        Public Property CheckSecondarySource As Boolean
            Get
                Return _checkSecondarySource
            End Get
            Set
                If _checkSecondarySource <> Value Then
                    _checkSecondarySource = Value
                    OnPropertyChanged("CheckSecondarySource")
                End If
            End Set
        End Property
#End Region

#Region "Deployment.EventArgs"
        Public Event CheckForUpdatesStarted(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CheckForUpdatesEnded(ByVal sender As Object, ByVal e As EventArgs)
        Public Event UpdateErrorOccurred(ByVal sender As Object, ByVal e As MessageEventArgs)
        ''' <summary>
        ''' Both progress events and DownloadCancelled are raised through the dispatcher, so
        ''' subscribers run on the UI thread.
        ''' </summary>
        Public Event DownloadedNrOfBytesText(ByVal sender As Object, ByVal e As DownloadEventArgs)
        Public Event DownloadedNrOfBytes(ByVal sender As Object, ByVal e As DownloadEventArgs)
        Public Event DownloadCancelled(ByVal sender As Object, ByVal e As DownloadEventArgs)
        Public Event UpdateAvailable(ByVal sender As Object, ByVal e As UpdateAvailableEventArgs)
        Public Event UpdateDownloadStarted(ByVal sender As Object, ByVal e As UpdateDownloadStartedEventArgs)
        Public Event UpdateDownloadFinished(ByVal sender As Object, ByVal e As UpdateDownloadStartedEventArgs)
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Both transfer services are created here from the same server information; nothing is
        ''' contacted until a check starts.
        ''' </summary>
        Public Sub New(filesToMonitor As List(Of FileSystem.FileInformationExtended),
                       updateDownloadDirectory As String,
                       serverInfo As ServerInformation)
            _filesToMonitor = filesToMonitor
            _updateDownloadDirectory = updateDownloadDirectory
            _serverInfo = serverInfo

            _ftpManager = New Ftp(serverInfo)
            _httpUpdateManager = New HttpUpdateService(serverInfo)
        End Sub

        ''' <summary>
        ''' Must run before any check, because the remote file names and script names it stores are
        ''' read by every check and download.
        ''' </summary>
        Public Sub Initialize(remoteUpdateInformationFileName As String,
                              remoteUpdateInstructionsFileName As String,
                              listDirectoryScriptName As String,
                              fileDownloadScriptName As String,
                              patcherInfo As FileSystem.FileInformationExtended,
                              iconToUse As FileSystem.FileInformationExtended,
                              fileToRun As FileSystem.FileInformationExtended,
                              Optional listDirectoryScriptNameSecondary As String = Nothing,
                              Optional fileDownloadScriptNameSecondary As String = Nothing)
            _remoteUpdateInformationFileName = remoteUpdateInformationFileName
            _remoteUpdateInstructionsFileName = remoteUpdateInstructionsFileName
            ' Only the primary script names are pushed into the HTTP service; the secondary pair
            ' is swapped in temporarily when needed.
            _httpUpdateManager.ListDirectoryScriptName = listDirectoryScriptName
            _httpUpdateManager.DownloadFileScriptName = fileDownloadScriptName

            _listDirectoryScriptName = listDirectoryScriptName
            _listDirectoryScriptNameSecondary = listDirectoryScriptNameSecondary
            _fileDownloadScriptName = fileDownloadScriptName
            _fileDownloadScriptNameSecondary = fileDownloadScriptNameSecondary

            _patcherInfo = patcherInfo
            _fileToRun = fileToRun
            _iconToUse = iconToUse
        End Sub
#End Region

#Region "Methods"

        ''' <summary>
        ''' The comparison is the exact string ".pdb" against each file's Extension.
        ''' </summary>
        Public Sub RemovePdbFromMonitor()
            If _filesToMonitor Is Nothing Then Return

            ' Walks backwards so RemoveAt does not shift items that are still unvisited; walking
            ' forwards over two adjacent .pdb files would skip the second one.
            For i As Integer = _filesToMonitor.Count - 1 To 0 Step -1
                If _filesToMonitor(i).Extension = ".pdb" Then
                    _filesToMonitor.RemoveAt(i)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns True once the patcher process has been started; it does not wait for the patcher
        ''' to finish.
        ''' </summary>
        Public Function StartPatchingProcess() As Boolean
            Dim result = False

            If _updateInformation.Count = 0 Then
                Return False
            End If

            ' A missing patcher leaves result False even when updates are pending.
            If _patcherInfo.Exists Then
                ' Builds quoted arguments. For Name "App", icon "C:\a\app.ico", run path
                ' "C:\a\App.exe" and one update "App.exe" in "C:\dl", the result is "App Patcher"
                ' "C:\a\app.ico" "C:\a\App.exe" "C:\dl\App.exe".
                Dim commandLine As String = String.Format("""{0} Patcher""", _fileToRun.Name)
                commandLine += String.Format(" ""{0}""", _iconToUse.FullPath)
                commandLine += String.Format(" ""{0}""", _fileToRun.FullPath)

                ' One argument per pending file, in the order they were found, pointing at where
                ' StartDownload saved it.
                For Each update In _updateInformation
                    commandLine += String.Format(" ""{0}\{1}""", _updateDownloadDirectory, update.NameAndExtension)
                Next

                ' Any failure to launch turns into a False result instead of an exception.
                Try
                    Process.Start(_patcherInfo.FullPath, commandLine)
                Catch ex As Exception
                    Return False
                End Try

                result = True

            End If

            Return result
        End Function

#Region "Deployment.EventArgs Handling"
        ''' <summary>
        ''' Shared signature for every dispatcher-marshalled forwarder below.
        ''' </summary>
        Public Delegate Sub DownloadedDelegate(ByVal sender As Object, ByVal e As DownloadEventArgs)

        ''' <summary>
        ''' One handler serves both transports, so subscribers see the same event whichever mode is
        ''' active.
        ''' </summary>
        Private Sub DownloadedNrOfBytesHandler(ByVal sender As Object, ByVal e As DownloadEventArgs) _
            Handles _ftpManager.DownloadedNrOfBytes, _httpUpdateManager.DownloadedNrOfBytes
            Dim d As New DownloadedDelegate(AddressOf OnDownloadedNrOfBytes)
            ' BeginInvoke queues the re-raise without blocking the transfer thread. A current WPF
            ' Application must exist for this call to work.
            Windows.Application.Current.Dispatcher.BeginInvoke(d, sender, e)
        End Sub

        Private Sub OnDownloadedNrOfBytes(ByVal sender As Object, ByVal e As DownloadEventArgs)
            RaiseEvent DownloadedNrOfBytes(sender, e)
        End Sub

        Private Sub DownloadedNrOfBytesTextHandler(ByVal sender As Object, ByVal e As DownloadEventArgs) _
            Handles _ftpManager.DownloadedNrOfBytesText, _httpUpdateManager.DownloadedNrOfBytesText
            Dim d As New DownloadedDelegate(AddressOf OnDownloadedNrOfBytesText)
            Windows.Application.Current.Dispatcher.BeginInvoke(d, sender, e)
        End Sub

        Private Sub OnDownloadedNrOfBytesText(ByVal sender As Object, ByVal e As DownloadEventArgs)
            RaiseEvent DownloadedNrOfBytesText(sender, e)
        End Sub

        ''' <summary>
        ''' Only the HTTP service's cancellation is forwarded.
        ''' </summary>
        Private Sub DownloadedCancelledHandler(ByVal sender As Object, ByVal e As DownloadEventArgs) _
            Handles _httpUpdateManager.DownloadCancelled
            Dim d As New DownloadedDelegate(AddressOf OnDownloadedCancelled)
            Windows.Application.Current.Dispatcher.BeginInvoke(d, sender, e)
        End Sub

        Private Sub OnDownloadedCancelled(ByVal sender As Object, ByVal e As DownloadEventArgs)
            RaiseEvent DownloadCancelled(sender, e)
        End Sub
#End Region

#Region "Parse"
        ''' <summary>
        ''' Turns info-file lines into update entries for FTP, keeping only lines whose file name
        ''' also appears in the FTP listing.
        ''' </summary>
        Private Function ParseResult(resultLines() As String,
                                     fileList As List(Of FtpLineResult)) As List(Of FileSystem.RemoteFileInformationExt)
            Dim list = New List(Of FileSystem.RemoteFileInformationExt)()

            For Each line In resultLines
                ' Lines matching neither pattern are ignored silently.
                Dim match = _patternsTable("VersionPattern").Match(line)
                If match.Success Then
                    'NOTE Expand the capture groups
                    '<RelativeFilePath>
                    '<Version>
                    '<Description>
                    Dim relativeFilePart = match.Groups("RelativeFilePath").Value
                    Dim versionPart = match.Groups("Version").Value

                    Dim fileInfo As New FileSystem.FileInformation(relativeFilePart)

                    Dim fileListItem As FtpLineResult = Nothing

                    ' Matching uses only name and extension, so the first listing entry with that
                    ' name wins whatever its directory.
                    For Each flitem In fileList
                        If flitem.Name <> fileInfo.NameAndExtension Then Continue For

                        fileListItem = flitem
                        Exit For
                    Next

                    If fileListItem IsNot Nothing Then
                        ' FTP entries take the server Url in front of the relative path, with size
                        ' and timestamp from the listing rather than from the info file.
                        list.Add(New FileSystem.RemoteFileInformationExt(_serverInfo.Url & relativeFilePart,
                                                                         String.Empty, versionPart, fileListItem.Size,
                                                                         fileListItem.TimeStamp, Nothing))
                    End If
                Else
                    ' Mode lines carry a description; version lines pass Nothing for it.
                    match = _patternsTable("ModePattern").Match(line)
                    If match.Success Then
                        'NOTE Expand the capture groups
                        '<RelativeFilePath>
                        '<Mode>
                        '<Description>
                        Dim relativeFilePart = match.Groups("RelativeFilePath").Value
                        Dim modePart = match.Groups("Mode").Value
                        Dim descriptionPart = match.Groups("Description").Value

                        Dim fileInfo As New FileSystem.FileInformation(relativeFilePart)

                        Dim fileListItem As FtpLineResult = Nothing

                        For Each flitem In fileList
                            If flitem.Name <> fileInfo.NameAndExtension Then Continue For

                            fileListItem = flitem
                            Exit For
                        Next

                        If fileListItem IsNot Nothing Then
                            list.Add(New FileSystem.RemoteFileInformationExt(_serverInfo.Url & relativeFilePart,
                                                                             modePart, String.Empty, fileListItem.Size,
                                                                             fileListItem.TimeStamp, descriptionPart))
                        End If
                    End If
                End If
            Next

            Return list
        End Function

        ''' <summary>
        ''' HTTP counterpart of ParseResult: it matches against the HTTP listing, keeps the path
        ''' relative and takes the time from CreationTime.
        ''' </summary>
        Private Function ParseResultHttp(resultLines() As String,
                                     fileList As List(Of FileSystem.RemoteFileInformation)) _
            As List(Of FileSystem.RemoteFileInformationExt)
            Dim list = New List(Of FileSystem.RemoteFileInformationExt)()

            For Each line In resultLines
                Dim match = _patternsTable("VersionPattern").Match(line)
                If match.Success Then
                    'NOTE Expand the capture groups
                    '<RelativeFilePath>
                    '<Version>
                    '<Description>
                    Dim relativeFilePart = match.Groups("RelativeFilePath").Value
                    Dim versionPart = match.Groups("Version").Value

                    Dim fileInfo As New FileSystem.FileInformation(relativeFilePart)

                    Dim fileListItem As FileSystem.RemoteFileInformation = Nothing

                    For Each flitem In fileList
                        If flitem.NameAndExtension <> fileInfo.NameAndExtension Then Continue For

                        fileListItem = flitem
                        Exit For
                    Next

                    If fileListItem IsNot Nothing Then
                        ' The path stays relative because the HTTP service fetches files through
                        ' its download script and needs no server Url prefix.
                        list.Add(New FileSystem.RemoteFileInformationExt(relativeFilePart,
                                                                         String.Empty, versionPart, fileListItem.Size,
                                                                         fileListItem.CreationTime, Nothing))
                    End If
                Else
                    match = _patternsTable("ModePattern").Match(line)
                    If match.Success Then
                        'NOTE Expand the capture groups
                        '<RelativeFilePath>
                        '<Mode>
                        '<Description>
                        Dim relativeFilePart = match.Groups("RelativeFilePath").Value
                        Dim modePart = match.Groups("Mode").Value
                        Dim descriptionPart = match.Groups("Description").Value

                        Dim fileInfo As New FileSystem.FileInformation(relativeFilePart)

                        Dim fileListItem As FileSystem.RemoteFileInformation = Nothing

                        For Each flitem In fileList
                            If flitem.NameAndExtension <> fileInfo.NameAndExtension Then Continue For

                            fileListItem = flitem
                            Exit For
                        Next

                        If fileListItem IsNot Nothing Then
                            list.Add(New FileSystem.RemoteFileInformationExt(relativeFilePart,
                                                                         modePart, String.Empty, fileListItem.Size,
                                                                         fileListItem.CreationTime, descriptionPart))
                        End If
                    End If
                End If
            Next

            Return list
        End Function

        ''' <summary>
        ''' Adds results to the _updateInformation field rather than to the list it is given, which
        ''' is only read.
        ''' </summary>
        Private Sub CheckUpdateInformation(ByRef updateInfo As List(Of FileSystem.RemoteFileInformationExt))
            For Each remoteFile In updateInfo
                Dim localFile As FileSystem.FileInformationExtended = Nothing

                For Each lf In _filesToMonitor
                    If lf.NameAndExtension <> remoteFile.NameAndExtension Then Continue For

                    localFile = lf
                    Exit For
                Next

                ' A remote file with no local counterpart is always queued.
                If localFile Is Nothing Then
                    'NOTE if no local file is found, the update should probably be ignored.
                    _updateInformation.Add(remoteFile)
                Else
                    Try
                        Select Case remoteFile.CheckMode
                            Case Deployment.Enums.UpdateCheckModes.Version
                                ' A missing version on either side skips the file entirely, so it
                                ' is never queued in Version mode.
                                If remoteFile.FileVersion Is Nothing OrElse localFile.FileVersion Is Nothing Then _
                                    Continue For

                                If remoteFile.FileVersion > localFile.FileVersion Then
                                    _updateInformation.Add(remoteFile)
                                End If
                            Case Deployment.Enums.UpdateCheckModes.CreationAndSize
                                ' A different size queues the file at once. When sizes match, a
                                ' remote creation time newer than the local last write also queues
                                ' it; for example, equal 1024-byte files where the remote time is
                                ' one day later still update.
                                If remoteFile.Size <> localFile.Size Then
                                    _updateInformation.Add(remoteFile)
                                Else
                                    'NOTE We use the LastWriteTime, because OS updates update the creation time of the file as well. We want the latest last modification here.
                                    If remoteFile.CreationTime > localFile.LastWriteTime Then
                                        _updateInformation.Add(remoteFile)
                                    End If
                                End If
                            Case Deployment.Enums.UpdateCheckModes.Checksum
                                ' Hashes the local file with SHA-512 on every check and queues the
                                ' file on any mismatch.
                                If Crypto.CryptoAlgorithms.GetChecksum(localFile.FullPath, Crypto.Enums.HashAlgorithms.Sha512) <> remoteFile.Checksum Then
                                    _updateInformation.Add(remoteFile)
                                End If
                        End Select
                    Catch ex As Exception
                        ' Any failure during a comparison, such as an unreadable local file,
                        ' queues the file.
                        _updateInformation.Add(remoteFile)
                    End Try
                End If
            Next
        End Sub

        ''' <summary>
        ''' Replaces the whole instruction list with the UpdateInstruction elements parsed from the
        ''' downloaded XML text.
        ''' </summary>
        Private Sub ParseInstructions(instructions As String)
            Dim xmlHelper As New XmlHelper(instructions, False, False)
            _updateInstructions = xmlHelper.ParseToListValue(Of UpdateInstruction)("UpdateInstruction")
        End Sub
#End Region

        ''' <summary>
        ''' Async Sub, so callers cannot await it and must rely on its events to learn the outcome.
        ''' </summary>
        Public Async Sub CheckForUpdates()
            ' Returns before CheckForUpdatesStarted, so no events fire when nothing is monitored.
            If _filesToMonitor.Count = 0 Then Return

            ' Clearing first keeps entries from an earlier check from being reported or downloaded
            ' again.
            _updateInformation.Clear()
            RaiseEvent CheckForUpdatesStarted(Me, Nothing)

            Dim checkSucceeded As Boolean
            Dim fromSecondarySource As Boolean

            Select Case _updateMode
                Case Deployment.Enums.UpdateModes.Http
                    checkSucceeded = Await CheckForUpdatesHttp()

                    ' The retry depends only on nothing being found, so it also runs after a
                    ' failed primary check; checkSucceeded then reflects the second attempt.
                    If Not IsUpdateAvailable AndAlso _checkSecondarySource AndAlso
                       Not String.IsNullOrWhiteSpace(_listDirectoryScriptNameSecondary) AndAlso
                       Not String.IsNullOrWhiteSpace(_fileDownloadScriptNameSecondary) Then
                        ' Secondary names are swapped in only for the retry and restored right
                        ' after, so later operations use the primary source by default.
                        _httpUpdateManager.ListDirectoryScriptName = _listDirectoryScriptNameSecondary
                        _httpUpdateManager.DownloadFileScriptName = _fileDownloadScriptNameSecondary

                        checkSucceeded = Await CheckForUpdatesHttp()

                        _httpUpdateManager.ListDirectoryScriptName = _listDirectoryScriptName
                        _httpUpdateManager.DownloadFileScriptName = _fileDownloadScriptName

                        ' Reported in UpdateAvailable; pass it back to StartDownload so the files
                        ' come from the same source.
                        fromSecondarySource = True
                    End If
                Case Deployment.Enums.UpdateModes.Ftp
                    checkSucceeded = Await CheckForUpdatesFtp()
                Case Else
                    ' Raised after CheckForUpdatesStarted has already fired.
                    Throw New NotImplementedException("The chosen update mode does not exist or is not yet implemented.")
            End Select

            ' A failed check raises UpdateErrorOccurred inside the check and skips this ended
            ' event.
            If checkSucceeded Then
                RaiseEvent CheckForUpdatesEnded(Me, Nothing)
            End If

            ' Raised only when at least one file was queued, after the ended event.
            If IsUpdateAvailable Then
                RaiseEvent UpdateAvailable(Me, New UpdateAvailableEventArgs(_updateInformation, fromSecondarySource))
            End If
        End Sub

#Region "FTP"
        ''' <summary>
        ''' ListDirectory runs on the calling thread here, while the info-file download and
        ''' comparison run on the thread pool.
        ''' </summary>
        Private Async Function CheckForUpdatesFtp() As Task(Of Boolean)
            Dim fileList = New List(Of FtpLineResult)()

            If Not _ftpManager.ListDirectory(fileList) Then
                RaiseEvent UpdateErrorOccurred(Me,
                                               New MessageEventArgs(
                                                   "An error occurred while trying to list the ftp directory."))
                Return False
            End If

            Dim remoteUpdateFileSize As UInt64

            Dim updateFileFound As Boolean = False

            ' Finds the info file's size in the listing; the download needs it and fails early if
            ' the file is absent.
            For Each item In fileList
                If item.Name <> _remoteUpdateInformationFileName Then Continue For

                remoteUpdateFileSize = item.Size
                updateFileFound = True
                Exit For
            Next

            If Not updateFileFound Then
                RaiseEvent UpdateErrorOccurred(Me,
                                               New MessageEventArgs(
                                                   "Couldn't locate a version info file on the server."))
                Return False
            End If

            Dim dpVersionInfo = String.Empty

            ' The full URL is built from the server Url and the file name.
            If Not Await Task.Run(Function() _ftpManager.DownloadTextFile(
                String.Format("{0}{1}", _serverInfo.Url, _remoteUpdateInformationFileName), dpVersionInfo,
                remoteUpdateFileSize, 4096UI, True)) Then
                RaiseEvent UpdateErrorOccurred(Me,
                                               New MessageEventArgs(
                                                   "Couldn't download the version info file from the server."))
                Return False
            End If

            Dim separator = {"" & vbCr & vbLf & ""}

            ' Splits on CRLF only and drops blank lines. A file with bare LF line ends stays one
            ' string and matches neither pattern.
            Dim lines = dpVersionInfo.Split(separator, StringSplitOptions.RemoveEmptyEntries)
            Dim updateFileList = ParseResult(lines, fileList)

            ' Comparison runs off the UI thread because Checksum mode hashes local files.
            Await Task.Run(Sub() CheckUpdateInformation(updateFileList))

            Return True
        End Function
#End Region

#Region "HTTP"
        ''' <summary>
        ''' A fresh listing is stored in the field each time, so after a secondary retry the cached
        ''' listing comes from the secondary source.
        ''' </summary>
        Private Async Function CheckForUpdatesHttp() As Task(Of Boolean)
            _remoteFileListing = New List(Of FileSystem.RemoteFileInformation)()

            ' Listing and download both run on the thread pool; each failure raises
            ' UpdateErrorOccurred and returns False.
            If Not Await Task.Run(Function() _httpUpdateManager.ListDirectory(_remoteFileListing)) Then
                RaiseEvent UpdateErrorOccurred(Me,
                                               New MessageEventArgs(
                                                   "An error occurred while trying to list the remote update directory."))
                Return False
            End If

            Dim remoteUpdateFileSize As UInt64

            Dim updateFileFound As Boolean = False

            For Each item In _remoteFileListing
                If item.NameAndExtension <> _remoteUpdateInformationFileName Then Continue For

                remoteUpdateFileSize = item.Size
                updateFileFound = True
                Exit For
            Next

            If Not updateFileFound Then
                RaiseEvent UpdateErrorOccurred(Me,
                                               New MessageEventArgs(
                                                   "Couldn't locate a version info file on the server."))
                Return False
            End If

            Dim dpVersionInfo = String.Empty

            ' The HTTP service takes the bare file name and resolves it through its download
            ' script.
            If Not Await Task.Run(
                Function() _httpUpdateManager.DownloadTextFile(_remoteUpdateInformationFileName, dpVersionInfo,
                                                     remoteUpdateFileSize, 8192UI, True)) Then
                RaiseEvent UpdateErrorOccurred(Me,
                                               New MessageEventArgs(
                                                   "Couldn't download the version info file from the server."))
                Return False
            End If


            Dim separator = {"" & vbCr & vbLf & ""}

            Dim lines = dpVersionInfo.Split(separator, StringSplitOptions.RemoveEmptyEntries)
            ' Returns entries only for lines whose file also appears in the listing just fetched.
            Dim updateFileList = ParseResultHttp(lines, _remoteFileListing)

            Await Task.Run(Sub() CheckUpdateInformation(updateFileList))

            Return True
        End Function

        ''' <summary>
        ''' Fetches and parses the instructions file over HTTP, even when the manager is in FTP
        ''' mode.
        ''' </summary>
        Private Async Function GetUpdateInstructionsHttp() As Task(Of Boolean)
            ' Lists the directory again only when no earlier HTTP check left a non-empty listing.
            If _remoteFileListing Is Nothing OrElse _remoteFileListing.Count = 0 Then
                _remoteFileListing = New List(Of FileSystem.RemoteFileInformation)()
                If Not Await Task.Run(Function() _httpUpdateManager.ListDirectory(_remoteFileListing)) Then
                    RaiseEvent UpdateErrorOccurred(Me,
                                                   New MessageEventArgs(
                                                       "An error occurred while trying to list the remote update directory."))
                    Return False
                End If
            End If

            Dim remoteUpdateInstructionFileSize As UInt64

            Dim updateInstructionsFileFound As Boolean = False

            ' Same lookup as for the info file, here by the instructions file name.
            For Each item In _remoteFileListing
                If item.NameAndExtension <> _remoteUpdateInstructionsFileName Then Continue For

                remoteUpdateInstructionFileSize = item.Size
                updateInstructionsFileFound = True
                Exit For
            Next

            If Not updateInstructionsFileFound Then
                RaiseEvent UpdateErrorOccurred(Me,
                                               New MessageEventArgs(
                                                   "Couldn't locate an update instructions file on the server."))
                Return False
            End If

            Dim instructionsText = String.Empty

            If Not Await Task.Run(
                Function() _httpUpdateManager.DownloadTextFile(_remoteUpdateInstructionsFileName, instructionsText,
                                                     remoteUpdateInstructionFileSize, 8192UI, True)) Then
                RaiseEvent UpdateErrorOccurred(Me,
                                               New MessageEventArgs(
                                                   "Couldn't download the update instructions file from the server."))
                Return False
            End If

            ' Only reached after a successful download, so earlier instructions are kept when any
            ' step fails.
            ParseInstructions(instructionsText)

            Return True
        End Function
#End Region

        ''' <summary>
        ''' Downloads every queued file one after another; pass the flag from UpdateAvailable to
        ''' read from the secondary scripts.
        ''' </summary>
        Public Async Sub StartDownload(Optional fromSecondarySource As Boolean = False)
            If _updateInformation.Count = 0 Then Return

            Dim totalSize As UInt64

            ' Total of the listed sizes, reported to subscribers before any transfer starts so
            ' progress can be scaled.
            For Each file In _updateInformation
                totalSize += file.Size
            Next

            RaiseEvent UpdateDownloadStarted(Me, New UpdateDownloadStartedEventArgs(totalSize))

            ' Downloads are sequential; the first failure stops the loop.
            For Each file In _updateInformation
                Dim downloaded As Boolean = True

                Select Case _updateMode
                    Case Deployment.Enums.UpdateModes.Ftp
                        downloaded = Await Task.Run(Function() _ftpManager.DownloadFile(file.FullPath, _updateDownloadDirectory, file.Size, 4096UI))
                    Case Deployment.Enums.UpdateModes.Http
                        ' Script names are swapped and restored around each single file so the
                        ' HTTP service returns to the primary source between files.
                        If fromSecondarySource Then
                            _httpUpdateManager.ListDirectoryScriptName = _listDirectoryScriptNameSecondary
                            _httpUpdateManager.DownloadFileScriptName = _fileDownloadScriptNameSecondary
                        End If

                        downloaded = Await Task.Run(
                            Function() _httpUpdateManager.DownloadFile(file.FullPath, _updateDownloadDirectory, file.Size, 8192UI))

                        If fromSecondarySource Then
                            _httpUpdateManager.ListDirectoryScriptName = _listDirectoryScriptName
                            _httpUpdateManager.DownloadFileScriptName = _fileDownloadScriptName
                        End If
                End Select

                ' On failure, the remaining files, the instructions and UpdateDownloadFinished are
                ' all skipped.
                If Not downloaded Then
                    RaiseEvent UpdateErrorOccurred(Me,
                                                   New MessageEventArgs(
                                                       "Couldn't download an update file from the server."))
                    Return
                End If

            Next

            ' Instructions are fetched only once every file has downloaded, and only when an
            ' instructions file name was given.
            If Not String.IsNullOrWhiteSpace(_remoteUpdateInstructionsFileName) Then

                If fromSecondarySource Then
                    _httpUpdateManager.ListDirectoryScriptName = _listDirectoryScriptNameSecondary
                    _httpUpdateManager.DownloadFileScriptName = _fileDownloadScriptNameSecondary
                End If

                ' Its result is ignored; on failure UpdateErrorOccurred fires, yet the finished
                ' event below still follows.
                Await GetUpdateInstructionsHttp()

                If fromSecondarySource Then
                    _httpUpdateManager.ListDirectoryScriptName = _listDirectoryScriptName
                    _httpUpdateManager.DownloadFileScriptName = _fileDownloadScriptName
                End If
            End If

            ' Raised with the same total as the start event, even if loading the instructions
            ' failed.
            RaiseEvent UpdateDownloadFinished(Me, New UpdateDownloadStartedEventArgs(totalSize))
        End Sub
#End Region

    End Class

End Namespace
