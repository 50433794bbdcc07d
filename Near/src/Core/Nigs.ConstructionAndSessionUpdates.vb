' Holds the setup and active-system state of the class, and the public entry points that turn
' intel, ship and location updates into queued work. The public update methods only enqueue a
' NigsTask on _taskQueue. The private Async wrappers run the matching Internal workers on
' thread-pool threads through Task.Run. Those workers match incoming characters to the stored
' _characters list by Id, write location or ship data onto the stored instance, and enqueue
' UpdateCharacter tasks for the changed characters. Events from the intel manager, renderer,
' tactical map and settings can each move ActiveSystem, and _charactersView is refreshed through
' the WPF dispatcher because the workers run off the UI thread.
Imports System.Reflection
Imports System.ServiceModel
Imports System.Windows.Threading
Imports Exceptionless
Imports Near.Core.Entities
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.KillBoardEntities
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.Interfaces
Imports Near.Models.Interfaces
Imports Near.Models.TacticalMap
Imports Services.Characters
Imports Services.Contact
Imports Services.zKillBoard.DataEntities
Imports Talmedor.Collections
Imports Talmedor.MemoryManagement

Namespace Core
    Partial Public Class Nigs
        Inherits Talmedor.Util.NotifyPropertyChangedExtObject

#Region "Fields"

        ''' <summary>
        ''' A DispatcherTimer raises Tick on the dispatcher of the thread that created it. The
        ''' five-argument TimeSpan is days, hours, minutes, seconds, milliseconds, so this interval
        ''' is 500 ms.
        ''' </summary>
        Private WithEvents _queueProcessTimer As DispatcherTimer = New DispatcherTimer() With {.Interval = New TimeSpan(0, 0, 0, 0, 500)}
        ''' <summary>
        ''' The three-argument TimeSpan is hours, minutes, seconds, so this timer fires every 2
        ''' seconds.
        ''' </summary>
        Private WithEvents _retryCharacterLoadTimer As DispatcherTimer = New DispatcherTimer() With {.Interval = New TimeSpan(0, 0, 2)}
        ''' <summary>
        ''' By the same overload this interval is 1 hour 0 minutes 5 seconds, not one day.
        ''' </summary>
        Private WithEvents _statCleanUpTimer As DispatcherTimer = New DispatcherTimer() With {.Interval = New TimeSpan(1, 0, 5)}
        ''' <summary>
        ''' This interval is 1 hour and 2 seconds, the same as the jump-statistics timer below.
        ''' </summary>
        Private WithEvents _statRetrieveKillsTimer As DispatcherTimer = New DispatcherTimer() With {.Interval = New TimeSpan(1, 0, 2)}
        Private WithEvents _statRetrieveJumpsTimer As DispatcherTimer = New DispatcherTimer() With {.Interval = New TimeSpan(1, 0, 2)}

        Private ReadOnly _myAssembly As Assembly = Assembly.GetExecutingAssembly

        ''' <summary>
        ''' Because these are WithEvents fields, handlers in the class attach to whichever instance
        ''' is currently assigned.
        ''' </summary>
        Private WithEvents _activeSystem As SystemIntel
        Private WithEvents _activeCharacter As NigsCharacter

#End Region

#Region "Properties"

        Public Property ActiveSystem As SystemIntel
            Get
                Return _activeSystem
            End Get
            Set(value As SystemIntel)
                ' The comparison is by reference. Assigning the same SystemIntel instance raises
                ' nothing and does not auto-load again, while a different instance for the same
                ' system does both.
                If _activeSystem IsNot value Then
                    _activeSystem = value
                    MyBase.OnPropertyChanged("ActiveSystem")
                    ' Auto-load runs after the change notification, so listeners already see the
                    ' new system when it starts.
                    If _userSettings.NisAutoLoadCharacter Then
                        AutoLoadCharacter(False)
                    End If
                End If
            End Set
        End Property

        Public Property ActiveCharacter As NigsCharacter
            Get
                Return _activeCharacter
            End Get
            Set(value As NigsCharacter)
                ' As with ActiveSystem, only a different instance raises the notification.
                If _activeCharacter IsNot value Then
                    _activeCharacter = value
                    MyBase.OnPropertyChanged("ActiveCharacter")
                End If
            End Set
        End Property

#End Region

#Region "Constructor and destructor"

        ''' <summary>
        ''' Assigning the WithEvents fields _intelMngr, _renderer, _tacticalMap and _userSettings
        ''' here attaches their Handles-clause handlers. No events from them are handled before this
        ''' runs. logger may stay Nothing.
        ''' </summary>
        Public Sub New(core As Essence.Core.DataCore, settings As UserSettings, iMngr As IntelManager, renderer As RadarRenderer, tacticalMapMngr As TacticalMap, dbFile As CacheFileInformation, dbLogFile As CacheFileInformation, nameResolver As INameResolver, killmailResolver As IKillboardResolver, Optional logger As Talmedor.Deployment.Logger = Nothing)
            _userSettings = settings
            _myCore = core
            _intelMngr = iMngr
            _renderer = renderer
            _tacticalMap = tacticalMapMngr
            _nameResolver = nameResolver
            _killmailResolver = killmailResolver
            _logger = logger
            _dbFile = dbFile
            _dbLogFile = dbLogFile
        End Sub
        Public Sub OnClosing()

        End Sub

