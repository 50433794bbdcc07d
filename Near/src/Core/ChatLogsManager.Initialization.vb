' Starts the chat-log manager: it checks that both configured log directories exist, replaces any
' earlier directory watchers and closes the log infos they fed, then watches both directories (or
' a junction point's target) and runs a log search. DoLogSearch counts each valid listener's
' subscribed logs, runs SearchLogs on a pool thread under the write lock, recounts, and raises
' start, complete or cancelled events. Both methods end by pointing the intel manager at the first
' usable local-channel log of each listener, so character positions appear without user action.
' Timers are started in a fixed order around these steps.
Imports System.IO
Imports System.Windows
Imports Near.Core.Entities
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.Triggers

Namespace Core

    Partial Public Class ChatLogsManager
        Inherits Talmedor.Util.NotifyPropertyChangedExtObject


#Region "Public Methods"

        ''' <summary>
        ''' Being an Async Sub, callers cannot await it and regain control at the first Await,
        ''' before the search has finished.
        ''' </summary>
        Public Async Sub Initialize()

            ' Started before the directory checks, so this timer runs even when Initialize exits
            ' early on a missing directory.
            _bagClearTimer.Start()

            ' The combined case is tested first so that, with both directories missing, the user
            ' sees one message instead of two; every early exit leaves existing watchers and
            ' listeners untouched.
            If Not Directory.Exists(_userSettings.ChatLogsDirectory) AndAlso Not Directory.Exists(_userSettings.GameLogsDirectory) Then

                ' TryFindResource returns Nothing when the key is absent, in which case the
                ' English text below is shown; the two checks that follow use the same fallback.
                Dim localizedMessage As Object = Application.Current.TryFindResource("Sm_13")

                Dim message = "Couldn't find both of EVE's logs directories. " +
                           "Make sure you have EVE Online installed or point towards the proper location for both the chat and game logs."

                If (Not localizedMessage Is Nothing) Then _
                    message = CType(localizedMessage, String)

                MessageBox.Show(message)

                Exit Sub
            End If

            If Not Directory.Exists(_userSettings.ChatLogsDirectory) Then
                Dim localizedMessage As Object = Application.Current.TryFindResource("Sm_8")

                Dim message = "Couldn't find EVE's chat log directory. Make sure you have EVE Online installed or point towards the proper location."

                If (Not localizedMessage Is Nothing) Then _
                    message = CType(localizedMessage, String)

                MessageBox.Show(message)

                Exit Sub
            End If

            If Not Directory.Exists(_userSettings.GameLogsDirectory) Then
                Dim localizedMessage As Object = Application.Current.TryFindResource("Sm_12")

                Dim message = "Couldn't find EVE's game log directory. Make sure you have EVE Online installed or point towards the proper location."

                If (Not localizedMessage Is Nothing) Then _
                    message = CType(localizedMessage, String)

                MessageBox.Show(message)

                Exit Sub
            End If

            ' DISPOSE OF ANY OLD WATCHERS WE MAY OF SPAWNED IF WE WERE HERE BEFORE.
            If _gameLogDirectoryWatcher IsNot Nothing AndAlso _chatLogDirectoryWatcher IsNot Nothing Then
                ' With both watchers present, every listener's log infos of any type are closed;
                ' the branches below close only the log type whose watcher existed.
                _chatLogDirectoryWatcher.StopWatch()
                _gameLogDirectoryWatcher.StopWatch()

                For Each l As Listener In _listeners.Listeners
                    Dim lBlock As Listener = l
                    ' Each close runs on the UI dispatcher and is awaited, so listeners are closed
                    ' one after another before the new watchers are built; lBlock copies the loop
                    ' variable for the lambda.
                    Await Application.Current.Dispatcher.BeginInvoke(New Action(Sub() lBlock.CloseAndRemoveLogInfos((LogFileTypes.Any))))
                Next
            ElseIf _gameLogDirectoryWatcher IsNot Nothing Then
                _gameLogDirectoryWatcher.StopWatch()

                For Each l As Listener In _listeners.Listeners
                    Dim lBlock As Listener = l
                    Await Application.Current.Dispatcher.BeginInvoke(New Action(Sub() lBlock.CloseAndRemoveLogInfos((LogFileTypes.GameLog))))
                Next
            ElseIf _chatLogDirectoryWatcher IsNot Nothing Then
                _chatLogDirectoryWatcher.StopWatch()

                For Each l As Listener In _listeners.Listeners
                    Dim lBlock As Listener = l
                    Await Application.Current.Dispatcher.BeginInvoke(New Action(Sub() lBlock.CloseAndRemoveLogInfos((LogFileTypes.Channel))))
                Next
            End If

            ' If the configured path is a junction point, its target is watched instead and the
            ' redirect is logged; the pattern, notify filter and other arguments are the same in
            ' both cases.
            If Not Talmedor.Util.JunctionPoint.Exists(_userSettings.ChatLogsDirectory) Then
                _chatLogDirectoryWatcher = New Talmedor.FileSystem.FileSysWatcher(_userSettings.ChatLogsDirectory, "*.*", NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.LastWrite, True, Nothing, Nothing, False)
            Else
                _chatLogDirectoryWatcher = New Talmedor.FileSystem.FileSysWatcher(Talmedor.Util.JunctionPoint.GetTarget(_userSettings.ChatLogsDirectory), "*.*", NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.LastWrite, True, Nothing, Nothing, False)
                Log($"Watching target of junction point - Chat logs directory supplied is a junction point with target: '{Talmedor.Util.JunctionPoint.GetTarget(_userSettings.ChatLogsDirectory)}'!")
            End If

            ' The chat watcher is running before the game-log watcher is built, and both run
            ' before the search below starts.
            _chatLogDirectoryWatcher.StartWatch()

            If Not Talmedor.Util.JunctionPoint.Exists(_userSettings.GameLogsDirectory) Then
                _gameLogDirectoryWatcher = New Talmedor.FileSystem.FileSysWatcher(_userSettings.GameLogsDirectory, "*.*", NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.LastWrite, True, Nothing, Nothing, False)
            Else
                _gameLogDirectoryWatcher = New Talmedor.FileSystem.FileSysWatcher(Talmedor.Util.JunctionPoint.GetTarget(_userSettings.GameLogsDirectory), "*.*", NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.LastWrite, True, Nothing, Nothing, False)
                Log($"Watching target of junction point - Game logs directory supplied is a junction point with target: '{Talmedor.Util.JunctionPoint.GetTarget(_userSettings.GameLogsDirectory)}'!")
            End If

            _gameLogDirectoryWatcher.StartWatch()

            ' Awaited so the check timer and the local seeding below see the logs that the search
            ' has marked valid.
            Await DoLogSearch()

            _logCheckTimer.Start()
            'I think this updates existing character location so you dont have to click around to see your filters active immediatly 
            For Each l In _listeners.Listeners
                ' Only the first subscribed log that is not invalid and is a local channel is
                ' used; Exit For leaves just this inner loop, so each listener gets at most one
                ' position update.
                For Each chanLog In l.SubscribedLogs
                    If chanLog.State <> ChannelLogFileInfoStates.Invalid AndAlso chanLog.Lfi.LogFileType = LogFileTypes.Local Then
                        If l Is _listeners.ActiveListener Then
                            ' Only the active listener changes the intel manager's current local;
                            ' the others only report where their character is.
                            _intelMngr.ChangeLocal(CType(chanLog.Lfi, LocalLogFileInfo))
                        End If

                        ' CurrentSolarSystem is cast to a Celestial to read its Name for the
                        ' position record.
                        _intelMngr.UpdateCharacterPosition(New Near.Models.CharacterPosition(CType(CType(chanLog.Lfi, LocalLogFileInfo).CurrentSolarSystem, Essence.Tables.Map.Celestial).Name, l.CharacterName, l Is _listeners.ActiveListener))

                        Exit For
                    End If
                Next
            Next

            ' Started last, after positions have been seeded from the logs found by the search.
            _locationCheckTimer.Start()


        End Sub

        Public Async Function DoLogSearch() As Task
            ' Returns without raising any event when there are no listeners, a search is already
            ' running, or searching is disabled.
            If _listeners.Listeners.Count = 0 OrElse _logSearchInProgress OrElse _disableLogSearch Then _
                Exit Function

            ' Marks the search as running for the rest of the method; both exit paths below clear
            ' it again.
            LogSearchInProgress = True

            ' Spins without yielding until the core reports that no modification is in progress.
            While _myCore.ModificationInProgress

            End While

            ' invalidLogCount counts listeners with at least one invalid log, totalLogCount counts
            ' invalid logs and validLogCount the others, skipping listeners that are not valid.
            ' Example: listener A with two invalid logs and one valid log plus listener B with one
            ' invalid log give 2, 1 and 3.
            Dim invalidLogCount As UInt32 = 0
            Dim validLogCount As UInt32 = 0
            Dim totalLogCount As UInt32 = 0

            For Each l In _listeners.Listeners
                If l.IsListenerValid = False Then
                    Continue For
                End If

                Dim invalidLog = False
                For Each cLog In l.SubscribedLogs
                    If cLog.State = ChannelLogFileInfoStates.Invalid Then
                        totalLogCount += CType(1, UInteger)

                        If invalidLog = False Then
                            invalidLogCount += CType(1, UInteger)
                            invalidLog = True
                        End If
                    Else
                        validLogCount += CType(1, UInteger)
                    End If
                Next
            Next

            ' With no invalid logs there is nothing to search, so completion is raised directly
            ' without a start event.
            If totalLogCount = 0 Then
                RaiseEvent LogSearchComplete(Me, New LogSearchEventArgs(invalidLogCount, validLogCount, totalLogCount))
                Log(String.Format("Log search ended..."))
                LogSearchInProgress = False
                Exit Function
            End If

            RaiseEvent LogSearchStart(Me, New LogSearchEventArgs(invalidLogCount, validLogCount, totalLogCount))
            Log(String.Format("Log search started..."))

            ' New, we can allow searching of logs to happen on one thread while we process on another or maybe multiple threads.
            ' Expect this Function to block using this instance variable (only atm), it can lead to inconsistencies otherwise.
            Await Task.Run(Sub()
                               Try
                                   ' SearchLogs runs on a pool thread while holding the write
                                   ' lock; Finally releases the lock even if the search throws.
                                   _threadLock.EnterWriteLock()
                                   SearchLogs()
                               Finally
                                   _threadLock.ExitWriteLock()
                               End Try
                           End Sub)

            ' Only the valid and total counts are recomputed after the search; invalidLogCount
            ' keeps its pre-search value in the events below.
            validLogCount = 0
            totalLogCount = 0

            ' Count once to find out if any new ones are ignored.
            For Each l In _listeners.Listeners
                If l.IsListenerValid = False Then
                    Continue For
                End If

                For Each cLog In l.SubscribedLogs
                    If cLog.State = ChannelLogFileInfoStates.Invalid Then
                        totalLogCount += CType(1, UInteger)
                    Else
                        validLogCount += CType(1, UInteger)
                    End If
                Next
            Next

            ' The flag is cleared after reporting so the next search is not treated as cancelled.
            If _cancelLogSearch = True Then
                RaiseEvent LogSearchCancelled(Me, New LogSearchEventArgs(invalidLogCount, validLogCount, totalLogCount))
                Log(String.Format("Log search cancelled."))
                _cancelLogSearch = False
            Else
                RaiseEvent LogSearchComplete(Me, New LogSearchEventArgs(invalidLogCount, validLogCount, totalLogCount))
                Log(String.Format("Log search ended..."))

                ' Seeding happens here only when no current local is set yet, using the same
                ' first-valid-local-log rule as Initialize.
                If _intelMngr.CurrentLocalSystem Is Nothing Then
                    ' Set current local (defaults to the first found pretty much).
                    For Each l In _listeners.Listeners
                        For Each chanLog In l.SubscribedLogs
                            If chanLog.State <> ChannelLogFileInfoStates.Invalid AndAlso chanLog.Lfi.LogFileType = LogFileTypes.Local Then
                                If l Is _listeners.ActiveListener Then
                                    _intelMngr.ChangeLocal(CType(chanLog.Lfi, LocalLogFileInfo))
                                End If
                                _intelMngr.UpdateCharacterPosition(New Near.Models.CharacterPosition(CType(CType(chanLog.Lfi, LocalLogFileInfo).CurrentSolarSystem, Essence.Tables.Map.Celestial).Name, l.CharacterName, (l Is _listeners.ActiveListener)))
                                Exit For
                            End If
                        Next
                    Next
                End If
            End If

            ' Reached on both the cancelled and the completed paths.
            LogSearchInProgress = False
        End Function

#End Region


    End Class
End Namespace
