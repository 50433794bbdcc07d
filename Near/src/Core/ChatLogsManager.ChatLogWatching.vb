' Keeps the manager's listeners and their open chat logs in step with the chat log directory. A
' watcher handler reacts to each newly created .txt file by parsing it and attaching it to the
' listener it belongs to. AnalyzeChatLogs does the same for every existing file, newest first, and
' adds listeners for names it has not seen yet. A collection-changed handler starts a log search
' when a listener is added, and closes its logs when one is removed. Local logs also feed the
' intel manager, and the flags _logSearchInProgress, _cancelLogSearch and _disableLogSearch
' coordinate analysis with log search.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Threading
Imports Essence.Tables.Map
Imports Newtonsoft.Json
Imports Near.Core.Entities
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.Enums
Imports Near.Core.Models
Imports Near.Models
Imports Near.ESI
Imports Services
Imports Talmedor.Media.EventArguments
Imports Talmedor.Threading
Imports Talmedor.Util

Namespace Core
Partial Public Class ChatLogsManager
    Inherits NotifyPropertyChangedExtObject
    ''' <summary>
    ''' Only Created changes are handled; other change types fall through the Select and do nothing.
    ''' </summary>
    Private Async Sub _chatLogDirectoryWatcher_Ccd(ByVal sender As Object, ByVal e As FileSystemEventArgsExt) Handles _chatLogDirectoryWatcher.Ccd
        Select Case e.Source.ChangeType
            Case WatcherChangeTypes.Created
                Try
                    ' Directories are ignored. GetAttributes throws if the path has already gone,
                    ' and that case is logged and dropped.
                    If (File.GetAttributes(e.Source.FullPath) And FileAttributes.Directory) = FileAttributes.Directory Then
                        Exit Sub
                    End If
                Catch ex As Exception
                    Log($"New file detected error: '{ex.Message}'")
                    Exit Sub
                End Try

                ' This is a case-sensitive suffix test, so a file ending in ".TXT" is skipped.
                If Not e.Source.FullPath.EndsWith(".txt") Then
                    Exit Sub
                End If

                Dim l As New List(Of Listener)

                ' The listener snapshot is taken after the two-second wait, so listeners added
                ' during the wait are included in it.
                Await Task.Delay(2000)

                For Each listenerItem In _listeners.Listeners
                    l.Add(listenerItem)
                Next

                Dim nlf As LogFileInfo

                ' A name that matches the local channel goes to the local parser. The later casts
                ' to LocalLogFileInfo rely on that parser when LogFileType is Local.
                If ApplicationHelper.ContainsLocalName(e.Source.Name) Then
                    nlf = ParseLocalLogFile(e.Source.FullPath, l)
                    If nlf Is Nothing Then
                        Log($"Local log {e.Source.Name} added, but it failed to parse...")
                    End If
                Else
                    nlf = ParseLogFile(e.Source.FullPath, l)
                    If nlf Is Nothing Then
                        Log($"Log {e.Source.Name} added, but it failed to parse...")
                    End If
                End If

                If nlf IsNot Nothing Then
                    If Not String.IsNullOrWhiteSpace(nlf.ChannelName) Then
                        ' The owning listener is found by comparing its CharacterName with the
                        ' ListenerName parsed from the file. If no listener matches, the file is
                        ' abandoned.
                        Dim listiner = l.FirstOrDefault(Function(x) x.CharacterName = nlf.ListenerName)

                        If listiner Is Nothing Then
                            Log("Could not create a new log file...")
                            Exit Sub
                        End If

                        ' A file whose channel the listener is not subscribed to is dropped
                        ' without being opened.
                        If listiner.IsSubscribedToChannel(nlf.ChannelName) Then
                            Dim f = listiner.FindLogFirstOrDefault(nlf.ChannelName)

                            If f IsNot Nothing AndAlso f.Lfi IsNot Nothing Then
                                ' An existing log is removed only when its session started
                                ' strictly earlier. In either case the new file is still added
                                ' below.
                                If f.Lfi.SessionStarted < nlf.SessionStarted Then
                                    Log($"Removed file {f.Lfi.FileInfo.Name} for {listiner.CharacterName}.")
                                    f.RemoveChatLog()
                                End If
                            End If

                            ' For Local logs the intel manager's local view changes only for the
                            ' active listener, but the character position is updated for any
                            ' listener.
                            If nlf.LogFileType = LogFileTypes.Local Then
                                listiner.AddAndOpenChannelLog(nlf)
                                SyncLocalLogfile(nlf)

                                If _listeners.ActiveListener Is listiner Then
                                    _intelMngr.ChangeLocal(CType(nlf, LocalLogFileInfo))
                                End If

                                _intelMngr.UpdateCharacterPosition(New CharacterPosition(CType(CType(nlf, LocalLogFileInfo).CurrentSolarSystem, Celestial).Name, listiner.CharacterName, listiner Is _listeners.ActiveListener))

                                Log($"Added and opened file {nlf.FileInfo.Name} for {listiner.CharacterName}.")
                            Else
                                listiner.AddAndOpenChannelLog(nlf)
                                Log($"Added and opened file {nlf.FileInfo.Name} for {listiner.CharacterName}.")
                            End If
                        End If
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' This is an Async Sub, so callers cannot await it. The _logAnalysisInProgress check only
    ''' stops a second run once the flag has been set below.
    ''' </summary>
    Private Async Sub AnalyzeChatLogs()
        If Not _logAnalysisInProgress AndAlso Not String.IsNullOrWhiteSpace(_userSettings.ChatLogsDirectory) Then
            Dim d As New DirectoryInfo(_userSettings.ChatLogsDirectory)

            If d.Exists Then
                ' Any running search is asked to cancel, and _disableLogSearch stays set until the
                ' file loop ends.
                If _logSearchInProgress Then
                    _cancelLogSearch = True
                End If

                _disableLogSearch = True
                LogAnalysisInProgress = True

                ' This spins without yielding until the core finishes its modification, which ties
                ' up the calling thread in the meantime.
                While _myCore.ModificationInProgress
                End While

                Log($"Log analysis initialization...")

                RaiseEvent LogAnalysisInitialization(Me, New LogAnalysisEventArgs(0, 0, 0, 0, 0))

                Dim fileSystemInfos = d.GetFileSystemInfos("*.txt")
                ' Files are sorted newest first, so the newest log per listener and channel is
                ' normally opened first. For example, with local logs created at 10:00 and 12:00,
                ' the 12:00 file is opened, and the 10:00 file then compares as older and is
                ' skipped.
                Dim files = fileSystemInfos.OrderByDescending(Function(f) f.CreationTime).ToList()
                Dim count As UInteger = 0
                Dim newFiles As UInteger = 0
                Dim newListeners As UInteger = 0
                Dim totalListeners As UInteger = 0
                Dim sw As Stopwatch = New Stopwatch()
                sw.Start()
                Log(($"Log analysis started."))
                RaiseEvent LogAnalysisStart(Me, New LogAnalysisEventArgs(fileSystemInfos.Count, totalListeners, count, newListeners, newFiles))

                For Each f As FileSystemInfo In files
                    Dim nlf As LogFileInfo
                    Dim lis As Listener

                    ' This counter goes up for every file visited, before any filtering, so it
                    ' counts files rather than distinct listeners.
                    totalListeners += 1

                    If ApplicationHelper.ContainsLocalName(f.Name) Then
                        nlf = ParseLocalLogFile(f.FullName, Nothing)
                    Else
                        ' These channel-name substrings are skipped only during full analysis; the
                        ' watcher handler does not filter them.
                        If f.Name.Contains("Incursion") OrElse f.Name.Contains("Fleet") OrElse f.Name.Contains("Alliance") OrElse f.Name.Contains("Corp") OrElse f.Name.Contains("Rookie Help") OrElse f.Name.Contains("Private Chat") OrElse f.Name.Contains("Private_Chat") OrElse f.Name.Contains("Group Chat") OrElse f.Name.Contains("Militia") Then
                            Continue For
                        End If

                        nlf = ParseLogFile(f.FullName, Nothing)
                    End If

                    If nlf IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(nlf.ListenerName) AndAlso Not String.IsNullOrWhiteSpace(nlf.ChannelName) Then
                        lis = _listeners.FindListener(nlf.ListenerName)

                        ' A listener created here skips the session comparison below and goes
                        ' straight to opening its file.
                        If lis Is Nothing Then
                            ' The add is awaited, and a name that failed validation leaves no
                            ' listener, so its file is skipped.
                            Dim l = Await _listeners.ValidateNamesAsync(nlf.ListenerName)
                            Await _listeners.AddListeners(l)

                            lis = _listeners.FindListener(nlf.ListenerName)

                            If lis Is Nothing Then
                                Continue For
                            End If

                            newListeners += 1
                        Else

                            If lis.IsSubscribedToChannel(nlf.ChannelName) Then
                                Dim f1 = lis.FindLogFirstOrDefault(nlf.ChannelName)

                                If f1 IsNot Nothing AndAlso f1.Lfi IsNot Nothing Then
                                    ' newFiles counts only replacements of an older log, not
                                    ' first-time opens.
                                    If f1.Lfi.SessionStarted < nlf.SessionStarted Then
                                        f1.RemoveChatLog()
                                        newFiles += 1
                                    Else
                                        ' Progress events are throttled by the stopwatch to at
                                        ' most about one per second, on both the skip path and the
                                        ' open path.
                                        If sw.ElapsedMilliseconds >= 1000 Then
                                            RaiseEvent LogAnalyzed(Me, New LogAnalysisEventArgs(fileSystemInfos.Count, totalListeners, count, newListeners, newFiles))
                                            sw.Restart()
                                        End If

                                        Continue For
                                    End If
                                End If
                            End If
                        End If

                        If nlf.LogFileType = LogFileTypes.Local Then
                            ' Adding the log is marshalled to the WPF dispatcher and awaited, with
                            ' nlf passed as the delegate argument. SyncLocalLogfile and the intel
                            ' calls then run on the current context.
                            Await Application.Current.Dispatcher.BeginInvoke(Sub(nlf1 As LogFileInfo) lis.AddAndOpenChannelLog(nlf1), nlf)
                            SyncLocalLogfile(nlf)

                            If _listeners.ActiveListener Is lis Then
                                _intelMngr.ChangeLocal(CType(nlf, LocalLogFileInfo))
                            End If

                            _intelMngr.UpdateCharacterPosition(New CharacterPosition(CType(CType(nlf, LocalLogFileInfo).CurrentSolarSystem, Celestial).Name, lis.CharacterName, lis Is _listeners.ActiveListener))
                        Else
                            Await Application.Current.Dispatcher.BeginInvoke(Sub(nlf1 As LogFileInfo) lis.AddAndOpenChannelLog(nlf1), nlf)
                        End If

                        ' count only includes files that were actually opened.
                        count += 1

                        If sw.ElapsedMilliseconds >= 1000 Then
                            RaiseEvent LogAnalyzed(Me, New LogAnalysisEventArgs(fileSystemInfos.Count, totalListeners, count, newListeners, newFiles))
                            sw.Restart()
                        End If
                    End If
                Next

                ' Log searching is re-enabled before DoLogSearch is awaited below.
                _disableLogSearch = False

                Log("Log analysis complete.")

                RaiseEvent LogAnalysisComplete(Me, New LogAnalysisEventArgs(fileSystemInfos.Count, totalListeners, count, newListeners, newFiles))

                If newListeners > 0 Then
                    ' The update is started without being awaited.
                    _listeners.UpdateListenerInfoAsync(0)
                End If

                Await DoLogSearch()

                ' LogAnalysisInProgress stays true until the follow-up search has finished.
                LogAnalysisInProgress = False
            Else
                Log("Analyze chatlogs: chat logs directory does not exist!")
            End If
        End If
    End Sub

    ''' <summary>
    ''' On Add, only valid listeners start work. Any running search is cancelled and
    ''' ResetLogSearchQueued is awaited on the thread pool before a new search is started.
    ''' </summary>
    Private Async Sub _listeners_ListenerCollectionChanged(sender As Object, e As Entities.EventArguments.ListenerCollectionChangedEventArgs) Handles _listeners.ListenerCollectionChanged
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                If e.Listener.IsListenerValid Then
                    If _logSearchInProgress Then
                        Log("Cancelling previous log search.")
                        _cancelLogSearch = True
                        Await Task.Run(AddressOf ResetLogSearchQueued)
                    End If

                    Await DoLogSearch()
                    ' Only the first local log found sets the character position, because of the
                    ' Exit For below.
                    For Each cl As ChannelLogFileInfo In e.Listener.ValidChannelLogsView
                        Dim l = TryCast(cl.Lfi, LocalLogFileInfo)

                        If l IsNot Nothing Then
                            _intelMngr.UpdateCharacterPosition(New CharacterPosition(CType(l.CurrentSolarSystem, Celestial).Name, e.Listener.CharacterName, e.Listener Is _listeners.ActiveListener))
                            Exit For
                        End If
                    Next
                End If

            Case NotifyCollectionChangedAction.Remove
                ' Every valid log is closed, and a failure is logged without stopping the loop.
                ' The character's intel locations are then removed.
                For Each cl As ChannelLogFileInfo In e.Listener.ValidChannelLogsView
                    If Not cl.Lfi.CloseLogFile() Then
                        Log($"Failed to close log file: {cl.Lfi.FileInfo.Name}")
                    End If
                Next

                _intelMngr.RemoveCharacterLocations(e.Listener.CharacterName)
                Log($"Removed listener '{e.Listener.CharacterName}'.")
        End Select


    End Sub
End Class
End Namespace