#End Region

#Region "Event handlers"

        Private Sub _intelMngr_OriginSystemChanged(sender As Object, e As Talmedor.Util.EventArguments.PropertyChangedExtEventArgs(Of Essence.Tables.Map.SolarSystem)) Handles _intelMngr.OriginSystemChanged
            ' Without follow-origin, the origin only fills an empty active system. Later origin
            ' changes leave a system the user picked in place.
            If _activeSystem Is Nothing OrElse _userSettings.NigsFollowOrigin Then
                ActiveSystem = _intelMngr.GetSystemIntel(e.NewValue.Name, True)
            End If

            ' BeginInvoke queues the refresh on the UI dispatcher and returns at once. The null
            ' check on _charactersView runs when the delegate executes, not now.
            System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                           If _charactersView IsNot Nothing Then
                                                                               _charactersView.Refresh()
                                                                           End If
                                                                       End Sub)
        End Sub

        ''' <summary>
        ''' One handler serves both the renderer and the tactical map, and it switches the active
        ''' system whatever the follow-origin setting is.
        ''' </summary>
        Private Sub _renderer_ShowExtendedInformation(sender As Object, e As Near.EventArguments.ShowExtendedInfoEventArgs) Handles _renderer.ShowExtendedInformation, _tacticalMap.ShowExtendedInformation
            ActiveSystem = _intelMngr.GetSystemIntel(e.SystemName, True)
        End Sub

        Private Sub _userSettings_NigsFollowOriginChanged(sender As Object, e As Talmedor.Util.EventArguments.PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.NigsFollowOriginChanged
            ' This only acts when the setting is switched on. Turning it off keeps the current
            ' system, and a current system whose name equals the active one causes no switch.
            If e.NewValue AndAlso _intelMngr.CurrentSystem IsNot Nothing AndAlso (_activeSystem Is Nothing OrElse _intelMngr.CurrentSystem.Name <> _activeSystem.SystemName) Then
                ActiveSystem = _intelMngr.GetSystemIntel(_intelMngr.CurrentSystem.Name, True)
            End If
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' e.Parameter is indexed like an array. Element 0 selects the action, and element 1
        ''' carries its argument: a label type, or a character id for the other two actions.
        ''' </summary>
        Public Sub OnCustomContentCommandOccurred(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
            If e.Parameter IsNot Nothing Then
                Select Case CStr(e.Parameter(0))
                    Case "Label"
                        Dim sType As String = CStr(e.Parameter(1))
                        Select Case sType
                            Case "Intel:"
                                _userSettings.NisShowHistory = True
                            Case "Names:"
                        End Select
                    Case "CharacterId"
                        ' CLng converts the id argument, and the first stored character with that
                        ' Id is used.
                        Dim targetCharacter As NigsCharacter = (From ch In _characters Where ch.Id = CLng(e.Parameter(1))).FirstOrDefault
                        If targetCharacter IsNot Nothing Then
                            ' This is a duplicate guard. It matches the queued task by reference
                            ' on Target and accepts either retrieval kind, so repeated clicks on
                            ' one character queue only one retrieval.
                            Dim retrieveTask As NigsTask = (From t In _taskQueue Where t.Target Is targetCharacter AndAlso (t.Task = NigsTasks.RetrieveGeneralInfo OrElse t.Task = NigsTasks.RetrieveGeneralInfoSwitchCharacter)).FirstOrDefault
                            If retrieveTask Is Nothing Then
                                _taskQueue.Enqueue(New NigsTask(targetCharacter, NigsTasks.RetrieveGeneralInfo, True))
                                Log($"Enqueued retrieval task for {targetCharacter.Name}.")
                                ' Only the IsCancelled flag is set here, so the running retrieval
                                ' is asked to stop and the newly queued one can follow. The
                                ' running task is not interrupted directly.
                                If _currentRetrievalTask IsNot Nothing Then
                                    _currentRetrievalTask.IsCancelled = True
                                    Log($"Signaled cancel retrieval task for {DirectCast(_currentRetrievalTask.Target, NigsCharacter).Name}.")
                                End If
                            Else
                                Log($"Didn't queue retrieval task for {targetCharacter.Name}.")
                            End If
                        End If
                    Case "Goto zKillBoard"
                        Dim targetCharacter As NigsCharacter = (From ch In _characters Where ch.Id = CLng(e.Parameter(1))).FirstOrDefault
                        If targetCharacter IsNot Nothing AndAlso String.IsNullOrWhiteSpace(targetCharacter.KillBoardLink) = False Then
                            Try
                                ' Any failure to start the link is caught and logged rather than
                                ' thrown out of the command handler.
                                Process.Start(New ProcessStartInfo(targetCharacter.KillBoardLink))
                            Catch ex As Exception
                                Log($"Didn't goto zKillboard: {ex.Message}.")
                            End Try
                        ElseIf targetCharacter Is Nothing Then
                            Log($"Didn't goto zKillboard: couldn't find character: {e.Parameter(1)}.")
                        ElseIf String.IsNullOrWhiteSpace(targetCharacter.KillBoardLink) Then
                            Log($"Didn't goto zKillboard: improper killboard link: {targetCharacter.Id}.")
                        End If
                End Select
            End If
        End Sub

        ''' <summary>
        ''' This uses the same enqueue-or-skip and cancel logic as the CharacterId command, for
        ''' callers that already hold the id.
        ''' </summary>
        Public Sub ShowCharacterInfo(ByVal characterId As Long)
            Dim targetCharacter As NigsCharacter = (From ch In _characters Where ch.Id = characterId).FirstOrDefault
            If targetCharacter IsNot Nothing Then
                Dim retrieveTask As NigsTask = (From t In _taskQueue Where (t.Target Is targetCharacter) AndAlso (t.Task = NigsTasks.RetrieveGeneralInfo OrElse t.Task = NigsTasks.RetrieveGeneralInfoSwitchCharacter)).FirstOrDefault
                If retrieveTask Is Nothing Then
                    _taskQueue.Enqueue(New NigsTask(targetCharacter, NigsTasks.RetrieveGeneralInfo, True))
                    Log($"Enqueued retrieval task for {targetCharacter.Name}.")
                    If _currentRetrievalTask IsNot Nothing Then
                        _currentRetrievalTask.IsCancelled = True
                        Log($"Signaled cancel retrieval task for {DirectCast(_currentRetrievalTask.Target, NigsCharacter).Name}.")
                    End If
                Else
                    Log($"Didn't queue retrieval task for {targetCharacter.Name}.")
                End If
            End If
        End Sub
        Public Sub GoTozKillBoard(ByVal characterName As String)
            ' The first stored character whose Name equals characterName is used, so two
            ' characters with the same name resolve to the earlier one.
            Dim targetCharacter As NigsCharacter = (From ch In _characters Where ch.Name = characterName).FirstOrDefault
            If targetCharacter IsNot Nothing AndAlso String.IsNullOrWhiteSpace(targetCharacter.KillBoardLink) = False Then
                Try
                    Process.Start(New ProcessStartInfo(targetCharacter.KillBoardLink))
                Catch ex As Exception
                    Log($"Didn't goto zKillboard: {ex.Message}.")
                End Try
            ElseIf targetCharacter Is Nothing Then
                Log($"Didn't goto zKillboard: couldn't find character: {characterName}.")
            ElseIf String.IsNullOrWhiteSpace(targetCharacter.KillBoardLink) Then
                Log($"Didn't goto zKillboard: improper killboard link: {targetCharacter.Id}.")
            End If
        End Sub

        ''' <summary>
        ''' Intel with no enemies is dropped here. countUpdate travels as the third NigsTask
        ''' argument.
        ''' </summary>
        Public Sub ValidateNames(intelligence As Intel, Optional countUpdate As Boolean = False)
            If intelligence.Enemies.Count > 0 Then
                _taskQueue.Enqueue(New NigsTask(intelligence, NigsTasks.ValidateName, countUpdate))
                Return
            End If
        End Sub

        ''' <summary>
        ''' The returned Task completes when the Internal worker returns and carries any exception
        ''' it throws.
        ''' </summary>
        Private Function ValidateNamesAsync(intelligence As Intel, Optional enqueueStatUpdate As Boolean = False, Optional countUpdate As Boolean = False) As Task
            Return Task.Run(Sub()
                                ValidateNamesInternal(intelligence, enqueueStatUpdate:=enqueueStatUpdate, countUpdate:=countUpdate)
                            End Sub)
        End Function

        ''' <summary>
        ''' names.Count is the LINQ Count over the array, so an empty array queues nothing. This
        ''' task's third argument is Nothing.
        ''' </summary>
        Public Sub ValidateNamesClipboard(names As String())
            If names.Count > 0 Then
                _taskQueue.Enqueue(New NigsTask(names, NigsTasks.ValidateNameClipboard, Nothing))
                Return
            End If
        End Sub
        Private Function ValidateNamesClipboardAsync(names As String()) As Task
            Return Task.Run(Sub()
                                ValidateNamesClipboardInternal(names)
                            End Sub)
        End Function

        Private Function RetrieveGeneralInfoAsync(c As NigsCharacter, Optional switchCharacter As Boolean = True) As Task
            Return Task.Run(Sub()
                                RetrieveGeneralInfoInternal(c, switchCharacter:=switchCharacter)
                            End Sub)
        End Function

        ''' <summary>
        ''' This function checks whether a KillMail must be filtered out or not. If a filter has been set on a ship type or a marketgroup
        ''' this must filter true.
        ''' </summary>
        ''' <param name="zkb">The killmail object that must be tested.</param>
        ''' <returns>True if the KillMail can be excluded from the intel.</returns>
        ''' <remarks></remarks>
        Private Function NeedsKillMailToBeFiltered(zkb As ZkbKill) As Boolean
            ' A Nothing filter collection is replaced on the settings object with an empty one, so
            ' later calls loop over an empty list. This call returns False because no filter can
            ' match.
            If _userSettings.ZkbFilterEntities Is Nothing Then
                _userSettings.ZkbFilterEntities = New SortedObservableCollection(Of ZkbFilterEntity)(Nothing)
                Return False
            End If
            ' The first matching entity decides. For example, with a Group entity of TypeId 10
            ' followed by a MarketGroup entity, a victim ship type of 10 returns True without
            ' asking the browser.
            For Each entity As ZkbFilterEntity In _userSettings.ZkbFilterEntities
                Select Case entity.EntityType
                    ' ShipType and Group entries are tested the same way: the victim's ship type
                    ' id is compared with the entity's TypeId.
                    Case ZkbFilterEntityTypes.ShipType, ZkbFilterEntityTypes.Group
                        If zkb.Victim.ShipTypeId = entity.TypeId Then
                            Return True
                        End If
                    Case ZkbFilterEntityTypes.MarketGroup
                        ' Market-group membership is decided by the data core's browser, and
                        ' MarketGroupId is converted with CInt first.
                        If _myCore.Browser.ProductTypeBelongsToMarketGroup(zkb.Victim.ShipTypeId, CInt(entity.MarketGroupId), Essence.Core.Enums.MarketGroupItemsFilter.Items) Then
                            Return True
                        End If
                    ' An unrecognised entity type is skipped; entries after it are still checked.
                    Case Else
                        'Some other yet un-implemented filter entity.
                        Continue For
                End Select
            Next
            ' This is reached when no entity matched, including when the collection is empty.
            Return False
        End Function

        ''' <summary>
        ''' As with ValidateNames, intel without enemies never reaches the queue.
        ''' </summary>
        Public Sub UpdateLastKnownLocation(intelligence As Intel)
            If intelligence.Enemies.Count > 0 Then
                _taskQueue.Enqueue(New NigsTask(intelligence, NigsTasks.UpdateLastKnownLocation, Nothing))
                Return
            End If
        End Sub

        Private Function UpdateLastKnownLocationAsync(intelligence As Intel) As Task
            Return Task.Run(Sub()
                                UpdateLastKnownLocationInternal(intelligence)
                            End Sub)
        End Function

        Private Sub UpdateLastKnownLocationInternal(intelligence As Intel)
            ' Nothing is set on this early exit, so _taskInProgress stays as it was.
            If intelligence Is Nothing OrElse intelligence.Enemies Is Nothing Then
                Exit Sub
            End If
            Dim sp As Stopwatch = New Stopwatch
            sp.Start()
            ' _taskInProgress stays True for the whole pass and is reset after logging.
            _taskInProgress = True
            Dim i As Integer = 0
            For Each c As NigsCharacter In intelligence.Enemies
                ' Only valid enemies already in _characters are changed. The stored instance is
                ' written, not the incoming one, so the shown list receives the data.
                If c.Valid Then
                    Dim storedCharacter As NigsCharacter = (From ch In _characters Where ch.Id = c.Id).FirstOrDefault
                    If storedCharacter IsNot Nothing Then
                        storedCharacter.LastKnownLocation = intelligence.SystemName
                        storedCharacter.LastKnownLocationDate = intelligence.IntelTimeStamp
                        ' Each changed character gets its own UpdateCharacter task, and i counts
                        ' them for the log line.
                        _taskQueue.Enqueue(New NigsTask(storedCharacter, NigsTasks.UpdateCharacter, Nothing))
                        i += 1
                    End If
                End If
            Next
            ' The refresh is marshalled to the UI thread because this worker runs on a thread-pool
            ' thread.
            System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                           If _charactersView IsNot Nothing Then
                                                                               _charactersView.Refresh()
                                                                           End If
                                                                       End Sub)

            Log($"Updated the location for {i} enemies in {sp.ElapsedMilliseconds} ms.")
            _taskInProgress = False
        End Sub

        Public Sub UpdateLastKnownShip(charactersAndShipInfo As ReceivedShipUpdateEventArgs)
            If charactersAndShipInfo.Enemies.Count > 0 Then
                _taskQueue.Enqueue(New NigsTask(charactersAndShipInfo, NigsTasks.UpdateLastKnownShip, Nothing))
                Return
            End If
        End Sub

        Private Function UpdateLastKnownShipAsync(charactersAndShipInfo As ReceivedShipUpdateEventArgs) As Task
            Return Task.Run(Sub()
                                UpdateLastKnownShipInternal(charactersAndShipInfo)
                            End Sub)
        End Function

        Private Sub UpdateLastKnownShipInternal(charactersAndShipInfo As ReceivedShipUpdateEventArgs)
            If charactersAndShipInfo Is Nothing Then
                Exit Sub
            End If
            Dim sp As Stopwatch = New Stopwatch
            sp.Start()
            _taskInProgress = True
            Dim i As Integer = 0
            ' toUpdate takes valid enemies as passed. An invalid enemy is replaced by the stored
            ' character with the same Id, or dropped if there is none. As a result, i always
            ' equals toUpdate.Count.
            Dim toUpdate As New List(Of NigsCharacter)
            For Each c As NigsCharacter In charactersAndShipInfo.Enemies
                If c.Valid Then
                    toUpdate.Add(c)
                    i += 1
                Else
                    Dim u As NigsCharacter = (From ch In _characters Where ch.Id = c.Id).FirstOrDefault
                    If u IsNot Nothing Then
                        toUpdate.Add(u)
                        i += 1
                    End If
                End If
            Next
            ' An exact ship and type id are recorded only when one character meets one ship. Two
            ' pilots with one ship, or one pilot with two ships, fall through to the combined-name
            ' branch.
            If i = 1 AndAlso charactersAndShipInfo.Ships.Count = 1 Then
                For Each c As NigsCharacter In toUpdate
                    If c.Valid Then
                        Dim storedCharacter As NigsCharacter = (From ch In _characters Where ch.Id = c.Id).FirstOrDefault
                        If storedCharacter IsNot Nothing Then
                            storedCharacter.LastKnownShip = charactersAndShipInfo.Ships(0).Name
                            storedCharacter.LastKnownShipId = charactersAndShipInfo.Ships(0).TypeId
                            storedCharacter.LastKnownShipDate = charactersAndShipInfo.IntelTimeStamp
                            _taskQueue.Enqueue(New NigsTask(storedCharacter, NigsTasks.UpdateCharacter, Nothing))
                        End If
                    End If
                Next
            Else
                ' The names are joined with ", ", so ships A, B and C give "A, B, C". Two pilots
                ' and a single ship give just that ship's name.
                Dim shipName As String = String.Empty
                For s As Integer = 0 To charactersAndShipInfo.Ships.Count - 1
                    If s <> charactersAndShipInfo.Ships.Count - 1 Then
                        shipName &= charactersAndShipInfo.Ships(s).Name & ", "
                    Else
                        shipName &= charactersAndShipInfo.Ships(s).Name
                    End If
                Next
                ' An empty ship list leaves an empty name, so nothing is written. The flag is
                ' reset before this early exit.
                If String.IsNullOrEmpty(shipName) Then
                    Log($"No ship update possible for {i} enemies after {sp.ElapsedMilliseconds} ms.")
                    _taskInProgress = False
                    Exit Sub
                End If
                For Each c As NigsCharacter In toUpdate
                    ' Only entries whose Valid is True are written. A stored character substituted
                    ' for an invalid enemy is written when its own Valid is True.
                    If c.Valid Then
                        Dim storedCharacter As NigsCharacter = (From ch In _characters Where ch.Id = c.Id).FirstOrDefault
                        If storedCharacter IsNot Nothing Then
                            storedCharacter.LastKnownShip = shipName
                            ' The type id is cleared because a combined name does not identify one
                            ' ship type.
                            storedCharacter.LastKnownShipId = Nothing
                            storedCharacter.LastKnownShipDate = charactersAndShipInfo.IntelTimeStamp
                            _taskQueue.Enqueue(New NigsTask(storedCharacter, NigsTasks.UpdateCharacter, Nothing))
                        End If
                    End If
                Next
            End If
            Log($"Updated the ship for {i} enemies in {sp.ElapsedMilliseconds} ms.")
            _taskInProgress = False

        End Sub

        Public Sub UpdateShipsInCurrentSession(charactersAndShipInfo As ReceivedShipUpdateEventArgs)
            ' This entry point checks for a Nothing payload before reading Enemies.
            If charactersAndShipInfo IsNot Nothing AndAlso charactersAndShipInfo.Enemies.Count > 0 Then
                _taskQueue.Enqueue(New NigsTask(charactersAndShipInfo, NigsTasks.UpdateShipsInCurrentSession, Nothing))
            End If
        End Sub

        Private Function UpdateShipsInCurrentSessionAsync(charactersAndShipInfo As ReceivedShipUpdateEventArgs) As Task
            Return Task.Run(Sub()
                                UpdateShipsInCurrentSessionInternal(charactersAndShipInfo)
                            End Sub)
        End Function

        ''' <summary>
        ''' Updates the session ships for known enemy characters.
        ''' No number check is executed on this call.
        ''' </summary>
        ''' <param name="charactersAndShipInfo">A ReceivedShipUpdateEventArgs object that holds the complete intel for the ship update.
        ''' </param>
        ''' <remarks></remarks>
        Private Sub UpdateShipsInCurrentSessionInternal(charactersAndShipInfo As ReceivedShipUpdateEventArgs)
            If charactersAndShipInfo Is Nothing Then
                Exit Sub
            End If
            Dim sp As Stopwatch = New Stopwatch
            sp.Start()
            _taskInProgress = True
            Dim toUpdate As New List(Of NigsCharacter)
            ' Enemies is copied into a local list first, so the later passes work on a snapshot
            ' taken at this point.
            Dim charList As New List(Of NigsCharacter)
            For Each c As NigsCharacter In charactersAndShipInfo.Enemies
                charList.Add(c)
            Next
            For Each c As NigsCharacter In charList
                If c.Valid Then
                    toUpdate.Add(c)
                Else
                    Dim u As NigsCharacter = (From ch In _characters Where ch.Id = c.Id).FirstOrDefault
                    If u IsNot Nothing Then
                        toUpdate.Add(u)
                    End If
                End If
            Next
            ' Each resolved character receives the whole ship list together with toUpdate.Count,
            ' duplicates included. For example, three resolved enemies each get the ships and the
            ' count 3. A repeated Id updates the same stored character more than once.
            For Each c As NigsCharacter In toUpdate
                Dim storedCharacter As NigsCharacter = (From ch In _characters Where ch.Id = c.Id).FirstOrDefault
                If storedCharacter IsNot Nothing Then
                    storedCharacter.UpdateSessionShips(charactersAndShipInfo.Ships, toUpdate.Count)
                End If
            Next

            Log($"Updated the session ships for {toUpdate.Count} enemies in {sp.ElapsedMilliseconds} ms.")
            _taskInProgress = False
        End Sub

        ''' <summary>
        ''' Only a Nothing payload is rejected here, and there is no count check as in the other
        ''' entry points.
        ''' </summary>
        Public Sub UpdateLocationsInCurrentSession(locationInfo As NisLocationsUpdate)
            If locationInfo IsNot Nothing Then
                _taskQueue.Enqueue(New NigsTask(locationInfo, NigsTasks.UpdateLocationsInCurrentSession, Nothing))
            End If
        End Sub

        ''' <summary>
        ''' This wrapper runs UpdateLocationsInCurrentSessionInternal on a thread-pool thread and
        ''' returns its Task.
        ''' </summary>
        Private Function UpdateLocationsInCurrentSessionAsync(locationInfo As NisLocationsUpdate) As Task
            Return Task.Run(Sub()
                                UpdateLocationsInCurrentSessionInternal(locationInfo)
                            End Sub)
        End Function

#End Region
    End Class
End Namespace
