Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Stubs
Imports Talmedor.Crypto
Imports Talmedor.Crypto.Enums
Imports Talmedor.Deployment
Imports Talmedor.Deployment.Enums
Imports Talmedor.FileSystem
Imports Talmedor.Web.Torrent
Imports Xunit

''' <summary>
''' UpdateManager against the update server stand-ins (HTTP and FTP), then the patcher stand-in.
''' </summary>
Public Class UpdateManagerTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temp root, so runs never share files. Dispose deletes the
    ''' whole tree.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "talmedor-update-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' remote is the folder the test servers serve, app is the installed application, and downloads
    ''' receives the fetched updates.
    ''' </summary>
    Private ReadOnly _remote As String = Path.Combine(_root, "remote")
    Private ReadOnly _app As String = Path.Combine(_root, "app")
    Private ReadOnly _downloads As String = Path.Combine(_root, "downloads")
    ''' <summary>
    ''' Handlers append short labels here, and tests compare the exact sequence. RunUntil looks only
    ''' at entries added after it starts.
    ''' </summary>
    Private ReadOnly _events As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(_remote)
        Directory.CreateDirectory(_app)
        ' The server holds a newer App.exe (other size), a library and an unchanged readme.
        File.WriteAllText(Path.Combine(_remote, "App.exe"), "new application build")
        File.WriteAllText(Path.Combine(_remote, "Talmedor.dll"), "newer library")
        File.WriteAllText(Path.Combine(_remote, "Readme.txt"), "unchanged")
        ' The local App.exe differs in size from the remote one, Talmedor.dll is missing locally,
        ' and Readme.txt is identical.
        File.WriteAllText(Path.Combine(_app, "App.exe"), "old build")
        File.WriteAllText(Path.Combine(_app, "Readme.txt"), "unchanged")
        ' The SHA-512 checksum of the local readme is written into the info file, so comparing
        ' checksums finds the readme unchanged.
        Dim readmeSum = CryptoAlgorithms.GetChecksum(Path.Combine(_app, "Readme.txt"), HashAlgorithms.Sha512)
        File.WriteAllText(Path.Combine(_remote, "App UpdateInfo.txt"),
                          "App.exe: / -cs -- faster start" & vbLf & "Talmedor.dll:9.0.0.0" & vbLf & "Readme.txt: / -crc -- " & readmeSum & vbLf)
        ' Type 2 is checked in the HTTP test to come back as LogOut.
        File.WriteAllText(Path.Combine(_remote, "App UpdateInstructions.txt"),
                          "<UpdateInstruction Version=""9.0.0.0""><Message>Log in again</Message><Instruction Id=""token"" Type=""2"" /></UpdateInstruction>")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes the served folder, the downloads and the app copy together.
        Directory.Delete(_root, True)
    End Sub

    ''' <summary>
    ''' The manager watching App.exe, Readme.txt and the Talmedor assembly (file version 1.4.5.0).
    ''' </summary>
    Private Function Manager(server As ServerInformation, mode As UpdateModes, instructionsFile As String) As UpdateManager
        Dim watched = {Path.Combine(_app, "App.exe"), Path.Combine(_app, "Readme.txt"), GetType(UpdateManager).Assembly.Location}
        ' UpdateMode picks the transport that CheckForUpdates and StartDownload use.
        Dim um As New UpdateManager(watched.Select(Function(f) New FileInformationExtended(f)).ToList(), _downloads, server) With {.UpdateMode = mode}
        ' The two script names must match those given to UpdateServer. Patcher.exe is looked up
        ' beside the test binaries so StartPatchingProcess can launch it.
        um.Initialize("App UpdateInfo.txt", instructionsFile, "listDirectory.php", "fileDownload.php",
                      New FileInformationExtended(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Patcher.exe")),
                      New FileInformationExtended(Path.Combine(_app, "App.ico")), New FileInformationExtended(Path.Combine(_app, "App.exe")))
        ' The progress relays marshal through the WPF Application, which Mono lacks; the rest of the job runs without them.
        For Each source As Object In {um.HttpUpdateManager, um.FtpManager}
            ' The fields are cleared by name through reflection. The null-conditional call skips
            ' any name a transport type doesn't declare.
            For Each name In {"DownloadedNrOfBytesTextEvent", "DownloadedNrOfBytesEvent", "DownloadCancelledEvent"}
                source.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance)?.SetValue(source, Nothing)
            Next
        Next
        ' The handlers only record labels. The counts in the available and download labels let
        ' tests check how many files and bytes were planned.
        AddHandler um.CheckForUpdatesStarted, Sub(s, e) _events.Add("started")
        AddHandler um.CheckForUpdatesEnded, Sub(s, e) _events.Add("ended")
        AddHandler um.UpdateErrorOccurred, Sub(s, e) _events.Add("error: " & e.Message)
        AddHandler um.UpdateAvailable, Sub(s, e) _events.Add($"available: {e.FilesToUpdate.Count}")
        AddHandler um.UpdateDownloadStarted, Sub(s, e) _events.Add($"download: {e.TotalDownloadSize}")
        AddHandler um.UpdateDownloadFinished, Sub(s, e) _events.Add("downloaded")
        Return um
    End Function

    ''' <summary>
    ''' Runs one of the manager's Async Subs and waits until the event that ends it (or an error) is seen.
    ''' </summary>
    Private Async Function RunUntil(start As Action, lastEvent As String) As Task
        ' Remembering the count lets RunUntil ignore events left over from earlier runs in the
        ' same list.
        Dim seen = _events.Count
        ' start returns before the work finishes, so the only way to see completion is through the
        ' recorded events.
        start()
        Dim until = Date.UtcNow.AddSeconds(20)
        ' Polls every 50 ms for the expected event or any error. After 20 seconds it stops
        ' silently and leaves the failure to the caller's assertions.
        While Not _events.Skip(seen).Any(Function(e) e.StartsWith(lastEvent) OrElse e.StartsWith("error")) AndAlso Date.UtcNow < until
            Await Task.Delay(50)
        End While
    End Function

    Private Async Function CheckAndDownload(um As UpdateManager) As Task
        ' The check has to finish first, because StartDownload fetches what the check put into
        ' UpdateInformation.
        Await RunUntil(AddressOf um.CheckForUpdates, "available")
        ' The names are sorted so the assertion doesn't depend on the order in which files are
        ' found.
        Assert.Equal({"App.exe", "Talmedor.dll"}, um.UpdateInformation.Select(Function(f) f.NameAndExtension).OrderBy(Function(n) n).ToArray())
        Await RunUntil(Sub() um.StartDownload(), "downloaded")
        For Each name In {"App.exe", "Talmedor.dll"}
            ' The downloaded contents, not just the files' presence, must match what the server
            ' holds.
            Assert.Equal(File.ReadAllText(Path.Combine(_remote, name)), File.ReadAllText(Path.Combine(_downloads, name)))
        Next
        ' Readme.txt had a matching checksum, so it must not be downloaded.
        Assert.False(File.Exists(Path.Combine(_downloads, "Readme.txt")))
    End Function

    <Fact>
    Public Async Function ChecksDownloadsAndReadsInstructionsOverHttp() As Task
        Using server As New UpdateServer(_remote, "listDirectory.php", "fileDownload.php")
            Dim um = Manager(New ServerInformation(server.BaseAddress), UpdateModes.Http, "App UpdateInstructions.txt")
            Await CheckAndDownload(um)
            ' download: 34 is the sum of both payloads: 21 characters for new application build
            ' plus 13 for newer library. ended comes before available.
            Assert.Equal({"started", "ended", "available: 2", "download: 34", "downloaded"}, _events.ToArray())
            ' Only this test passes an instructions file name. The parsed file holds one
            ' UpdateInstruction with one Instruction.
            Dim instruction = Assert.Single(Assert.Single(um.UpdateInstructions).Instructions)
            Assert.Equal(UpdateInstructions.LogOut, instruction.InstructionType)
        End Using
    End Function

    <Fact>
    Public Async Function ChecksAndDownloadsOverFtp() As Task
        Using server As New FtpServer(_remote, "near", "secret")
            ' The user name and password match those the FtpServer was created with. Nothing for
            ' the instructions file means no instructions are read.
            Dim um = Manager(New ServerInformation("near", "secret", server.BaseAddress), UpdateModes.Ftp, Nothing)
            Await CheckAndDownload(um)
            Assert.Equal({"started", "ended", "available: 2", "download: 34", "downloaded"}, _events.ToArray())
        End Using
    End Function

    <Fact>
    Public Async Function ReportsAFailedDownloadInsteadOfFinishing() As Task
        Using server As New UpdateServer(_remote, "listDirectory.php", "fileDownload.php")
            Dim um = Manager(New ServerInformation(server.BaseAddress), UpdateModes.Http, Nothing)
            Await RunUntil(AddressOf um.CheckForUpdates, "available")
            ' Deleting the file after the check leaves the manager planning to fetch a file the
            ' server no longer has.
            File.Delete(Path.Combine(_remote, "Talmedor.dll"))
            Await RunUntil(Sub() um.StartDownload(), "downloaded")
            ' The error is the last event, and downloaded never follows it.
            Assert.Equal("error: Couldn't download an update file from the server.", _events.Last())
            Assert.DoesNotContain("downloaded", _events)
            ' No file may be left in the downloads folder for the name that failed.
            Assert.False(File.Exists(Path.Combine(_downloads, "Talmedor.dll")))
        End Using
    End Function

    <Fact>
    Public Async Function ReportsAMissingVersionInfoFileAndARefusedLogin() As Task
        ' Without the info file, the HTTP check has to fail.
        File.Delete(Path.Combine(_remote, "App UpdateInfo.txt"))
        Using server As New UpdateServer(_remote, "listDirectory.php", "fileDownload.php")
            Await RunUntil(AddressOf Manager(New ServerInformation(server.BaseAddress), UpdateModes.Http, Nothing).CheckForUpdates, "error")
        End Using
        Using server As New FtpServer(_remote, "near", "secret")
            ' The password differs from the one the server expects, so the FTP login is refused
            ' and the directory listing fails.
            Await RunUntil(AddressOf Manager(New ServerInformation("near", "guess", server.BaseAddress), UpdateModes.Ftp, Nothing).CheckForUpdates, "error")
        End Using
        ' Neither failed run raises ended, so each one records only started and then its own error
        ' message.
        Assert.Equal({"started", "error: Couldn't locate a version info file on the server.",
                      "started", "error: An error occurred while trying to list the ftp directory."}, _events.ToArray())
    End Function

    <Fact>
    Public Sub DownloadsNextToTheLibraryWhenNoFolderIsGiven()
        ' When no download folder is given, both clients write beside the Talmedor assembly, so
        ' the test removes that file afterwards.
        Dim target = Path.Combine(Path.GetDirectoryName(GetType(UpdateManager).Assembly.Location), "Readme.txt")
        Using http As New UpdateServer(_remote, "listDirectory.php", "fileDownload.php"), ftp As New FtpServer(_remote, "near", "secret")
            Try
                ' The HTTP client takes a bare file name and sends it through the script named by
                ' DownloadFileScriptName.
                Assert.True(New HttpUpdateService(New ServerInformation(http.BaseAddress)) With {.DownloadFileScriptName = "fileDownload.php"}.DownloadFile("Readme.txt"))
                Assert.Equal("unchanged", File.ReadAllText(target))
                ' The file is deleted between the two downloads so the FTP check can't pass on the
                ' HTTP copy.
                File.Delete(target)
                ' The FTP client takes a full URL built from the server's base address.
                Assert.True(New Ftp(New ServerInformation("near", "secret", ftp.BaseAddress)).DownloadFile(ftp.BaseAddress & "Readme.txt"))
                Assert.Equal("unchanged", File.ReadAllText(target))
            Finally
                ' Runs even when an assertion fails, so no file is left in the output folder.
                File.Delete(target)
            End Try
        End Using
    End Sub

    <Fact>
    Public Async Function PatcherCopiesTheDownloadedFilesOverTheApplication() As Task
        Using server As New UpdateServer(_remote, "listDirectory.php", "fileDownload.php")
            Dim um = Manager(New ServerInformation(server.BaseAddress), UpdateModes.Http, Nothing)
            Await CheckAndDownload(um)
            ' True only reports that the patcher started. The copying happens later in its own
            ' process.
            Assert.True(um.StartPatchingProcess())
            Dim until = Date.UtcNow.AddSeconds(20)
            ' The patcher is a process of its own: wait until it has copied both files, in whatever order.
            While Not (File.Exists(Path.Combine(_app, "Talmedor.dll")) AndAlso File.ReadAllText(Path.Combine(_app, "Talmedor.dll")) = "newer library" AndAlso
                       File.ReadAllText(Path.Combine(_app, "App.exe")) = "new application build") AndAlso Date.UtcNow < until
                Await Task.Delay(100)
            End While
            ' The values are asserted again after the loop, because the loop can also end by
            ' timeout.
            Assert.Equal("new application build", File.ReadAllText(Path.Combine(_app, "App.exe")))
            Assert.Equal("newer library", File.ReadAllText(Path.Combine(_app, "Talmedor.dll")))
        End Using
    End Function
