' Builds the chat log manager's regex tables, finds the newest chat or game log file for each
' channel that listeners are waiting on, and reacts to file growth, newly created game logs and
' changes of the active listener. A search runs SearchLogs, then FindChannelLogs, which groups
' listeners by channel with CreateChannelDictionary and hands each group to GetChannelLogs; that
' method parses candidate files newest first and attaches each result to the listener named in it.
' The flags _cancelLogSearch and _logSearchInProgress are shared between a running search and
' ResetLogSearchQueued, which must wait for the search to stop before clearing the cancel request.
' After files are attached, the one-second timer re-parses any subscribed log whose length has
' changed, and the directory watcher attaches game logs created while the program runs.
Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports Near.Core.Entities
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.IntelEntities
Imports Near.Models
Imports System.Text.RegularExpressions
Imports System.Data.Entity
Imports System.Threading
Imports Talmedor.Deployment
Imports Talmedor.FileSystem

Namespace Core
Partial Public Class ChatLogsManager
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject

    Private ReadOnly _previousMessagesDic As New ConcurrentDictionary(Of String, PreviousIntelMessage)

    ''' <summary>
    ''' DispatcherTimer raises Tick on the dispatcher of the thread that created it, so the log
    ''' check handler below runs on that thread, once per second while the timer is running.
    ''' </summary>
    Private WithEvents _logCheckTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 1)}
    ''' <summary>
    ''' The location check fires every 6 seconds and the bag clear every 60 seconds.
    ''' </summary>
    Private WithEvents _locationCheckTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 6)}
    Private WithEvents _bagClearTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 60)}

    Private _partialRetry As Object = 0
    Private _errorCount As Integer = 0

    Private _offlineMembers As New ConcurrentDictionary(Of String, Listener)


    ''' <summary>
    ''' Stores the collaborators and compiles the three regex tables once, so every later parse
    ''' reuses them. The logger may be Nothing, in which case Log writes nothing.
    ''' </summary>
    Public Sub New(dc As Essence.Core.DataCore,
                   settings As UserSettings,
                   listeners As ListenerManager,
                   iMan As IntelManager,
                   glMngr As GameLogManager,
                   Optional logger As Talmedor.Deployment.Logger = Nothing)
        _myCore = dc
        _userSettings = settings
        _logger = logger
        _gameLogsMngr = glMngr
        _listeners = listeners
        _intelMngr = iMan

        ' Header patterns for log files: each alternation lists the same label in English, German,
        ' French and Russian, and the named group captures the value after the colon.
        ' LocalChannelIdPattern takes the solar system id out of a Channel ID line shaped like
        ' (('solarsystemid2', id),).
        _patternsTable = New Dictionary(Of String, Regex) From {
            {"ListenerPattern", New Regex("^[ ]*(Listener|Empfänger|Auditeur|Слушатель):[ ]*(?<Name>.*)$", RegexOptions.Compiled)},
            {"SessionStartPattern", New Regex("^[ ]*(Session [sS]tarted|Sitzung gestartet|Session commencée|Сеанс начат):[ ]*(?<SessionStart>.*)$", RegexOptions.Compiled)},
            {"LocalChannelIdPattern", New Regex("^[ ]*Channel ID:[\s]*\(\('solarsystemid2', (?<SolarSystemId>.*)\),\)$", RegexOptions.Compiled)},
            {"ChannelNamePattern", New Regex("^[ ]*Channel Name:[\s]*(?<ChannelName>.*)$", RegexOptions.Compiled)},
            {"GamelogNamePattern", New Regex("^[ ]*(?<ChannelName>Gamelog|Spielprotokoll|Journal de jeu|Игровой журнал)[\s]*$", RegexOptions.Compiled)},
    {"LocalSystemChangedPattern", New Regex("\[ (?<TimeStamp>.*) \] (EVE( |-)System|Système EVE|Система EVE) > (Channel changed to Local |Chatkanal geändert zu Lokal|Canal changé en Local.|Канал изменен на Локальный): (?<SolarSystemName>.*)$", RegexOptions.Compiled)},
            {"MOTDPattern", New Regex("\[ (?<TimeStamp>.*) \] (EVE( |-)System|Système EVE|Система EVE) > ((Channel |Chatkanal-)MOTD:|Canal Message du jour.:|Новость дня:) ", RegexOptions.Compiled)}
        }

        ' Intel patterns: GenericMessagePattern splits a line "[ time ] name > text" into
        ' TimeStamp, Name and Message. The count patterns take one to four digits with an optional
        ' +, x or = before or after, so "+3" yields Count 3 with Symbol "+", and "5x" yields Count
        ' 5 with Symbol2 "x". The prefix patterns (c:, a:, sh:, s:, l:, e:, h:) capture text up to
        ' the end of the line or up to a space not followed by a colon, so "c:Foo Bar" yields
        ' CharacterNames "Foo Bar".
        _intelPatternsTable = New Dictionary(Of String, Regex) From {
            {"GenericMessagePattern", New Regex("\[ (?<TimeStamp>[^\]\[]*) \] (?<Name>[^\]\[\>]*) >(?<Message>.*)$", RegexOptions.Compiled)},
            {"StatusRequestPattern1", New Regex("([sS]tatus|STATUS)(?<SystemNameStr> [a-zA-Z0-9\- *]*)", RegexOptions.Compiled)},
            {"StatusRequestPattern2", New Regex("(?<SystemNameStr> [a-zA-Z0-9\- *]*) ([sS]tatus[\?]?|STATUS[\?]?|[cC]lr\?|CLR\?|[cC]lear\?|CLEAR\?|[bB]lue\?|BLUE\?|\+\?)", RegexOptions.Compiled)},
            {"StatusClearPattern", New Regex("(?<SystemNameStr> [a-zA-Z0-9\- *]*) (([cC]lr|CLR|[cC]lear|CLEAR|сдк|[bB]lue|BLUE|\+|\+)\s*$)", RegexOptions.Compiled)},
            {"StatusClearPattern2", New Regex("^\s([cC]lr|CLR|[cC]lear|CLEAR|сдк|[bB]lue|BLUE|\+)\s*$", RegexOptions.Compiled)},
            {"KillMailPattern", New Regex("[kK]ill: (?<Name>[^()]*) \((?<ShipName>[^)]*)", RegexOptions.Compiled)},
            {"EnemyCountPattern", New Regex("(?<Complete>[ ]?(?<Symbol>(\+|x|=))?(?<Count>\d{1,4})(?<Symbol2>(\+|x|=))?[ ]?)", RegexOptions.Compiled)},
            {"EnemyCountPattern2", New Regex("\s=\s?$", RegexOptions.Compiled)},
            {"EnemyCountPattern3", New Regex("(?<Complete>((?<Symbol>(\+|x|=))?(?<Count>\d{1,4})(?<Symbol2>(\+|x|=))?( |\s))|(( |\s)(?<Symbol3>(\+|x|=))?(?<Count2>\d{1,4})(?<Symbol4>(\+|x|=))?))", RegexOptions.Compiled)},
            {"EnemyCountPattern4", New Regex("(?<Complete>( |\s|^)((?<Symbol>(\+|x|=))?(?<Count>\d{1,4})(?<Symbol2>(\+|x|=))?( |\s|$)))", RegexOptions.Compiled)},
            {"LinkPattern", New Regex(" (?<Link>http[s]?:\/\/[^\s]*)", RegexOptions.Compiled)},
            {"HostileAllPattern1", New Regex("(?<NameStr> [a-zA-Z0-9 ]*)([[:blank:]]+(?<EnemyCount>\+\d{1,3})[[:blank:]]+)*(?<SystemNameStr> [a-zA-Z0-9\-*]*)(?<ShipStr>.*)", RegexOptions.Compiled)},
            {"HostileAllPattern2", New Regex("(?<SystemNameStr> [a-zA-Z0-9\-*]*)(?<NameStr> [a-zA-Z0-9 ]*)((?<EnemyCount>\+\d{1,3})[[:blank:]]+)*(?<ShipStr>.*)", RegexOptions.Compiled)},
            {"CharactersRegexPattern", New Regex("(?<CharacterRegex>c:(?<CharacterNames>[^:]*))($| (?!:))", RegexOptions.Compiled)},
            {"AllianceRegexPattern", New Regex("(?<AllianceRegex>a:(?<AllianceNames>[^:]*))($| (?!:))", RegexOptions.Compiled)},
            {"ShipsRegexPattern", New Regex("(?<ShipsRegex>sh:(?<ShipNames>[^:]*))($| (?!:))", RegexOptions.Compiled)},
            {"SystemNamesRegexPattern", New Regex("(?<SystemsRegex>s:(?<SystemNames>[^:]*))($| (?!:))", RegexOptions.Compiled)},
            {"LocationsRegexPattern", New Regex("(?<LocationsRegex>l:(?<Locations>[^:]*))($| (?!:))", RegexOptions.Compiled)},
            {"CountRegexPattern", New Regex("^(?<Complete>(?<Symbol>(\+|x|=))?(?<Count>\d{1,4})(?<Symbol2>(\+|x|=))?)$", RegexOptions.Compiled)},
            {"SoloCountRegexPattern", New Regex("(?<Complete>([ ](?<Symbol>(\+|x|=))?(?<Count>\d{1,4})(?<Symbol2>(\+|x|=))?)|((?<Symbol3>(\+|x|=))?(?<Count2>\d{1,4})(?<Symbol4>(\+|x|=))?[ ]))", RegexOptions.Compiled)},
            {"SoloCountRegexPattern2", New Regex("(?<Complete>([ ](?<Symbol>(\+|x|=))?(?<Count>\d{1,4})(?<Symbol2>(\+|x|=))?[ ]))", RegexOptions.Compiled)},
            {"ExtraRegexPattern", New Regex("(?<ExtrasRegex>e:(?<Extras>[^:]*))($| (?!:))", RegexOptions.Compiled)},
            {"HelpRegexPattern", New Regex("(?<HelpRegex>h:(?<Help>[^:]*))($| (?!:))", RegexOptions.Compiled)}
        }

        ' Game log patterns: the generic pattern splits "[ time ] (type) message", and each spawn
        ' pattern matches the whole line when one of its listed names appears anywhere in it,
        ' capturing that name.
        _gameLogPatternsTable = New Dictionary(Of String, Regex) From {
            {"GenericMessagePattern", New Regex("\[ (?<TimeStamp>.*) \] \((?<MsgType>.*)\) (?<Message>.*)$", RegexOptions.Compiled)},
            {"CommanderSpawnPattern", New Regex("^.*(?<Commander>True Sansha|Dread Guristas|Dark Blood|Shadow Serpentis|Domination|Sentient).*$", RegexOptions.Compiled)},
            {"OfficerSpawnPattern", New Regex("^.*(?<Officer>Estamel Tharchon|Kaikka Peunato|Thon Eney|Vepas Minimala|Brokara Ryver|Chelm Soran|Selynne Mardakar|Vizan Ankonin|Gotan Kreiss|Hakim Stormare|Mizuro Cybon|Tobias Kruzhor|Ahremen Arkah|Draclira Merlonne|Raysere Giant|Tairei Namazoth|Brynn Jerdola|Cormack Vaaja|Setele Schellan|Tuvan Orth|Unit (D-34343|F-435454|P-343554|W-634)).*$", RegexOptions.Compiled)},
            {"HaulerSpawnPattern", New Regex("^.*(?<Hauler>Ferrier|Gatherer|Harvester|Loader|Bulker|Carrier|Convoy|Courier|Trailer|Transporter|Trucker).*$", RegexOptions.Compiled)},
            {"CapitalSpawnPattern", New Regex("^.*?(?<Capital>((Dark|Dread|Sentient|Shadow) )*(Angel|Blood|Domination|Guristas|Infested|Sansha's|Serpentis) (Dreadnought|Titan|Carrier|Supercarrier)).*$", RegexOptions.Compiled)}
        }
    End Sub

    ''' <summary>
    ''' Set apart from the constructor, so _nis stays unset until this is called.
    ''' </summary>
    Public Sub SetNis(nis As Nigs)
        _nis = nis
    End Sub

    ''' <summary>
    ''' Only the log check timer is stopped here. The watchers use null-conditional calls because
    ''' either may never have been created, and only listeners that report IsListenerValid have
    ''' their logs closed.
    ''' </summary>
    Public Sub OnClosing()
        _logCheckTimer.Stop()
        _chatLogDirectoryWatcher?.StopWatch()
        _gameLogDirectoryWatcher?.StopWatch()
        For Each listener As Listener In _listeners.Listeners
            If listener.IsListenerValid Then
                listener.CloseLogs()
            End If
        Next
    End Sub


    ''' <summary>
    ''' Searches the logs of all listeners.
    ''' </summary>
    Private Sub SearchLogs()
        ' ToList passes a separate list, so the search iterates a snapshot of the listeners rather
        ' than the live collection.
        FindChannelLogs(_listeners.Listeners.ToList())
    End Sub

    ''' <summary>
    ''' Blocks until the running log search has stopped.
    ''' </summary>
    Private Sub WaitForCancel()
        ' Busy-waits in 10 ms steps until the running search clears _logSearchInProgress; the
        ' calling thread is blocked for the whole wait.
        While _logSearchInProgress
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' Waits for the cancelled log search to stop and clears the cancel request, so the next
    ''' search runs in full.
    ''' </summary>
    Private Sub ResetLogSearchQueued()
        WaitForCancel()
        ' The cancel flag is cleared only after the old search has stopped; clearing it earlier
        ' would let that search keep running instead of exiting.
        _cancelLogSearch = False
    End Sub

    ''' <summary>
    ''' Cancellation is checked after each channel here and after each parsed file inside
    ''' GetChannelLogs, so a cancel takes effect at the next of those points rather than
    ''' immediately.
    ''' </summary>
    Private Sub FindChannelLogs(listeners As List(Of Listener))
        For Each channelDataPair In CreateChannelDictionary(listeners)
            GetChannelLogs(channelDataPair.Key, channelDataPair.Value)
            If _cancelLogSearch Then
                Return
            End If
        Next
    End Sub

    'Creates a new dictionary. Each key is a channel needing logs.
    'Each value is one or more listeners subscribed to that channel.
    Private Function CreateChannelDictionary(listeners As List(Of Listener)) As Dictionary(Of String, List(Of Listener))
        ' Only subscriptions still in the Invalid state, meaning no file has been attached yet,
        ' and with a non-blank channel name are collected. If listeners A and B both wait on
        ' "Intel", the result is {"Intel": [A, B]}. Keys use the default case-sensitive comparer,
        ' so "intel" and "Intel" form separate groups.
        Dim chanDic As New Dictionary(Of String, List(Of Listener))

        For Each listener In listeners
            If listener.IsListenerValid Then
                For Each chanLogFileInfo In listener.SubscribedLogs
                    If chanLogFileInfo.State = ChannelLogFileInfoStates.Invalid AndAlso Not String.IsNullOrWhiteSpace(chanLogFileInfo.ChannelName) Then
                        If chanDic.ContainsKey(chanLogFileInfo.ChannelName) Then
                            chanDic(chanLogFileInfo.ChannelName).Add(listener)
                        Else
                            chanDic.Add(chanLogFileInfo.ChannelName, New List(Of Listener) From {listener})
                        End If
                    End If
                Next
            End If
        Next
        Return chanDic
    End Function

    Private Sub GetChannelLogs(channelName As String, listeners As List(Of Listener))
        ' Both directories must exist, even for a plain chat channel; otherwise the channel is
        ' silently skipped.
        If Not Directory.Exists(_userSettings.ChatLogsDirectory) OrElse Not Directory.Exists(_userSettings.GameLogsDirectory) Then
            Return
        End If
        ' The channel name becomes part of a file search pattern, so a name holding any invalid
        ' file name character is rejected here instead of being passed to GetFileSystemInfos.
        Dim invalidFileNames As Char() = Path.GetInvalidFileNameChars

        For Each invalidFileName In invalidFileNames
            If channelName.Contains(invalidFileName) Then
                Return
            End If
        Next

        Dim logDir As New DirectoryInfo(_userSettings.GameLogsDirectory)
        Dim chatDir As New DirectoryInfo(_userSettings.ChatLogsDirectory)

        Dim files As FileSystemInfo()
        ' Game logs take every .txt file in the game log directory. Chat channels use the name as
        ' a prefix, so "Intel*.txt" also matches files of other channels whose names start with
        ' "Intel"; those results are only attached where the listener is subscribed to the parsed
        ' channel name.
        If ApplicationHelper.IsGameLogName(channelName) Then
            files = logDir.GetFileSystemInfos("*.txt")
        Else
            files = chatDir.GetFileSystemInfos($"{channelName}*.txt")
        End If

        ' A copy, so removing listeners that already have a file leaves the caller's group list
        ' unchanged. The parsers receive this shrinking list.
        Dim waitingListeners As New List(Of Listener)
        For Each listener In listeners
            waitingListeners.Add(listener)
        Next


        ' Newest creation time first, so the first file that parses for a listener comes from its
        ' latest session.
        Dim newFiles = (From f As FileSystemInfo In files Order By f.CreationTime Descending).ToList()
        For Each file In newFiles
            ' The parser is picked by channel type: local channel, then game log, otherwise a
            ' plain chat log. Each may return Nothing for a file it cannot read.
            Dim msgFileInfo = If(ApplicationHelper.IsLocalName(channelName), ParseLocalLogFile(file.FullName, waitingListeners), If(ApplicationHelper.IsGameLogName(channelName), ParseGameLogFile(file.FullName, waitingListeners), ParseLogFile(file.FullName, waitingListeners)))

            ' Results missing a listener or channel name are skipped and do not count toward
            ' finishing the group.
            If msgFileInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(msgFileInfo.ListenerName) AndAlso
               Not String.IsNullOrWhiteSpace(msgFileInfo.ChannelName) Then

                If msgFileInfo IsNot Nothing Then
                    ' The first waiting listener whose character name matches under EqualsOic is
                    ' taken off the waiting list, whether or not the file gets attached below.
                    Dim item = (From t In waitingListeners Where t.CharacterName.EqualsOic(msgFileInfo.ListenerName)).FirstOrDefault
                    If item IsNot Nothing Then
                        waitingListeners.Remove(item)
                    End If
                End If
                ' Local logs are matched against all listeners, not only the waiting ones. A
                ' subscribed listener opens the file at once; otherwise AddChannelLog is queued
                ' with BeginInvoke onto the application dispatcher and runs later, after this loop
                ' has moved on.
                If msgFileInfo.LogFileType = LogFileTypes.Local Then
                    Dim oneListener = (From t In _listeners.Listeners Where t.CharacterName.EqualsOic(msgFileInfo.ListenerName)).FirstOrDefault()
                    If oneListener IsNot Nothing Then
                        Log($"Added local chat log file '{msgFileInfo.FileInfo.Name}' to listener '{oneListener.CharacterName}'.")
                        If oneListener.IsSubscribedToChannel(msgFileInfo.ChannelName) Then
                            oneListener.AddAndOpenChannelLog(msgFileInfo)
                        Else
                            Application.Current.Dispatcher.BeginInvoke(New Action(Of LogFileInfo)(Sub(lfi As LogFileInfo)
                                oneListener.AddChannelLog(lfi)
                            End Sub), msgFileInfo)
                        End If
                    End If
                Else
                    ' Chat and game logs are attached only when the listener is subscribed to the
                    ' channel name parsed from the file; otherwise the result is dropped.
                    Dim item = (From t In _listeners.Listeners Where t.CharacterName.EqualsOic(msgFileInfo.ListenerName)).FirstOrDefault
                    If item IsNot Nothing Then
                        If item.IsSubscribedToChannel(msgFileInfo.ChannelName) Then
                            item.AddAndOpenChannelLog(msgFileInfo)
                            If msgFileInfo.LogFileType = LogFileTypes.GameLog Then
                                Log($"Added game log file '{msgFileInfo.FileInfo.Name}' to listener '{item.CharacterName}'.")
                            Else
                                Log($"Added chat log file '{msgFileInfo.FileInfo.Name}' to listener '{item.CharacterName}'.")
                            End If
                        End If
                    End If
                End If
                ' The scan ends once every listener in the group has received a file. Both this
                ' check and the cancel check run only after a file has parsed with both names set.
                If waitingListeners.Count = 0 Then
                    Return
                End If
                If _cancelLogSearch Then
                    Return
                End If
            End If
        Next
    End Sub

    'This function will handle the actual work as the file changes.
    Private Sub _logCheckTimer_Tick(sender As Object, e As EventArgs) Handles _logCheckTimer.Tick
        ' Each tick walks every valid listener's subscribed logs that have a file attached and
        ' re-parses only those whose length changed since the last check; all three log types take
        ' the same path. Parsing runs on the dispatcher thread.
        For Each listener As Listener In _listeners.Listeners
            If listener.IsListenerValid Then
                For Each channelLog In listener.SubscribedLogs
                    If channelLog.State <> ChannelLogFileInfoStates.Invalid Then
                        If channelLog.Lfi.LogFileType = LogFileTypes.Local Then
                            If channelLog.Lfi.HasLengthChanged Then
                                ParseChangedLogFile(channelLog.Lfi, listener)
                            End If
                        ElseIf channelLog.Lfi.LogFileType = LogFileTypes.GameLog Then
                            If channelLog.Lfi.HasLengthChanged Then
                                ParseChangedLogFile(channelLog.Lfi, listener)
                            End If
                        Else
                            If channelLog.Lfi.HasLengthChanged Then
                                ParseChangedLogFile(channelLog.Lfi, listener)
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only Created events are handled. Directories are ignored, and a failure to read the
    ''' attributes, for example when the file is already gone, is logged and the event is dropped.
    ''' </summary>
    Private Sub _gameLogDirectoryWatcher_Ccd(sender As Object, e As Talmedor.Media.EventArguments.FileSystemEventArgsExt) Handles _gameLogDirectoryWatcher.Ccd
        Dim changeType As WatcherChangeTypes = e.Source.ChangeType

        If changeType = WatcherChangeTypes.Created Then
            Try
                Dim attr = File.GetAttributes(e.Source.FullPath)
                If (attr And FileAttributes.Directory) = FileAttributes.Directory Then
                    Return
                End If
            Catch ex As Exception
                Log($"New file detected error: '{ex.Message}'")
                Return
            End Try
            ' The ".txt" check is case-sensitive, so a file ending in ".TXT" is not parsed.
            If e.Source.FullPath.EndsWith(".txt") Then
                Dim listeners As New List(Of Listener)
                ' The file is read 100 ms after the creation event so that header lines written
                ' just after creation are present when it is parsed. A file that still cannot be
                ' parsed is only logged below.
                Thread.Sleep(100)
                ' Every listener is offered to the parser, including ones that are not valid.
                For Each listener As Listener In _listeners.Listeners
                    listeners.Add(listener)
                Next
                Dim logItem = ParseGameLogFile(e.Source.FullPath, listeners)
                If logItem Is Nothing Then
                    Call Log($"GameLog {e.Source.Name} added, but it failed to parse...")
                End If
                If logItem IsNot Nothing AndAlso
                    Not String.IsNullOrWhiteSpace(logItem.ListenerName) Then

                    Dim listener = (From t In listeners Where t.CharacterName.EqualsOic(logItem.ListenerName)).FirstOrDefault
                    If listener IsNot Nothing Then
                        If listener.IsSubscribedToChannel(logItem.ChannelName) Then
                            ' An existing log for the same channel with an earlier session start
                            ' is removed first. The new log is added and opened in either case, so
                            ' an older existing log is replaced and a newer one stays alongside
                            ' it.
                            Dim oldLog = listener.FindLogFirstOrDefault(logItem.ChannelName)
                            If oldLog IsNot Nothing AndAlso oldLog.Lfi IsNot Nothing Then
                                If oldLog.Lfi.SessionStarted < logItem.SessionStarted Then
                                    Call Log($"Removed game log file {oldLog.Lfi.FileInfo.Name} for {listener.CharacterName}.")
                                    oldLog.RemoveChatLog()
                                End If
                            End If
                            listener.AddAndOpenChannelLog(logItem)
                            Call Log($"Added and opened game log file {logItem.FileInfo.Name} for {listener.CharacterName}.")
                        End If
                    End If
                End If
            End If
        End If



    End Sub

    ''' <summary>
    ''' Runs AnalyzeChatLogs on the thread pool. The returned task completes when that call returns,
    ''' and any exception it throws is carried by the task.
    ''' </summary>
    Public Function AnalyzeChatLogsAsync() As Task
        Return Task.Run(Sub()
                            Call AnalyzeChatLogs()
                        End Sub)
    End Function

    ''' <summary>
    ''' Finds the old listener's first valid local log for the log message, then handles only the
    ''' first valid local log of the new listener. That log is opened and synced, handed to the
    ''' intel manager, and the active listener's character is placed in its current system. If the
    ''' new listener has no valid local log, nothing happens.
    ''' </summary>
    Private Sub _listeners_ActiveListenerChanged(sender As Object, e As ActiveListenerChangedEventArgs) Handles _listeners.ActiveListenerChanged
        Dim oldLocal As LocalLogFileInfo = Nothing
        If e.OldListener IsNot Nothing Then
            For Each channelLog As ChannelLogFileInfo In e.OldListener.ValidChannelLogsView
                If channelLog.Lfi.LogFileType = LogFileTypes.Local Then
                    oldLocal = DirectCast(channelLog.Lfi, LocalLogFileInfo)
                    Exit For
                End If
            Next
        End If
        If e.NewListener IsNot Nothing Then
            For Each channelLog As ChannelLogFileInfo In e.NewListener.ValidChannelLogsView
                If channelLog.Lfi.LogFileType = LogFileTypes.Local Then
                    Dim newLocal As LocalLogFileInfo = DirectCast(channelLog.Lfi, LocalLogFileInfo)
                    newLocal.OpenLogFile()
                    SyncLocalLogfile(newLocal)
                    _intelMngr.ChangeLocal(newLocal)
                    _intelMngr.UpdateCharacterPosition(New CharacterPosition(newLocal.CurrentSolarSystem.Name, _listeners.ActiveListener.CharacterName, True))
                    ' Inside this block the new listener is always set, so the inner branch
                    ' separates a first activation, with no previous listener, from a change
                    ' between two listeners.
                    If e.OldListener Is Nothing OrElse e.NewListener Is Nothing Then
                        If e.OldListener Is Nothing Then
                            Log(String.Format("Local listener changed from '{0}' to '{1}' ({2}).", "Nothing", e.NewListener.CharacterName, newLocal.CurrentSolarSystem.Name))
                            Return
                        End If
                        Log(String.Format("Local listener changed from '{0}' ({2}) to '{1}'", e.OldListener.CharacterName, "Nothing", oldLocal.CurrentSolarSystem.Name))
                        Return
                    End If
                    ' oldLocal stays Nothing when the previous listener had no valid local log,
                    ' and that case gets its own message below.
                    If oldLocal IsNot Nothing Then
                        Log(String.Format("Local listener changed from '{0}' ({2}) to '{1}' ({3}).", e.OldListener.CharacterName, e.NewListener.CharacterName, oldLocal.CurrentSolarSystem.Name, newLocal.CurrentSolarSystem.Name))
                        Return
                    End If
                    Log(String.Format("Local listener changed from '{0}' (Nothing) to '{1}' ({2}).", e.OldListener.CharacterName, e.NewListener.CharacterName, newLocal.CurrentSolarSystem.Name))
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Messages are dropped when the constructor received no logger; otherwise each message is
    ''' passed on together with the fixed array {9, 3}.
    ''' </summary>
    Private Sub Log(msg As String)
        If _logger IsNot Nothing Then
            _logger.Log(msg, {9, 3})
        End If
    End Sub
End Class
End Namespace
