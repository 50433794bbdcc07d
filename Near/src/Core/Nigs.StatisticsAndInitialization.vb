' Keeps per-system map statistics in memory, turns clipboard text into name checks, and runs the
' startup sequence for Nigs. Jump and sovereignty results are merged on a thread-pool task into
' _systemStatistics through GetOrAddSystemStatistics, which creates an entry the first time a
' system id is seen, and GetStatistics hands out a copy of that list. Switching the statistics
' setting on queues a RetrieveStats task, and switching it off empties both the memory list and
' the tactical map. Initialize opens the database and sets the status text and icon. It then
' starts the timers, merges known names from the database and from the caller into
' _concurrentKnownNames, builds the sorted and filtered characters view, and queues the statistics
' tasks.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Threading
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports Near.Core.Entities
Imports Near.Core.Entities.Eve
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.Entities.ZKillEntities
Imports Near.Core.Entities.ZKillEntities.Killmail
Imports Near.Core.Helpers
Imports Near.Models.Enums
Imports Near.Models.Messages
Imports Near.Models.Structs
Imports Near.Models.TacticalMap
Imports Newtonsoft.Json
Imports Talmedor.Collections
Imports Talmedor.Util.EventArguments
Imports Talmedor.Util.Threading

Namespace Core
Partial Public Class Nigs
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject

    ''' <summary>
    ''' Adds the jumps ESI answered to each system's statistics in memory; one already there for
    ''' the same time is kept.
    ''' </summary>
    Private Function UpdateJumpStatistics(js As List(Of TacticalSystemStatisticsJumps)) As Task(Of Boolean)
        Return Task.Run(Function()
                            For Each j In js
                                Dim stats = GetOrAddSystemStatistics(j.SystemId)
                                ' The Contains check depends on how the jump type defines
                                ' equality, so a jump that is equal to one already present is not
                                ' added a second time.
                                If Not stats.Jumps.Contains(j) Then stats.Jumps.Add(j)
                            Next
                            ' The result is True on every path; a failure shows up as a faulted
                            ' task rather than as False.
                            Return True
                        End Function)
    End Function

    ''' <summary>
    ''' Sets each system's sovereignty in memory to its holder: the alliance, else the faction.
    ''' </summary>
    Private Function UpdateSovereigntyStatistics(ss As List(Of TacticalSystemStatisticsSovereignty)) As Task(Of Boolean)
        Return Task.Run(Function()
                            For Each s In ss
                                ' An AllianceId of zero or less selects the faction name. If the
                                ' same system appears twice in the list, the later entry wins.
                                GetOrAddSystemStatistics(s.SystemId).Sovereignty = If(s.AllianceId > 0, s.AllianceName, s.FactionName)
                            Next
                            Return True
                        End Function)
    End Function

    ''' <summary>
    ''' A linear scan returns the first entry with this id. If there is none, a new entry is
    ''' appended and returned, so later lookups for the same id find it.
    ''' </summary>
    Private Function GetOrAddSystemStatistics(systemId As Long) As TacticalSystemStatisticsFull
        Dim stats = _systemStatistics.FirstOrDefault(Function(c) c.SystemId = systemId)
        If stats Is Nothing Then
            stats = New TacticalSystemStatisticsFull(systemId)
            _systemStatistics.Add(stats)
        End If
        Return stats
    End Function

    Friend Function GetStatistics() As List(Of TacticalSystemStatisticsFull)
        ' ToList returns a new list, so callers can enumerate it while _systemStatistics gains or
        ' loses entries. The entries themselves are shared with the memory list.
        Return _systemStatistics.ToList()
    End Function

    Private Sub _userSettings_TacticalMapEnableStatisticsChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.TacticalMapEnableStatisticsChanged
        If e.NewValue Then
            _taskQueue.Enqueue(New NigsTask(Nothing, Enums.NigsTasks.RetrieveStats, True, True))
        Else
            ' Clearing memory as well as the map means a later re-enable starts from an empty list
            ' that is filled again by the queued RetrieveStats task.
            _systemStatistics.Clear()
            _tacticalMap?.ClearSystemStatistics()
        End If
    End Sub

    Private Sub Log(msg As String)
        _logger?.Log(msg, {23, 3})
    End Sub

    Public Sub OnClipBoardChange()
        If Not _userSettings.ClipboardMonitoringEnabled Then
            Return
        End If

        ' The loop makes up to six passes. After an exception it logs the error and waits 10 ms
        ' before the next pass. Only a missing data object, null text, or accepted text ends the
        ' loop early.
        For retries As Integer = 0 To 5
            Try
                Dim format As DataFormat
                Dim dataObject As Windows.IDataObject = Windows.Clipboard.GetDataObject()

                If dataObject Is Nothing Then
                    Exit For
                End If

                ' The first entry of _formats that the clipboard offers is chosen. Each entry must
                ' be a DataFormat member name, because a name that Enum.Parse cannot parse throws
                ' and costs one retry.
                For Each f In _formats

                    If dataObject Is Nothing OrElse dataObject.GetDataPresent(f) Then
                        format = CType([Enum].Parse(GetType(DataFormat), f), DataFormat)
                        Exit For
                    End If
                Next

                ' When the text is rejected, or the chosen format is not Text, nothing exits the
                ' loop, so the clipboard is read again on each remaining pass.
                If format = DataFormat.Text Then

                    Dim clipboardText = CStr(dataObject.GetData(format.ToString()))

                    If clipboardText Is Nothing Then
                        Exit For
                    End If

                    clipboardText = clipboardText.Trim()

                    ' The text is accepted if it is a single non-blank line of at most 37
                    ' characters, or if it contains any line feed. For example, "Some Pilot" (10
                    ' characters) passes as one name, while a 40-character single line is ignored.
                    If (Not String.IsNullOrWhiteSpace(clipboardText) AndAlso
                            Not clipboardText.Contains(vbCrLf) AndAlso
                            Not clipboardText.Contains(vbLf) AndAlso
                            clipboardText.Length <= 37) OrElse
                            clipboardText.Contains(vbLf) Then

                        ' Splitting on the line feed alone also handles CRLF input, because every
                        ' CRLF contains a line feed. Empty lines are dropped.
                        Dim splittedClipboardText() As String = _
                            clipboardText.Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)

                        ValidateNamesClipboard(splittedClipboardText)
                        Exit For
                    End If
                End If
            Catch ex As Exception
                Log(String.Format("OnClipboardChange error: {0}", ex.Message))
                Thread.Sleep(10)
            End Try
        Next
    End Sub

    Public Async Sub Initialize(kNames As List(Of KnownName))
        NigsStatus = "Initializing"
        Dim sourceIcon2 As New BitmapImage()
        sourceIcon2.BeginInit()
        ' The icon is read from the embedded resource named after the assembly. OnLoad makes
        ' EndInit read the whole stream, so the image no longer needs the stream afterwards.
        sourceIcon2.StreamSource = _myAssembly.GetManifestResourceStream(String.Format("{0}.Unknown.png", _myAssembly.GetName().Name))
        sourceIcon2.CacheOption = BitmapCacheOption.OnLoad
        sourceIcon2.EndInit()
        StatusImage = sourceIcon2

        Dim sw = New Stopwatch
        sw.Start()

        ' Each phase is timed separately: the stopwatch is restarted after every logged step.
        Dim isInitialized = Await InitializeDatabaseTask()
        Log(String.Format("Initialized db in {0} ms.", sw.ElapsedMilliseconds))
        sw.Restart()

        If isInitialized Then
            NigsStatus = "Online"
            Dim sourceIcon As New BitmapImage()
            sourceIcon.BeginInit()
            sourceIcon.StreamSource = _myAssembly.GetManifestResourceStream(String.Format("{0}.Online.png", _myAssembly.GetName().Name))
            sourceIcon.CacheOption = BitmapCacheOption.OnLoad
            sourceIcon.EndInit()
            StatusImage = sourceIcon
        Else
            NigsStatus = "Offline"
            Dim sourceIcon As New BitmapImage()
            sourceIcon.BeginInit()
            sourceIcon.StreamSource = _myAssembly.GetManifestResourceStream(String.Format("{0}.Offline.png", _myAssembly.GetName().Name))
            sourceIcon.CacheOption = BitmapCacheOption.OnLoad
            sourceIcon.EndInit()
            StatusImage = sourceIcon
            Log("Database initialization failed.")
        End If

        ' The timers are started whether the database came up or not, so queue processing and name
        ' expiry run even when the status is Offline.
        _queueProcessTimer.Start()
        _clearExpiredNamesProcessTimer.Start()

        Dim knownNamesDb = New List(Of KnownName)

        If _userSettings.NigsInitializeKnownNamesFromDb Then
            ' The expiration setting is passed as the day component of the TimeSpan. For example,
            ' a setting of 7 fetches names from the last 7 days.
            knownNamesDb = Await GetKnownNamesFromDb(New TimeSpan(_userSettings.NigsKnownNamesExpiration, 0, 0, 0))
            Log(String.Format("Retrieved known names from db in {0} ms.", sw.ElapsedMilliseconds))
            sw.Restart()
        End If

        If knownNamesDb IsNot Nothing Then
            ' The loop walks backwards so that RemoveAt does not shift entries that have not been
            ' checked yet.
            For i = knownNamesDb.Count - 1 To 0 Step -1
                If String.IsNullOrWhiteSpace(knownNamesDb(i).CharacterName) Then
                    knownNamesDb.RemoveAt(i)
                End If
            Next

            For Each n In knownNamesDb
                ' TryAdd keeps the first entry for a name, so a duplicate name from the database
                ' is ignored.
                _concurrentKnownNames.TryAdd(n.CharacterName, n)
            Next
        End If

        If kNames IsNot Nothing Then
            For Each kName In kNames
                _knownNames.Add(kName)
                'Find already present valid names from db and add/update to concurrent list
                If _concurrentKnownNames.ContainsKey(kName.CharacterName) Then
                    ' A name from the file that is already known keeps its database id and
                    ' validity. It gets a fresh retrieval time, is excluded from expiration, and
                    ' takes its Ignore flag from the file.
                    _concurrentKnownNames(kName.CharacterName).RetrievalTime = Now
                    _concurrentKnownNames(kName.CharacterName).ExcludeFromExpiration = True

                    If Not _concurrentKnownNames(kName.CharacterName).Ignore = kName.Ignore Then
                        _concurrentKnownNames(kName.CharacterName).Ignore = kName.Ignore
                    End If
                Else
                    ' A new KnownName object is stored rather than the caller's instance, so the
                    ' dictionary and _knownNames hold separate objects.
                    _concurrentKnownNames.TryAdd(kName.CharacterName,
                                                 New KnownName With {
                                                     .CharacterName = kName.CharacterName,
                                                     .CharacterId = kName.CharacterId,
                                                     .IsValid = kName.IsValid,
                                                     .Ignore = kName.Ignore,
                                                     .RetrievalTime = Now,
                                                     .ExcludeFromExpiration = True
                                                 })
                End If
            Next
            Log(String.Format("Initialization added known names: {0} from db, {1} from file => {2} in list.", knownNamesDb.Count, kNames.Count, _concurrentKnownNames.Values.Count))
        End If

        Log(String.Format("Initialization added known names: {0} from db => {1} in list.", knownNamesDb.Count, _concurrentKnownNames.Values.Count))

        _charactersView = New ListCollectionView(_characters)
        ' DeferRefresh holds back the refresh until the Using block ends, so the sort and the
        ' filter are applied in a single refresh.
        Using _charactersView.DeferRefresh()
            _charactersView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            _charactersView.Filter = New Predicate(Of Object)(AddressOf FilterCharacterNames)
        End Using

        ' CharactersView now returns a new view instance, and this notification makes bindings
        ' switch to it.
        OnPropertyChanged(NameOf(CharactersView))

        ' CleanStats is queued on every start. RetrieveStats is queued only when map statistics
        ' are enabled, and the cleanup timer starts only after both tasks are queued.
        _taskQueue.Enqueue(New NigsTask(Nothing, Enums.NigsTasks.CleanStats, Nothing))
        If _userSettings.IsMapStatisticsEnabled Then
            _taskQueue.Enqueue(New NigsTask(Nothing, Enums.NigsTasks.RetrieveStats, True, True))
        End If

        _statCleanUpTimer.Start()
    End Sub

End Class
End Namespace
