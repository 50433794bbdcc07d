' Runs Nigs work either by pushing a NigsTask onto the shared _taskQueue for later processing or
' by running it straight away on a thread-pool thread through Task.Run. The public entry points
' take an isTask flag that picks between these two paths, and the private database wrappers block
' a pool thread on the inner call's result. Timer ticks queue statistics cleanup and ESI queries,
' and they prune expired known names and characters. Event handlers drive auto-loading of the
' active character and re-filter the characters view on the UI dispatcher. The state these
' routines share is _taskQueue, _characters, _knownNames, _concurrentKnownNames, _activeCharacter
' and _activeSystem.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Entity
Imports System.Data.Entity.Core
Imports System.Data.Entity.Validation
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Threading
Imports Near.Core.Databases
Imports Near.Core.Entities
Imports Near.Core.Entities.AzureEntities
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.KillBoardEntities
Imports Near.Core.Entities.NigsEntities
Imports Near.Helpers
Imports Near.Models.TacticalMap
Imports Talmedor
Imports Talmedor.Collections
Imports Talmedor.FileSystem
Imports Talmedor.MemoryManagement
Imports Talmedor.Util

Namespace Core
    Partial Public Class Nigs
        Inherits NotifyPropertyChangedExtObject

        ''' <summary>
        ''' Moves the reported location into the session history of each enemy that can be matched
        ''' to an entry in _characters. _taskInProgress stays True for the whole update.
        ''' </summary>
        Private Sub UpdateLocationsInCurrentSessionInternal(ByVal locationInfo As NisLocationsUpdate)
            ' A null update returns before _taskInProgress is touched.
            If locationInfo Is Nothing Then
                Exit Sub
            End If
            Dim sw As Stopwatch = New Stopwatch()
            sw.Start()
            _taskInProgress = True
            Dim activeChars As List(Of NigsCharacter) = New List(Of NigsCharacter)
            For Each c In locationInfo.Enemies
                If c.Valid Then
                    activeChars.Add(c)
                Else
                    ' An invalid enemy is swapped for the stored character with the same Id. If no
                    ' stored character has that Id, the enemy is dropped.
                    Dim x = _characters.FirstOrDefault(Function(f) f.Id = c.Id)
                    If x IsNot Nothing Then
                        activeChars.Add(x)
                    End If
                End If
            Next

            For Each c In activeChars
                ' A valid enemy is looked up again by Id, so only instances held in _characters
                ' receive the location. For example, a valid enemy with Id 5 that is not in
                ' _characters is counted in the log below but is not updated.
                Dim [char] = _characters.FirstOrDefault(Function(f) c.Id = f.Id)
                [char]?.UpdateSessionLocations(locationInfo.Location)
            Next
            ' The count is activeChars.Count, so it can include enemies that the lookup above did
            ' not find.
            Log($"Updated the session locations for {activeChars.Count} enemies in {sw.ElapsedMilliseconds} ms.")
            _taskInProgress = False
        End Sub

        ''' <summary>
        ''' With isTask True, the work goes onto _taskQueue and the returned task completes once it is
        ''' queued, not when the search is done. With False, the search runs directly on a
        ''' thread-pool thread and skips the queue.
        ''' </summary>
        Public Function SearchCharacterAsync(characterName As String, Optional isTask As Boolean = True) As Task
            Return Task.Run(Sub()
                                If isTask Then
                                    _taskQueue.Enqueue(New NigsTask(characterName, Enums.NigsTasks.SearchCharacter))
                                Else
                                    SearchCharacterInternal(characterName, isTask)
                                End If
                            End Sub)
        End Function

        ''' <summary>
        ''' The interval string is the task payload on the queued path. The returned task completes
        ''' once the item is enqueued, not when the query has run.
        ''' </summary>
        Public Function LastActivityQueryAsync(activityInterval As String, Optional isTask As Boolean = True) As Task
            Return Task.Run(Sub()
                                If isTask Then
                                    _taskQueue.Enqueue(New NigsTask(activityInterval, Enums.NigsTasks.QueryLastActivity))
                                Else
                                    QueryLastActivity(activityInterval)
                                End If
                            End Sub)
        End Function

        ''' <summary>
        ''' Only the direct path checks for duplicates; a queued name goes into _taskQueue without
        ''' being checked here.
        ''' </summary>
        Public Function AddKnownNameAsync(character As String, Optional isTask As Boolean = True) As Task
            Return Task.Run(Sub()
                                If isTask Then
                                    _taskQueue.Enqueue(New NigsTask(character, Enums.NigsTasks.AddKnownName))
                                Else
                                    ' All returns True on an empty collection, so the first name
                                    ' is always added.
                                    If _knownNames.All(Function(k) k.CharacterName <> character) Then
                                        AddKnownName(character)
                                    Else
                                        Log($"Cannot add known name '{character}', already in the collection.")
                                        NigsAddKnownNameStatus = $"'{character}' is already a known name."
                                        ' A duplicate still raises AddKnownNameCompleted,
                                        ' marshalled to the UI thread with BeginInvoke, so
                                        ' listeners get a completion either way and can read
                                        ' NigsAddKnownNameStatus.
                                        Application.Current.Dispatcher.BeginInvoke(Sub() RaiseEvent AddKnownNameCompleted(Me, EventArgs.Empty))
                                    End If
                                End If
                            End Sub)
        End Function

        ''' <summary>
        ''' Each private wrapper from here to StoreSystemJumpStatisticsAsync runs its synchronous
        ''' Internal method on a pool thread. The returned task completes when that method returns,
        ''' and it faults if the method throws.
        ''' </summary>
        Private Function RetrieveSystemStatisticsAsync(Optional updateTacticalMap As Boolean = False, Optional queryEsiStats As Boolean = False) As Task
            Return Task.Run(Sub()
                                RetrieveSystemStatisticsInternal(updateTacticalMap, queryEsiStats)
                            End Sub)
        End Function

        Private Function RequeryKillStatisticsAsync() As Task
            Return Task.Run(Sub()
                                RequeryKillStatisticsInternal()
                            End Sub)
        End Function

        Private Function RequeryJumpStatisticsAsync() As Task
            Return Task.Run(Sub()
                                RequeryJumpStatisticsInternal()
                            End Sub)
        End Function

        Private Function CleanupSystemStatisticsAsync() As Task
            Return Task.Run(Sub()
                                CleanupSystemStatisticsInternal()
                            End Sub)
        End Function

        ''' <summary>
        ''' The list is passed by reference, so the caller should not change it until the returned
        ''' task has completed.
        ''' </summary>
        Private Function StoreSystemKillStatisticsAsync(ks As List(Of TacticalSystemStatisticsKills)) As Task
            Return Task.Run(Sub()
                                StoreSystemKillStatisticsInternal(ks)
                            End Sub)
        End Function

        Private Function StoreSystemJumpStatisticsAsync(js As List(Of TacticalSystemStatisticsJumps)) As Task
            Return Task.Run(Sub()
                                StoreSystemJumpStatisticsInternal(js)
                            End Sub)
        End Function

        ''' <summary>
        ''' The result is True only when the database file exists after initialization. When no
        ''' LocalDB instance is found, the result is False and nothing is attempted.
        ''' </summary>
        Private Function InitializeDatabaseTask() As Task(Of Boolean)
            Return Task.Run(Of Boolean)(Function()
                                            Try
                                                If Not DatabaseHelper.CheckLocalDbExists() Then
                                                    Log($"Couldn't initialize the database: there is no local db instance installed.")
                                                    Return False
                                                End If
                                                Using ctx As New RecordKeepingContext(DatabaseHelper.CreateConnection(), True)
                                                    Dim sw As Stopwatch = New Stopwatch()
                                                    sw.Start()
                                                    ' With force False, the context initializer runs
                                                    ' only if it has not already run for this context
                                                    ' type in the app domain.
                                                    ctx.Database.Initialize(False)
                                                    Log($"Database initialized in: {sw.ElapsedMilliseconds} ms")
                                                End Using
                                                ' The result comes from the file check, not from
                                                ' Initialize itself.
                                                Return _dbFile.Exists
                                            Catch ex As Exception
                                                ' Recovery has two stages. If the file is missing,
                                                ' the database is dropped through the context and
                                                ' initialized again. Otherwise the files on disk are
                                                ' deleted first.
                                                Log($"Database file exists: {_dbFile.Exists}")
                                                If Not _dbFile.Exists Then
                                                    Try
                                                        Using ctx As New RecordKeepingContext(DatabaseHelper.CreateConnection(), True)
                                                            Dim sw As Stopwatch = New Stopwatch()
                                                            sw.Start()
                                                            ctx.Database.Delete()
                                                            ctx.Database.Initialize(False)
                                                            Log($"Deleted database and re-initialized it in: {sw.ElapsedMilliseconds} ms")
                                                        End Using
                                                        ' Returning here means the file-deletion stage below
                                                        ' only runs when the file still existed after the
                                                        ' first failure.
                                                        Return _dbFile.Exists
                                                    Catch ex2 As Exception
                                                        Log($"Database failed to initialize: {ex2.Message}")
                                                        Return False
                                                    End Try
                                                End If

                                                Try
                                                    Log($"Deleting database file")
                                                    ' The data file and its log file are removed from
                                                    ' disk before EF is asked to drop and re-create the
                                                    ' database.
                                                    _dbFile.Delete()
                                                    _dbLogFile.Delete()

                                                    Log($"Database file exists: {_dbFile.Exists}")

                                                    Using ctx As New RecordKeepingContext(DatabaseHelper.CreateConnection(), True)
                                                        Dim sw As Stopwatch = New Stopwatch()
                                                        sw.Start()
                                                        ' Database.Delete returns whether a database existed
                                                        ' and was dropped; that Boolean is what gets logged.
                                                        Log($"Deleting database: {ctx.Database.Delete()}")
                                                        ctx.Database.Initialize(False)
                                                        Log($"Deleted database completely and re-initialized it in: {sw.ElapsedMilliseconds} ms")
                                                    End Using
                                                    Return _dbFile.Exists
                                                Catch ex2 As Exception
                                                    Log($"Database failed to initialize: {ex2.Message}")
                                                    Return False
                                                End Try
                                            End Try
                                        End Function)
        End Function

        ''' <summary>
        ''' This wrapper and the two after it block a pool thread on the inner task's Result. An
        ''' inner failure therefore arrives wrapped in an AggregateException and faults the outer
        ''' task.
        ''' </summary>
        Private Function FindCharacterByNameAsync(name As String) As Task(Of NigsCharacter)
            Return Task.Run(Of NigsCharacter)(Function()
                                                  Return FindEveEntityAsync(name).Result
                                              End Function)
        End Function

        Private Function StoreCharacterAsync(c As NigsCharacter) As Task(Of Boolean)
            Return Task.Run(Of Boolean)(Function()
                                            Return StoreEveEntityAsync(c).Result
                                        End Function)
        End Function

        Private Function UpdateCharacterAsync(c As NigsCharacter) As Task(Of Boolean)
            Return Task.Run(Of Boolean)(Function()
                                            Return UpdateEveEntityAsync(c).Result
                                        End Function)
        End Function

        Private Function GetKnownNamesFromDb(nameExpiration As TimeSpan) As Task(Of List(Of KnownName))
            Return Task.Run(Of List(Of KnownName))(Function()
                                                       Return GetKnownNames(nameExpiration).Result
                                                   End Function)
        End Function

        ''' <summary>
        ''' Unlike GetKnownNamesFromDb, the inner call returns the list directly, so no Result is
        ''' awaited.
        ''' </summary>
        Private Function GetKnownNamesFromDbAsNisCharacters(nameExpiration As TimeSpan) As Task(Of List(Of NigsCharacter))
            Return Task.Run(Of List(Of NigsCharacter))(Function()
                                                           Return GetKnownNamesAsNisCharacters(nameExpiration)
                                                       End Function)
        End Function

        ''' <summary>
        ''' Recreates the database unless Nigs is offline or initializing. The status strings are
        ''' matched exactly. The result is whether the file exists afterwards, and any exception
        ''' gives False.
        ''' </summary>
        Public Function ReloadAsync() As Task(Of Boolean)
            Return Task.Run(Of Boolean)(Function()
                                            Try
                                                If _nigsStatus = "Offline" Then
                                                    Log($"Failed to reload database: Nigs is offline")
                                                    Return False
                                                End If

                                                If _nigsStatus = "Initializing" Then
                                                    Log($"Failed to reload database: Nigs is initializing")
                                                    Return False
                                                End If

                                                Using ctx As New RecordKeepingContext(DatabaseHelper.CreateConnection(), True)
                                                    Dim sw As Stopwatch = New Stopwatch()
                                                    sw.Start()
                                                    ' Delete runs before Initialize, so the records
                                                    ' stored before the reload are dropped.
                                                    ctx.Database.Delete()
                                                    ctx.Database.Initialize(False)
                                                    Log($"Database reloaded in: {sw.ElapsedMilliseconds} ms")
                                                End Using
                                                Return _dbFile.Exists
                                            Catch ex As Exception
                                                Log($"Database failed to reload: {ex.Message}")
                                                Return False
                                            End Try
                                        End Function)
        End Function

        ''' <summary>
        ''' This wrapper and the three below it move a synchronous database call onto a pool thread
        ''' and hand back its result through the task.
        ''' </summary>
        Private Function GetSystemStatisticsFromDb(statExpiration As TimeSpan) As Task(Of List(Of TacticalSystemStatisticsFull))
            Return Task.Run(Of List(Of TacticalSystemStatisticsFull))(Function()
                                                                          Return GetStatistics(statExpiration)
                                                                      End Function)
        End Function

        Private Function StoreStatJumpsAsync(js As List(Of TacticalSystemStatisticsJumps)) As Task(Of Boolean)
            Return Task.Run(Of Boolean)(Function()
                                            Return StoreJumpsInDatabase(js)
                                        End Function)
        End Function

        Private Function StoreStatKillsAsync(ks As List(Of TacticalSystemStatisticsKills)) As Task(Of Boolean)
            Return Task.Run(Of Boolean)(Function()
                                            Return StoreRecords(ks)
                                        End Function)
        End Function

        Private Function CleanUpSystemStatisticsInDb(statExpiration As TimeSpan) As Task(Of Boolean)
            Return Task.Run(Of Boolean)(Function()
                                            Return CleanupKillStatisticsDb()
                                        End Function)
        End Function

        'Remove selected character name from datagrid 
        Public Sub RemoveKnownName(kName As KnownName)
            ' The entry stays in _concurrentKnownNames. It becomes subject to expiration again,
            ' and its clock restarts from now. For example, with a 3-day expiration, a name
            ' removed at time T is purged at the first timer tick after T plus 3 days. The log
            ' line is written only when the dictionary holds the name.
            _knownNames.Remove(kName)
            If _concurrentKnownNames.ContainsKey(kName.CharacterName) Then
                _concurrentKnownNames(kName.CharacterName).ExcludeFromExpiration = False
                _concurrentKnownNames(kName.CharacterName).RetrievalTime = DateTime.Now
                Log($"Removed known name {kName.CharacterName}")
            End If
        End Sub

        'Grab all known names as list
        Public Function GetKnownNamesList() As List(Of KnownName)
            ' ToList copies the values into a new list, so later additions or removals in the
            ' dictionary don't change the returned list. The KnownName objects themselves are
            ' shared.
            Return _concurrentKnownNames.Values.ToList()
        End Function

        ''' <summary>
        ''' Runs two passes: one expires known names from the concurrent dictionary and one drops
        ''' stale characters from _characters. Each pass logs its counts.
        ''' </summary>
        Private Sub _clearExpiredNamesProcessTimer_Tick(sender As Object, e As EventArgs) Handles _clearExpiredNamesProcessTimer.Tick
            Dim removedNames As Integer = 0
            Dim failedNames As Integer = 0
            Dim notExpiredNames As Integer = 0
            Dim excludedNames As Integer = 0
            For Each name As KnownName In _concurrentKnownNames.Values
                ' An expiration setting of 0 turns the pass off, and every name is counted as not
                ' expired.
                If _userSettings.NigsKnownNamesExpiration = 0 Then
                    notExpiredNames += 1
                Else
                    If name.ExcludeFromExpiration Then
                        excludedNames += 1
                    Else
                        ' The setting is in days, as the five-argument TimeSpan takes days first.
                        ' With a setting of 2, a name retrieved at 10:00 on day 1 is removed at
                        ' the first tick after 10:00 on day 3.
                        If name.RetrievalTime + New TimeSpan(_userSettings.NigsKnownNamesExpiration, 0, 0, 0, 0) < DateTime.Now Then
                            Dim x As KnownName = Nothing
                            ' A ConcurrentDictionary's Values property is a snapshot, so removing
                            ' entries inside this loop is allowed. TryRemove fails when another
                            ' thread has already removed the key, and that case is counted as
                            ' failed.
                            If _concurrentKnownNames.TryRemove(name.CharacterName, x) Then
                                removedNames += 1
                            Else
                                failedNames += 1
                            End If
                        Else
                            notExpiredNames += 1
                        End If
                    End If
                End If
            Next

            Log($"Known names removal: {removedNames} removed, {notExpiredNames} not expired, {excludedNames} excluded, {failedNames} unable to remove.")

            Dim dictionaryBytes As Long
            ' The size logged is the length of the BinaryFormatter stream for the whole
            ' dictionary, not its in-memory footprint. The dictionary is serialized on every tick
            ' just to measure it.
            Using stream = New MemoryStream()
                Dim formatter = New BinaryFormatter()
                formatter.Serialize(stream, _concurrentKnownNames)
                dictionaryBytes = stream.Length
            End Using
            Log($"Memory size of known names dictionary: {dictionaryBytes} Bytes; {_concurrentKnownNames.Count} items.")
            Log($"Size of characters list: {_characters.Count} items.")

            Dim removedCharacters As Integer = 0
            Dim notExpiredCharacters As Integer = 0
            Dim toRemove As List(Of NigsCharacter) = New List(Of NigsCharacter)
            ' Expired characters are gathered first and removed after the loop, so _characters is
            ' not modified while it is being enumerated.
            For Each c As NigsCharacter In _characters
                ' Here the setting is in hours, as TimeSpan(hours, 0, 0) is used. A setting of 24
                ' keeps a character for one day.
                If _userSettings.NigsCharacterInfoExpiration = 0 Then
                    notExpiredCharacters += 1
                Else
                    ' The age is measured from the last known location date when there is one,
                    ' otherwise from CreatedOn.
                    If c.LastKnownLocationDate Is Nothing Then
                        If c.CreatedOn + New TimeSpan(_userSettings.NigsCharacterInfoExpiration, 0, 0) < DateTime.Now Then
                            toRemove.Add(c)
                        Else
                            notExpiredCharacters += 1
                        End If
                    Else
                        If c.LastKnownLocationDate.Value + New TimeSpan(_userSettings.NigsCharacterInfoExpiration, 0, 0) < DateTime.Now Then
                            toRemove.Add(c)
                        Else
                            notExpiredCharacters += 1
                        End If
                    End If
                End If
            Next
            For Each c As NigsCharacter In toRemove
                _characters.Remove(c)
                removedCharacters += 1
            Next
            Log($"Character info removal: {removedCharacters} removed, {notExpiredCharacters} not expired.")
        End Sub

        ''' <summary>
        ''' Returns, in input order, the first stored character whose Name equals each input's Name.
        ''' Inputs with no match are skipped, and duplicate inputs yield duplicate entries. The cost
        ''' grows with input count times _characters count.
        ''' </summary>
        Public Function GetKnownCharacters(names As IEnumerable(Of NigsCharacter)) As List(Of NigsCharacter)
            Dim r As List(Of NigsCharacter) = New List(Of NigsCharacter)
            For Each c As NigsCharacter In names
                For Each k As NigsCharacter In _characters
                    If c.Name = k.Name Then
                        r.Add(k)
                        Exit For
                    End If
                Next
            Next
            Return r
        End Function

        ''' <summary>
        ''' Stops the previous character's last-known timer and frees its kill and loss lists. It
        ''' then installs the new character and starts its timer. ActiveCharacterChanged is raised
        ''' later on the dispatcher, carrying the previous and new characters.
        ''' </summary>
        Public Sub SwitchActiveCharacter(c As NigsCharacter)
            Dim previous As NigsCharacter = _activeCharacter
            If _activeCharacter IsNot Nothing Then
                _activeCharacter.StopLastKnownTimer()
                ' The Integer counts convert to Boolean, so the lists are cleared, followed by a
                ' forced collection, only when either one is non-empty.
                If _activeCharacter.Kills.Count OrElse _activeCharacter.Losses.Count Then
                    _activeCharacter.Kills.Clear()
                    _activeCharacter.Losses.Clear()
                    GC.Collect()
                End If
            End If
            ' The next line reads the field, so it relies on the ActiveCharacter setter having
            ' stored c in _activeCharacter.
            Me.ActiveCharacter = c
            _activeCharacter.StartLastKnownTimer()

            Application.Current.Dispatcher.BeginInvoke(Sub()
                                                           RaiseEvent ActiveCharacterChanged(Me, New Talmedor.Util.EventArguments.PropertyChangedExtEventArgs(Of NigsCharacter)(previous, c, "ActiveCharacter"))
                                                       End Sub)
        End Sub

        ''' <summary>
        ''' Shows the first valid enemy in the active system unless that enemy is already the active
        ''' character. When the system has enemies but none are valid yet, one retry is scheduled
        ''' through _retryCharacterLoadTimer. The retry passes isRetry True, so it never schedules
        ''' another.
        ''' </summary>
        Public Sub AutoLoadCharacter(Optional isRetry As Boolean = False)
            If _activeSystem IsNot Nothing Then
                ' The system is compared by reference to the one the retry was started for.
                ' _autoLoadForSystem is set just before the timer starts, so a system change in
                ' between cancels the retry.
                If isRetry AndAlso _autoLoadForSystem IsNot _activeSystem Then
                    Log($"Retry of auto-load cancelled since system has already been changed from '{_autoLoadForSystem.SystemName}' to '{_activeSystem.SystemName}'!")
                    Exit Sub
                End If

                ' With no enemies at all, nothing is shown and no retry is scheduled.
                If _activeSystem.EnemiesCollection.Count Then
                    For Each e As NigsCharacter In _activeSystem.EnemiesCollection
                        If e.Valid Then
                            If _activeCharacter IsNot Nothing AndAlso _activeCharacter.Id = e.Id Then
                                Log($"Auto-loading of character cancelled: character already active - ID: {e.Id} - name: '{e.Name}'")
                                Exit Sub
                            End If
                            Log($"Auto-loading character with ID: {e.Id} and name: '{e.Name}'")
                            ShowCharacterInfo(e.Id)
                            Exit Sub
                        End If
                    Next
                    If Not isRetry Then
                        Log("Starting retry sequence for auto-loading characters.")
                        _autoLoadForSystem = _activeSystem
                        _retryCharacterLoadTimer.Start()
                    Else
                        Log($"Auto-loading of character failed for system '{_activeSystem.SystemName}'")
                    End If
                End If
            End If
        End Sub

        Private Sub _activeSystem_StateChanged(sender As Object, e As SystemStateChangedEventArgs) Handles _activeSystem.StateChanged
            ' Both settings must be on for a state change of the active system to trigger
            ' auto-loading again.
            If _userSettings.NisAutoLoadCharacter AndAlso _userSettings.NisKeepAutoLoadingForSystem Then
                AutoLoadCharacter()
            End If
        End Sub

        Private Sub _retryCharacterLoadTimer_Tick(sender As Object, e As EventArgs) Handles _retryCharacterLoadTimer.Tick
            ' The timer is stopped first so each Start yields a single retry.
            _retryCharacterLoadTimer.Stop()
            AutoLoadCharacter(True)
        End Sub

        Private Sub _userSettings_CompactKillMailsChanged(sender As Object, e As Talmedor.Util.EventArguments.PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.CompactKillMailsChanged
            ' Only turning compact kill mails off queues a fresh general-info retrieval for the
            ' active character, with {True} as the task arguments.
            If Not e.NewValue Then
                _taskQueue.Enqueue(New NigsTask(_activeCharacter, Enums.NigsTasks.RetrieveGeneralInfo, {True}))
            End If
        End Sub

        Private Sub _activeCharacter_NewSessionLocation(sender As Object, e As EventArgs) Handles _activeCharacter.NewSessionLocation
            RaiseEvent NewSessionLocation(sender, e)
        End Sub

        Private Sub _userSettings_RefreshCharacterNamesCollection(sender As Object, e As Object) Handles _userSettings.RefreshCharacterNamesCollection
            _charactersView?.Refresh()
        End Sub

        ''' <summary>
        ''' Decides whether a character is shown, using the filter type string from the settings.
        ''' Types that match no case, as well as "Active System" and "Region Name", hide every
        ''' character.
        ''' </summary>
        Private Function FilterCharacterNames(item As Object) As Boolean
            Dim character As NigsCharacter = item
            Dim t As String = _userSettings.CurrentNamesCollectionFilterType
            Select Case t
                Case "None - Current Session"
                    Return True

                Case "Character Name"
                    If Not String.IsNullOrWhiteSpace(_userSettings.CurrentNamesFilterStrCharacterName) Then
                        ' The match is a case-insensitive substring test. A blank filter text
                        ' shows everyone.
                        If Not character.Name.ToLowerInvariant().Contains(_userSettings.CurrentNamesFilterStrCharacterName.ToLowerInvariant()) Then
                            Return False
                        End If
                    End If
                    Return True

                Case "Active System"
                    Return False

                Case "Region Name"
                    Return False

                Case "Active Radar"
                    ' A character is shown if its name, ignoring case, appears among the enemies
                    ' of any system the renderer lists for the radar. Systems with no intel are
                    ' skipped. This runs once per item, so each refresh costs items times radar
                    ' systems times enemies.
                    Dim filter As List(Of String) = _renderer.GetRadarSystems()
                    For Each s As String In filter
                        Dim sys As SystemIntel = _intelMngr.GetSystemIntel(s, True)
                        If sys IsNot Nothing Then
                            For Each c As NigsCharacter In sys.EnemiesCollection
                                If c.Name.ToLowerInvariant() = character.Name.ToLowerInvariant() Then
                                    Return True
                                End If
                            Next
                        End If
                    Next
                    Return False

                Case "Last Activity"
                    If String.IsNullOrWhiteSpace(_userSettings.CurrentNamesFilterStrLastActivity) Then
                        Return True
                    End If
                    Try
                        ' The filter text is read as minutes; "30" gives 30 minutes. Text that
                        ' CInt cannot convert throws, is logged, and ends at the final Return
                        ' False.
                        Dim ts As TimeSpan = New TimeSpan(0, CInt(_userSettings.CurrentNamesFilterStrLastActivity), 0)
                        If character.LastKnownLocationDate IsNot Nothing Then
                            ' Subtracting UtcNow minus Now treats the stored date as UTC and
                            ' converts it to local time before the age is taken. At UTC+2, a
                            ' character last seen at 10:00 UTC becomes 12:00 local. At 12:20 local
                            ' its age is 20 minutes, which passes a "30" filter. Characters with
                            ' no date are hidden.
                            If DateTime.Now - (character.LastKnownLocationDate.Value - (DateTime.UtcNow - DateTime.Now)) <= ts Then
                                Return True
                            End If
                        End If
                        Return False
                    Catch ex As Exception
                        Log($"LastActivity value parse error: {ex.Message}")
                    End Try

            End Select
            Return False
        End Function

        Private Sub _intelMngr_StateChanged(sender As Object, e As SystemStateChangedEventArgs) Handles _intelMngr.StateChanged
            ' Refresh is posted to the dispatcher so the filter runs on the UI thread. The null
            ' checks make the call a no-op when there is no application or no view yet.
            Application.Current?.Dispatcher?.BeginInvoke(Sub()
                                                             _charactersView?.Refresh()
                                                         End Sub)
        End Sub

        Private Sub _userSettings_TravelModeChanged(sender As Object, e As Talmedor.Util.EventArguments.PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.TravelModeChanged
            Application.Current?.Dispatcher?.BeginInvoke(Sub()
                                                             _charactersView?.Refresh()
                                                         End Sub)
        End Sub

        Private Sub _userSettings_RadarJumpRadiusChanged(sender As Object, e As Entities.EventArguments.RadarJumpRadiusChangedEventArgs) Handles _userSettings.RadarJumpRadiusChanged
            Application.Current?.Dispatcher?.BeginInvoke(Sub()
                                                             _charactersView?.Refresh()
                                                         End Sub)
        End Sub

        Private Sub _statCleanUpTimer_Tick(sender As Object, e As EventArgs) Handles _statCleanUpTimer.Tick
            ' Only queues the cleanup; the work runs wherever _taskQueue is processed.
            _taskQueue.Enqueue(New NigsTask(Nothing, Enums.NigsTasks.CleanStats, Nothing))
        End Sub

        Private Sub _statRetrieveJumpsTimer_Tick(sender As Object, e As EventArgs) Handles _statRetrieveJumpsTimer.Tick
            ' While map statistics are disabled, the timer keeps ticking and queues nothing. Once
            ' a query is queued, the timer stops itself, and nothing here restarts it.
            If _userSettings.IsMapStatisticsEnabled Then
                _taskQueue.Enqueue(New NigsTask(Nothing, Enums.NigsTasks.QueryEsiJumps, Nothing))
                _statRetrieveJumpsTimer.Stop()
            End If
        End Sub

        Private Sub _statRetrieveKillsTimer_Tick(sender As Object, e As EventArgs) Handles _statRetrieveKillsTimer.Tick
            If _userSettings.IsMapStatisticsEnabled Then
                _taskQueue.Enqueue(New NigsTask(Nothing, Enums.NigsTasks.QueryEsiKills, Nothing))
                _statRetrieveKillsTimer.Stop()
            End If
        End Sub

        ''' <summary>
        ''' Adds the kills ESI answered to each system's statistics in memory, as the jumps are; one
        ''' already there for the same time is kept. The queued StoreStatsKills task stores them.
        ''' </summary>
        Private Function UpdateKillStatistics(ks As List(Of TacticalSystemStatisticsKills)) As Task(Of Boolean)
            ' An empty list just returns True, and True is the only result this code produces.
            ' Contains relies on the kill type's equality to detect entries already present.
            Return Task.Run(Function()
                                For Each k In ks
                                    Dim stats = GetOrAddSystemStatistics(k.SystemId)
                                    If Not stats.Kills.Contains(k) Then stats.Kills.Add(k)
                                Next
                                Return True
                            End Function)
        End Function

    End Class
End Namespace
