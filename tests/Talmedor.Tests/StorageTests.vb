Imports System.IO
Imports System.Threading
Imports Talmedor.Crypto
Imports Talmedor.Crypto.Enums
Imports Talmedor.Deployment
Imports Talmedor.FileSystem
Imports Talmedor.MemoryManagement
Imports Talmedor.MemoryManagement.Enums
Imports Talmedor.Util
Imports Xunit

''' <summary>
''' Settings saved as XML by the cache store tests.
''' </summary>
Public Class SampleSettings
    Public Property Name As String
    Public Property Count As Integer
End Class

Public Class CacheStoreTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own temp root. Dispose disposes the store before deleting the folder.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "talmedor-cache-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _store As CacheStore

    Public Sub New()
        Directory.CreateDirectory(_root)
        ' XML entries name their type by id, and only id 1, SampleSettings, is registered here.
        ' The tests below use 0 and 9 to reach the failure paths.
        _store = New CacheStore(New CacheDirectory(_root, CacheDirectoryTypes.FullyManaged),
                                New Dictionary(Of Integer, Type) From {{1, GetType(SampleSettings)}})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _store.Dispose()
        Directory.Delete(_root, True)
    End Sub

    ''' <summary>
    ''' Registers an entry under Data in the root and asserts that registration succeeds. time only
    ''' matters for Time expiration.
    ''' </summary>
    Private Function Cfi(name As String, expiration As CacheExpirationTypes, type As CacheTypes, Optional typeId As Integer = 0, Optional time As TimeSpan = Nothing) As CacheFileInformation
        Dim info As New CacheFileInformation(Path.Combine(_root, "Data", name), Nothing, expiration, type, typeId, Nothing, time)
        Assert.True(_store.TryAddCfi(info))
        Return info
    End Function

    <Fact>
    Public Sub SavesAndLoadsBinaryAndXmlFiles()
        Dim bin = Cfi("ApiData.cfdat", CacheExpirationTypes.None, CacheTypes.Binary)
        ' The identifier is the path relative to the cache root, with a backslash separator.
        Assert.Equal("Data\ApiData.cfdat", bin.Identifier)
        ' Binary entries need no type id, and the list comes back equal after saving and loading.
        Assert.True(_store.Save(bin.Identifier, New List(Of String) From {"a", "b"}))
        Dim data As Object = Nothing
        Assert.True(_store.TryLoad(bin.Identifier, data))
        Assert.Equal({"a", "b"}, DirectCast(data, List(Of String)).ToArray())

        Dim xml = Cfi("UserSettings.cfxml", CacheExpirationTypes.None, CacheTypes.Xml, 1)
        Assert.True(_store.TrySave(xml.Identifier, New SampleSettings With {.Name = "pilot", .Count = 3}))
        ' The XML file begins with a root element named after the class.
        Assert.StartsWith("<SampleSettings", File.ReadAllText(xml.FullPath))
        Assert.True(_store.Load(xml.Identifier, data))
        Assert.Equal("pilot", DirectCast(data, SampleSettings).Name)
    End Sub

    <Fact>
    Public Sub TimedFilesExpire()
        ' The one-hour entry stays valid, and the one-millisecond entry is past its lifetime after
        ' the sleep below.
        Dim valid = Cfi("Names.cfxml", CacheExpirationTypes.Time, CacheTypes.Xml, 1, TimeSpan.FromHours(1))
        Dim expiring = Cfi("Old.cfdat", CacheExpirationTypes.Time, CacheTypes.Binary, 0, TimeSpan.FromMilliseconds(1))
        Assert.True(_store.Save(valid.Identifier, New SampleSettings With {.Count = 7}))
        Assert.True(_store.Save(expiring.Identifier, 42))
        ' Sleeping 20 ms makes the 1 ms entry older than its lifetime.
        Thread.Sleep(20)
        Dim data As Object = Nothing
        ' LoadCachedData returns the state and fills data when the entry is valid.
        Assert.Equal(CacheStates.Valid, _store.LoadCachedData(valid.Identifier, data))
        Assert.Equal(7, DirectCast(data, SampleSettings).Count)
        ' An expired entry is reported as Expired rather than loaded.
        Assert.Equal(CacheStates.Expired, _store.TryLoadCachedData(expiring.Identifier, data))
        ' This entry is registered but never saved, so no file exists and the state is
        ' NonExistent. An unregistered identifier gives Invalid instead.
        Dim missing = Cfi("Missing.cfdat", CacheExpirationTypes.Time, CacheTypes.Binary)
        Assert.Equal(CacheStates.NonExistent, _store.TryLoadCachedData(missing.Identifier, data))
    End Sub

    <Fact>
    Public Sub RejectsUnknownFilesAndTypes()
        ' The identifier was never registered with TryAddCfi, so Save throws CacheException and
        ' TrySave returns False.
        Assert.Throws(Of CacheException)(Function() _store.Save("Data\Unknown.cfdat", 1))
        Assert.False(_store.TrySave("Data\Unknown.cfdat", 1))
        ' An XML entry with the default type id 0, which isn't in the dictionary, so saving
        ' throws.
        Dim untyped = Cfi("Untyped.cfxml", CacheExpirationTypes.None, CacheTypes.Xml)
        Assert.Throws(Of CacheException)(Function() _store.Save(untyped.Identifier, New SampleSettings))
        ' Type id 9 isn't registered either, and TrySave reports False instead of throwing.
        Dim unknownType = Cfi("Other.cfxml", CacheExpirationTypes.None, CacheTypes.Xml, 9)
        Assert.False(_store.TrySave(unknownType.Identifier, New SampleSettings))
        Assert.Equal(CacheStates.Invalid, _store.TryLoadCachedData("Data\Unknown.cfdat", Nothing))
    End Sub
End Class

Public Class LoggerTests
    Implements IDisposable

    ''' <summary>
    ''' A relative folder name. The logger resolves it beneath the Talmedor assembly's directory,
    ''' which is where Dispose deletes it.
    ''' </summary>
    Private ReadOnly _folder As String = "logs-" & Guid.NewGuid().ToString("N")

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim dir = Path.Combine(Path.GetDirectoryName(GetType(Logger).Assembly.Location), _folder)
        ' The existence check comes first because a test may never create the folder.
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub WritesMessagesAndReadsThemBack()
        ' The folder is passed with backslashes on both sides, and the path built below shows
        ' where the logger places it.
        Dim logger As New Logger(Nothing, "Near", "\" & _folder & "\")
        Dim raised As New List(Of String)
        AddHandler logger.NewLogMessage, Sub(s, e) raised.Add(e.Message.Message)
        ' Each message carries group ids, and the third has none.
        Assert.True(logger.Log(New LogMessage("first - entry", {27, 3})))
        Assert.True(logger.Log(New LogMessage("second", {1})))
        Assert.True(logger.Log(New LogMessage("third - no groups")))
        ' Every message is on disk before the log is closed.
        Dim logFile As New FileInfo(Path.Combine(Path.GetDirectoryName(GetType(Logger).Assembly.Location), _folder, logger.ToString()))
        ' The size is captured before OnClosing. An equal size afterwards shows closing added
        ' nothing, so each Log call had already written its line.
        Dim written = logFile.Length
        logger.OnClosing()
        logFile.Refresh()
        Assert.Equal(logFile.Length, written)
        ' Reads back today's file line by line. The dash inside first - entry must not be taken as
        ' the separator before the groups.
        Dim read = logger.GetLogMsgsToday()
        Assert.Equal({"first - entry", "second", "third - no groups"}, read.Select(Function(m) m.Message).ToArray())
        Assert.Equal({27, 3}, read(0).Groups)
        Assert.Empty(read(2).Groups)
        Assert.Equal({"first - entry", "second", "third - no groups"}, raised.ToArray())
        Assert.StartsWith("Near ", logger.ToString())
        Assert.Empty(logger.GetLogMsgs(TimeSpan.FromDays(3)))
    End Sub

    <Fact>
    Public Sub ParsesOnlyWellFormedLines()
        ' A well-formed line has the date in day-month-year order and the time in angle brackets,
        ' then a colon, the message, a dash and comma-separated group ids.
        Dim m = Logger.Parse("<12-03-2013 20:36:10>: LogMessage - 1, 2")
        Assert.Equal(New Date(2013, 3, 12, 20, 36, 10), m.LogTime)
        Assert.Equal({1, 2}, m.Groups)
        ' A year-first date is rejected by returning Nothing, without throwing.
        Assert.Null(Logger.Parse("<2013-03-12 20:36:10>: LogMessage - 1"))
        Assert.Null(Logger.Parse("no log line"))
    End Sub

    <Fact>
    Public Sub LinksGroupsToTheirParentsAndHonoursDisabling()
        ' A Group takes a name, an id and an optional parent id, so Near (200) is a child of
        ' Application (1). The final False starts with logging disabled.
        Dim logger As New Logger({New Group("Application", 1), New Group("Near", 200, 1)}, "", "\" & _folder & "\", False)
        ' CacheStore (4) hangs under Near (200), which makes it a grandchild of 1.
        Assert.True(logger.TryAddGroup(New Group("CacheStore", 4, 200)))
        ' The check climbs parents: 4 to 200 to 1 matches.
        Assert.True(logger.IsChildOrEqual(4, 1))
        ' The relation isn't symmetric: 1 has no ancestor 4.
        Assert.False(logger.IsChildOrEqual(1, 4))
        ' The duplicate id 4 is refused even under a different name.
        Assert.False(logger.TryAddGroup(New Group("Again", 4)))
        ' Id 5 isn't registered, so the lookup throws instead of returning False.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() logger.IsChildOrEqual(5, 1))
        ' While logging is disabled, Log still returns True.
        Assert.True(logger.Log(New LogMessage("not written")))
        logger.EnableLogging()
        ' Once logging is enabled, a Nothing message returns False.
        Assert.False(logger.Log(CType(Nothing, LogMessage)))
    End Sub
End Class

Public Class FileTests
    <Fact>
    Public Sub ChecksumsAreUppercaseHex()
        ' GetTempFileName creates the file, so it exists before it is written.
        Dim file = Path.GetTempFileName()
        Try
            IO.File.WriteAllText(file, "abc")
            ' Digests come back as uppercase hex with no separators. These are the expected
            ' digests of the three bytes abc.
            Assert.Equal("BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD", CryptoAlgorithms.GetChecksum(file, HashAlgorithms.Sha256))
            Assert.Equal("900150983CD24FB0D6963F7D28E17F72", CryptoAlgorithms.GetChecksum(file, HashAlgorithms.Md5))
        Finally
            IO.File.Delete(file)
        End Try
        ' The file was deleted in Finally, and a missing file gives an empty string rather than an
        ' exception.
        Assert.Equal("", CryptoAlgorithms.GetChecksum(file, HashAlgorithms.Sha256))
    End Sub

    <Fact>
    Public Sub SplitsNamesExtensionsAndFolders()
        ' ParentDirectoryName is only the immediate folder's name, not the full path.
        Dim plain As New FileInformation("C:\Eve\logs\Chatlogs\Intel_20260101.txt")
        Assert.Equal({"Intel_20260101", ".txt", "Chatlogs"}, {plain.Name, plain.Extension, plain.ParentDirectoryName})
        ' The dot in the folder name is ignored because only the last segment is split, so README
        ' has no extension and NameAndExtension equals Name.
        Dim noDot As New FileInformation("C:\Near.v2\README")
        Assert.Equal({"README", "", "README"}, {noDot.Name, noDot.Extension, noDot.NameAndExtension})
        ' Forward-slash paths are split as well. A name starting with a dot counts entirely as
        ' extension, which leaves Name empty.
        Dim unix As New FileInformation("/home/pilot/.config")
        Assert.Equal({"", ".config"}, {unix.Name, unix.Extension})
    End Sub

    ''' <summary>
    ''' A directory watcher that tells whether it holds a watcher for a path.
    ''' </summary>
    Private Class DirectoryWatcher
        Inherits MultiDirectoryWatcher

        Public Function Watches(dir As String) As Boolean
            ' FindFileSysWatcher is reachable from the subclass, and a non-null result means a
            ' watcher exists for the path.
            Return FindFileSysWatcher(dir) IsNot Nothing
        End Function
    End Class

    <Fact>
    Public Sub ClearingTheWatchedDirectoriesStopsTheirWatchers()
        ' A fresh temp directory is created so a watcher can be attached to it.
        Dim dir As New DirectoryInformation(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "talmedor-watch-" & Guid.NewGuid().ToString("N"))).FullName)
        Dim watcher As New DirectoryWatcher
        Try
            ' Adding to WatchedDirectories creates a watcher for that directory.
            watcher.WatchedDirectories.Add(dir)
            Assert.True(watcher.Watches(dir.FullPath))
            ' Clearing the collection removes the watchers too, not only the entries.
            watcher.WatchedDirectories.Clear()
            Assert.False(watcher.Watches(dir.FullPath))
        Finally
            ' StopWatch runs before the directory is deleted, even when an assertion fails.
            watcher.StopWatch()
            Directory.Delete(dir.FullPath)
        End Try
    End Sub
End Class