End Class

Public Class MakerServerTests
    <Fact>
    Public Async Function RegistrationServerBlocksTheClient() As Task
        Using server As New RegistrationServer()
            ' The listeners suffix is appended as given to the posted form body, as the assertion
            ' below shows.
            Dim registration As New RegistrationSystem("Near", "1.0", server.BaseAddress & "/validateUsr.php", "&listeners=a;b")
            ' Mono has no WMI, so no hardware id can be read and the server can't be reached here.
            Dim hwid As String
            Try
                ' If GetHardwareId throws NotImplementedException, the test returns early and
                ' passes without checking anything.
                hwid = CryptoAlgorithms.GetHardwareId(HashAlgorithms.Sha256)
            Catch ex As NotImplementedException
                Return
            End Try
            ' Validation returns False against this server, and the server records exactly one
            ' post.
            Assert.False(Await registration.RegisterAndValidateClient())
            ' The body holds hwid, applicationName and version in that order, followed by the
            ' extra parameter string.
            Assert.Equal($"hwid={hwid}&applicationName=Near&version=1.0&listeners=a;b", Assert.Single(server.Posted))
        End Using
    End Function

    <Fact>
    Public Async Function ScrapesTheTrackerOfATorrent() As Task
        Using tracker As New TrackerServer()
            ' Empty pieces keep the torrent minimal. The announce URL gets its length prefix from
            ' the tracker's actual address.
            Dim info = "d6:lengthi12345e4:name8:file.bin12:piece lengthi16384e6:pieces0:e"
            Dim torrent = TorrentParser.ParseTorrent(CType(New MemoryStream(Encoding.ASCII.GetBytes($"d8:announce{tracker.AnnounceUrl.Length}:{tracker.AnnounceUrl}4:info{info}e")), Stream))
            ' Turns the hex info hash back into its 20 raw bytes, two hex digits per byte.
            Dim hash = Enumerable.Range(0, 20).Select(Function(i) Convert.ToByte(torrent.InfoHash.Substring(i * 2, 2), 16)).ToArray()
            ' Registers the counts 7, 40 and 3, which come back below as Seeders, Downloaded and
            ' Leechers.
            tracker.AddTorrent(hash, "file.bin", 7, 40, 3)
            Dim scraper = torrent.PrimaryTracker
            ' Scrape takes the hash already percent-encoded, each byte as %XX.
            Assert.True(Await scraper.Scrape(String.Concat(hash.Select(Function(b) "%" & b.ToString("X2")))))
            Assert.Equal({7L, 40L, 3L}, {scraper.Seeders, scraper.Downloaded, scraper.Leechers})
            Assert.Equal("file.bin", scraper.Name)
            Assert.Null(scraper.FailureReason)
            ' A hash the tracker doesn't know still returns True, and the tracker's failure text
            ' goes into FailureReason.
            Assert.True(Await scraper.Scrape(String.Concat(Enumerable.Repeat("%00", 20))))
            Assert.Equal("unknown torrent", scraper.FailureReason)
        End Using
    End Function
End Class
