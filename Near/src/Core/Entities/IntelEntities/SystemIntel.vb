' Tracks the intel reports for one solar system and turns them into a combination of state flags,
' hostile counts and display text for data binding. New reports enter through AddAndEnableIntel,
' either directly or through AddIntelOnSupplier and AddIntelStatusRequestAnswer. UpdateIntelLists
' decides which active reports move to History. UpdateExtendedInfo then recomputes counts and
' texts, UpdateState switches flags and raises StateChanged, and StartExpiration arms the new
' report's expiry. A one-second check timer retires expired reports through UpdateStateRemoval,
' and a recent-activity timer ends the RecentActivity flag that follows hostile reports. The
' timers are DispatcherTimers, so their handlers run on the dispatcher of the thread that created
' the object, while SwitchNames posts its work to the application dispatcher.
Imports System.Collections.Specialized
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Talmedor.Util
Imports Talmedor.Collections
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.IntelEntities

Namespace Core.Entities.IntelEntities
    ''' <summary>
    ''' Inherits NotifyPropertyChangedExtObject, which supplies the OnPropertyChanged and
    ''' SetProperty calls the properties below use to notify bindings.
    ''' </summary>
    Public Class SystemIntel
        Inherits NotifyPropertyChangedExtObject

#Region " Timers + stopwatches "

        ''' <summary>
        ''' States
        ''' </summary>
        Private _currentState As SystemStates = SystemStates.Default
        ''' <summary>
        ''' _previousState is overwritten at the start of each state transition, so the StateChanged
        ''' arguments can carry both the before and the after flag sets.
        ''' </summary>
        Private _previousState As SystemStates = SystemStates.Default
        ''' <summary>
        ''' A combination of SystemStates flags that only UpdateState, UpdateStateRemoval and the
        ''' recent-activity tick change. No property notification is raised for it, so listeners
        ''' follow StateChanged instead.
        ''' </summary>
        Public ReadOnly Property CurrentState As SystemStates
            Get
                Return _currentState
            End Get
        End Property
        ''' <summary>
        ''' Timers
        ''' </summary>
        Private WithEvents _intelCheckTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 1)}
        ''' <summary>
        ''' _lastReceivedTimer redraws LastReceivedIntel once a second. UpdateExtendedInfo starts or
        ''' stops it depending on whether a report timestamp has been recorded.
        ''' </summary>
        Private WithEvents _lastReceivedTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 1)}
        ''' <summary>
        ''' No interval is set here. StartRecentActivity sets it from the RecentActivity expiration
        ''' time before each start, so the first tick marks the end of that period.
        ''' </summary>
        Private WithEvents _recentActivityTimer As New DispatcherTimer
        ''' <summary>
        ''' Measures the time spent in RecentActivity for GetStateElapsedTime. StartRecentActivity
        ''' restarts it and StopRecentActivity resets it to zero.
        ''' </summary>
        Private WithEvents _recentActivityStopWatch As New Stopwatch
        ''' <summary>
        ''' Timestamp of the last received intel
        ''' </summary>
        Private _lastReceivedIntelTimeStamp As DateTime
        ''' <summary>
        ''' AddAndEnableIntel sets this from each incoming report, even one that UpdateIntelLists
        ''' rejects. GetLastReceivedIntel and the "ago" text both key off this value.
        ''' </summary>
        Public ReadOnly Property LastReceivedIntelTimeStamp As DateTime
            Get
                Return _lastReceivedIntelTimeStamp
            End Get
        End Property
        ''' <summary>
        ''' Ensures that, while visualization is on, only intel reports with icons
        ''' are rendered and vice versa. Mainly used for toggling, as it does not
        ''' handle the 'selected' flag of the intel data
        ''' </summary>
        Private _renderMode As RadarRenderModes
        ''' <summary>
        ''' The render mode is read only when an expiry or a recent-activity period is armed.
        ''' Changing it therefore affects only reports and periods that are armed or re-armed
        ''' afterwards.
        ''' </summary>
        Public Property RenderMode As RadarRenderModes
            Get
                Return _renderMode
            End Get
            Set(value As RadarRenderModes)
                If _renderMode <> value Then
                    _renderMode = value
                    OnPropertyChanged("RenderMode")
                End If
            End Set
        End Property

#End Region

#Region " Ship static MetaData "

        ''' <summary>
        ''' Ship Manager responsible for retrieving meta data on ships/roles etc
        ''' </summary>
        Private ReadOnly _stpm As ShipTypeProfileManager

#End Region '"Ship static MetaData"

#Region " General system attributes "

        ''' <summary>
        ''' Path visualization triggers
        ''' </summary>
        Private WithEvents _pathVisualizationTimer As DispatcherTimer
        ''' <summary>
        ''' Carries the flags switched on and off plus the before and after states. UpdateState,
        ''' UpdateStateRemoval and the recent-activity tick raise it.
        ''' </summary>
        Public Event StateChanged(sender As Object, e As SystemStateChangedEventArgs)
        ''' <summary>
        ''' Raised only by AddIntelOnSupplier, for accepted reports classified as HostileShipUpdate.
        ''' </summary>
        Public Event ReceivedShipUpdate(sender As Object, e As ReceivedShipUpdateEventArgs)
        ''' <summary>
        ''' System needed to perform tasks
        ''' </summary>
        Private _system As IntelSolarSystem
        Public Property System As IntelSolarSystem
            Get
                Return _system
            End Get
            Set(value As IntelSolarSystem)
                If _system IsNot value Then
                    _system = value
                    OnPropertyChanged("System")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Returns an empty string rather than failing when no system is set, so the tooltip text
        ''' built from it stays usable.
        ''' </summary>
        Public ReadOnly Property SystemName As String
            Get
                If System Is Nothing Then
                    Return String.Empty
                End If
                Return System.Name
            End Get
        End Property

#End Region

#Region " Intel attributes "

        ''' <summary>
        ''' _receivedIntel holds the active reports that drive the state and the counts. Reports
        ''' leave it for _history when superseded, cleared, expired or removed by SetNotHostile. A
        ''' HostileSystemCountUpdate rejected as a less precise duplicate goes straight into
        ''' _history.
        ''' </summary>
        Private ReadOnly _receivedIntel As New SortedObservableCollection(Of Intel)
        Private ReadOnly _history As New SortedObservableCollection(Of Intel)
        ''' <summary>
        ''' Returns the live collection itself, so a caller that changes it directly bypasses the
        ''' state and count updates this class performs.
        ''' </summary>
        Public ReadOnly Property ReceivedIntel As SortedObservableCollection(Of Intel)
            Get
                Return _receivedIntel
            End Get
        End Property
        Public ReadOnly Property History As SortedObservableCollection(Of Intel)
            Get
                Return _history
            End Get
        End Property
        Public ReadOnly Property HasActiveIntel As Boolean
            Get
                Return _receivedIntel.Count <> 0
            End Get
        End Property

#Region " Path visualization"

        Private _needsPathVisualizing As Boolean
        Private _VisualizationStart As DateTime
        Private _LastAudioNotification As DateTime
        Public Property NeedsPathVisualizing As Boolean
            Set(value As Boolean)
                SetProperty(_needsPathVisualizing, value, "NeedsPathVisualizing")
            End Set
            Get
                Return _needsPathVisualizing
            End Get
        End Property
        ''' <summary>
        ''' StartPathVisualization sets this to the current time and StopPathVisualization resets
        ''' it.
        ''' </summary>
        Public Property VisualizationStart As DateTime
            Get
                Return _VisualizationStart
            End Get
            Set(value As DateTime)
                _VisualizationStart = value
            End Set
        End Property
        ''' <summary>
        ''' Seconds since VisualizationStart. After StopPathVisualization resets the start to
        ''' Nothing, which is DateTime.MinValue, this becomes a very large number, so it is
        ''' meaningful only while NeedsPathVisualizing is True.
        ''' </summary>
        Public ReadOnly Property ElapsedPathVisualizationTime As Double
            Get
                Return (DateTime.Now - VisualizationStart).TotalSeconds
            End Get
        End Property
        ''' <summary>
        ''' Tests only the Hostile bit of the current flag combination; other flags set alongside it
        ''' do not matter.
        ''' </summary>
        Public ReadOnly Property IsHostile As Boolean
            Get
                Return Me._currentState.HasFlag(SystemStates.Hostile)
            End Get
        End Property
        Public Property LastAudioNotification As DateTime
            Get
                Return _LastAudioNotification
            End Get
            Set(value As DateTime)
                _LastAudioNotification = value
            End Set
        End Property

#End Region '"Path visualizaiton"

#Region " Extended metadata attributes "

        ''' <summary>
        ''' Intel Metadata concatenation
        ''' </summary>
        Private _channelMessages As String
        ''' <summary>
        ''' UpdateExtendedInfo writes this and the other text and count properties below. Their
        ''' setters notify only when the value actually changes.
        ''' </summary>
        Public Property ChannelMessages As String
            Get
                Return _channelMessages
            End Get
            Set(value As String)
                If _channelMessages <> value Then
                    _channelMessages = value
                    OnPropertyChanged("ChannelMessages")
                End If
            End Set
        End Property
        Private _channelMessagesExt As String
        Public Property ChannelMessagesExt As String
            Get
                Return _channelMessagesExt
            End Get
            Set(value As String)
                If _channelMessagesExt <> value Then
                    _channelMessagesExt = value
                    OnPropertyChanged("ChannelMessagesExt")
                End If
            End Set
        End Property
        Private _status As String
        Public Property Status As String
            Get
                Return _status
            End Get
            Set(value As String)
                If _status <> value Then
                    _status = value
                    OnPropertyChanged("Status")
                End If
            End Set
        End Property
        ' Note: ExtendedInfo metadata needs to be defined here and computed in the UpdateExtended method
        Private _hostileCount As Integer = 0
        Private _unvalidatedHostileCount As Integer = 0
        ''' <summary>
        ''' The deduplicated total of hostiles from counted reports. Its backing field also serves
        ''' as the threshold in IsCountedIntel during the next recount.
        ''' </summary>
        Public Property HostileCount As Integer
            Get
                Return _hostileCount
            End Get
            Set(value As Integer)
                If _hostileCount <> value Then
                    _hostileCount = value
                    OnPropertyChanged("HostileCount")
                End If
            End Set
        End Property
        ''' <summary>
        ''' The sum of UnValidatedHostileCount over counted reports, reduced by the same
        ''' duplicate-name test as HostileCount.
        ''' </summary>
        Public Property UnvalidatedHostileCount As Integer
            Get
                Return _unvalidatedHostileCount
            End Get
            Set(value As Integer)
                If _unvalidatedHostileCount <> value Then
                    _unvalidatedHostileCount = value
                    OnPropertyChanged("UnvalidatedHostileCount")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Determines the size of this fleet. The Unvalidated Reference Count
        ''' represents an estimate of all enemies in system (nigs crawler unable
        ''' to detect certain ships (quick covert ops cloak, any other cloak)
        ''' are not seen on GateCamps network, so they are 'witnessed' hence
        ''' are validated when they are finally seen..
        ''' </summary>
        Public ReadOnly Property RefCount As Integer
            Get
                ' IIf returns Object, so the larger of the two counts is converted back to Integer
                ' on return. With 4 validated and 6 unvalidated hostiles, RefCount is 6.
                Return IIf(_hostileCount > _unvalidatedHostileCount, _hostileCount, _unvalidatedHostileCount)
            End Get
        End Property
        Private _fleetClassification As FleetSizes = FleetSizes.Unknown
        ''' <summary>
        ''' Stored as the FleetSizes enum but exposed as Integer; the setter casts the incoming
        ''' number to FleetSizes. UpdateExtendedInfo and the enemy handlers feed it from
        ''' DetermineFleetSize.
        ''' </summary>
        Public Property FleetClassification As Integer
            Get
                Return _fleetClassification
            End Get
            Set(value As Integer)
                If CInt(_fleetClassification) <> value Then
                    _fleetClassification = CType(value, FleetSizes)
                    OnPropertyChanged("FleetClassification")
                End If
            End Set
        End Property
        Private _enemyShips As String
        Public Property EnemyShips As String
            Get
                Return _enemyShips
            End Get
            Set(value As String)
                If _enemyShips <> value Then
                    _enemyShips = value
                    OnPropertyChanged("EnemyShips")
                End If
            End Set
        End Property
        Private _shipClassification As String
        ''' <summary>
        ''' Filled by UpdateExtendedInfo from the lowest non -1 priority the ship profile manager
        ''' returns for any ship in the active reports. It is "Unknown" when no ship qualifies.
        ''' </summary>
        Public Property ShipClassification As String
            Get
                Return _shipClassification
            End Get
            Set(value As String)
                If _shipClassification <> value Then
                    _shipClassification = value
                    OnPropertyChanged("ShipClassification")
                End If
            End Set
        End Property
        Private _priorityClassification As PriorityClassifications
        Public Property PriorityClassification As PriorityClassifications
            Get
                Return _priorityClassification
            End Get
            Set(value As PriorityClassifications)
                If _priorityClassification <> value Then
                    _priorityClassification = value
                    OnPropertyChanged("PriorityClassification")
                End If
            End Set
        End Property
        Private _channelNames As String
        Public Property ChannelNames As String
            Get
                Return _channelNames
            End Get
            Set(value As String)
                If _channelNames <> value Then
                    _channelNames = value
                    OnPropertyChanged("ChannelNames")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Starts as "Unknown". UpdateExtendedInfo compares against that exact text to decide
        ''' whether _lastReceivedTimer runs.
        ''' </summary>
        Private _lastReceivedIntel As String = "Unknown"
        Public Property LastReceivedIntel As String
            Get
                Return _lastReceivedIntel
            End Get
            Set(value As String)
                If _lastReceivedIntel <> value Then
                    _lastReceivedIntel = value
                    OnPropertyChanged("LastReceivedIntel")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Total intel reported in this system.
        ''' </summary>
        Private _intelCount As Integer = 0
        Public Property IntelCount As Integer
            Get
                Return _intelCount
            End Get
            Set(value As Integer)
                If _intelCount <> value Then
                    _intelCount = value
                    OnPropertyChanged("IntelCount")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Total expired intel reported in this system
        ''' </summary>
        Private _expiredIntelCount As Integer = 0
        ''' <summary>
        ''' Equals _history.Count as of the last refresh.
        ''' </summary>
        Public Property ExpiredIntelCount As Integer
            Get
                Return _expiredIntelCount
            End Get
            Set(value As Integer)
                If _expiredIntelCount <> value Then
                    _expiredIntelCount = value
                    OnPropertyChanged("ExpiredIntelCount")
                End If
            End Set
        End Property
        Private _totalIntelCount As Integer = 0
        ''' <summary>
        ''' The sum of active and retired report counts as of the last refresh.
        ''' </summary>
        Public Property TotalIntelCount As Integer
            Get
                Return _totalIntelCount
            End Get
            Set(value As Integer)
                If _totalIntelCount <> value Then
                    _totalIntelCount = value
                    OnPropertyChanged("TotalIntelCount")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Distinct collection of enemies (used in system viewer)
        ''' </summary>
        Private WithEvents _enemiesCollection As _
            New SortedItemChangedObservableCollection(Of NigsCharacter)
        ''' <summary>
        ''' Assigning a new collection moves the WithEvents handlers to that instance.
        ''' UpdateExtendedInfo clears and refills whichever instance is current.
        ''' </summary>
        Public Property EnemiesCollection As SortedItemChangedObservableCollection(Of NigsCharacter)
            Get
                Return _enemiesCollection
            End Get
            Set(value As SortedItemChangedObservableCollection(Of NigsCharacter))
                If Not _enemiesCollection Is value Then
                    _enemiesCollection = value
                    OnPropertyChanged("EnemiesCollection")
                End If
            End Set
        End Property

#End Region '"Extended metadata attributes"

#Region " DockingPane metadata attributes "

        ''' <summary>
        ''' Docking pane metadata
        ''' </summary>
        Private _note As String
        ''' <summary>
        ''' Besides Note itself, a notification for the name TacticalSystem is raised on every
        ''' assignment, even when the value is unchanged, so bindings on that name refresh.
        ''' </summary>
        Public Property Note As String
            Set(value As String)
                SetProperty(_note, value, "Note")
                OnPropertyChanged("TacticalSystem")
            End Set
            Get
                Return _note
            End Get
        End Property
        Private _toolTip As String
        Public Property ToolTip As String
            Set(value As String)
                SetProperty(_toolTip, value, "ToolTip")
            End Set
            Get
                Return _toolTip
            End Get
        End Property
        Private _isHelpRequested As Boolean
        ''' <summary>
        ''' A HostileHelpRequest sets this in UpdateState. A SystemClear report or the end of
        ''' RecentActivity clears it.
        ''' </summary>
        Public Property IsHelpRequested As Boolean
            Set(value As Boolean)
                SetProperty(_isHelpRequested, value, "IsHelpRequested")
            End Set
            Get
                Return _isHelpRequested
            End Get
        End Property

#End Region

#End Region '"Intel attributes"

#Region " Initialization "

        ''' <summary>
        ''' s must not be Nothing, since its Name becomes the initial tooltip. The render mode goes
        ''' straight to the field, so no RenderMode notification is raised during construction.
        ''' </summary>
        Public Sub New(s As IntelSolarSystem, rMode As RadarRenderModes, stpm As ShipTypeProfileManager)
            Me.System = s
            _renderMode = rMode
            _stpm = stpm

            Status = ApplicationConstants.GetFriendlyStateName(SystemStates.Default)
            ToolTip = s.Name
        End Sub

#End Region

#Region " Add + Remove Intel "

        ''' <summary>
        ''' Used to add new intel info requests. Performs several validaiton
        ''' checks to ensure no duplicate reports are followed
        ''' </summary>
        Public Function AddIntelOnSupplier(intelligence As Intel, timeFrame As TimeSpan) As Boolean
            ' The new report is accepted only if an active report from the same provider has a
            ' TimeStamp within timeFrame of now; the first match wins. Returning right after
            ' AddAndEnableIntel matters, because that call changes _receivedIntel while this loop
            ' enumerates it.
            For Each intel In _receivedIntel
                If intel.TimeStamp > DateTime.Now - timeFrame Then
                    If intelligence.IntelProviderName = intel.IntelProviderName Then
                        AddAndEnableIntel(intelligence)
                        If intelligence.Classification = IntelClassifications.HostileShipUpdate Then
                            ' The event carries a snapshot list of the enemies collection after
                            ' the refresh, together with the ships and timestamp of the new
                            ' report.
                            RaiseEvent ReceivedShipUpdate(Me, New ReceivedShipUpdateEventArgs(Me.EnemiesCollection.ToList, intelligence.Ships, intelligence.IntelTimeStamp))
                        End If
                        Return True
                    End If
                End If
            Next


            ' History is searched second and is matched on IntelTimeStamp, so a provider whose
            ' earlier report has already been retired can still be matched. When neither list
            ' matches, False is returned and the report is stored nowhere.
            For Each intel In _history
                If intel.IntelTimeStamp > DateTime.Now - timeFrame Then
                    If intelligence.IntelProviderName = intel.IntelProviderName Then
                        AddAndEnableIntel(intelligence)
                        If intelligence.Classification = IntelClassifications.HostileShipUpdate Then
                            RaiseEvent ReceivedShipUpdate(Me, New ReceivedShipUpdateEventArgs(Me.EnemiesCollection.ToList, intelligence.Ships, intelligence.IntelTimeStamp))
                        End If
                        Return True
                    End If
                End If
            Next

            Return False
        End Function
        ''' <summary>
        ''' Returns True if the given status request was answered
        ''' </summary>
        Public Function AddIntelStatusRequestAnswer(intelligence As Intel, timeFrame As TimeSpan) As Boolean
            ' A status request counts as answered when a report carrying the SystemStatus flag
            ' came from the same channel within timeFrame; the answer is then stored through
            ' AddAndEnableIntel. HasFlag is used, so a combined classification that includes
            ' SystemStatus also matches.
            For Each intel In _receivedIntel
                If intel.TimeStamp > DateTime.Now - timeFrame Then
                    If intel.Classification.HasFlag(IntelClassifications.SystemStatus) Then
                        If intelligence.ChannelName = intel.ChannelName Then
                            AddAndEnableIntel(intelligence)
                            Return True
                        End If
                    End If
                End If
            Next

            ' Retired reports are matched on IntelTimeStamp here too, and the early return again
            ' keeps the loop from continuing over a collection AddAndEnableIntel may have changed.
            For Each intel In _history
                If intel.IntelTimeStamp > DateTime.Now - timeFrame Then
                    If intel.Classification.HasFlag(IntelClassifications.SystemStatus) Then
                        If intelligence.ChannelName = intel.ChannelName Then
                            AddAndEnableIntel(intelligence)
                            Return True
                        End If
                    End If
                End If
            Next

            Return False
        End Function
        ''' <summary>
        ''' Stores a report and refreshes everything derived from it. The timestamp is recorded
        ''' first so that the "ago" text built inside UpdateExtendedInfo uses it. Because it is
        ''' recorded even when UpdateIntelLists rejects the report, GetLastReceivedIntel then
        ''' returns Nothing unless another active report has the same timestamp.
        ''' </summary>
        Public Sub AddAndEnableIntel(intelligence As Intel)
            _lastReceivedIntelTimeStamp = intelligence.TimeStamp

            ' Counts and texts are recomputed from the lists before UpdateState changes the flags.
            ' The status pass at the end runs after UpdateState because it reads the new flags.
            If UpdateIntelLists(intelligence) Then
                UpdateExtendedInfo()
                UpdateState(intelligence)
                StartExpiration(intelligence)

                ' The check timer stops itself whenever the active list empties, so a count of one
                ' after the add is the point where expiry checks resume.
                If _receivedIntel.Count = 1 Then
                    _intelCheckTimer.Start()
                End If
            End If

            ' Runs for rejected reports as well, so Status and the "Unknown" ship placeholder are
            ' rebuilt from the current flags.
            UpdateExtendedInfo(True)
        End Sub
        ''' <summary>
        ''' Indicates that a given system was declared clear 1 minute ago by 
        ''' the intel source in the intel report provided and expires all
        ''' intel reports not provided in this report.
        ''' </summary>
        Public Sub SetNotHostile(intelligence As Intel)
            ' Moves every active report with one of the six hostile classifications to history.
            ' SystemStatus and SystemClear reports stay active.
            Dim itemsToRemove As New List(Of Integer)

            ' Indices are collected from the end, so removing them in that order leaves the
            ' smaller indices still valid.
            For i = _receivedIntel.Count - 1 To 0 Step -1
                If _
                    _receivedIntel(i).Classification = IntelClassifications.HostileFull _
                    OrElse _receivedIntel(i).Classification = IntelClassifications.HostileHelpRequest _
                    OrElse _receivedIntel(i).Classification = IntelClassifications.HostileCountUpdate _
                    OrElse _receivedIntel(i).Classification = IntelClassifications.HostileShipUpdate _
                    OrElse _receivedIntel(i).Classification = IntelClassifications.HostileSystemShipUpdate _
                    OrElse _receivedIntel(i).Classification = IntelClassifications.HostileSystemCountUpdate _
                    Then
                    itemsToRemove.Add(i)
                End If
            Next

            For Each item In itemsToRemove
                ' UpdateStateRemoval runs while the report is still listed, so it changes nothing
                ' as long as another hostile report remains. Only the last one removed ends
                ' Hostile. For hostile reports at indices 0, 2 and 3, removals go 3, 2, 0, and
                ' only removing index 0 switches Hostile to RecentActivity.
                UpdateStateRemoval(_receivedIntel(item))
                _history.Add(_receivedIntel(item))
                _receivedIntel.RemoveAt(item)
            Next

            ' Both passes run after all removals. The first rebuilds counts and texts from the
            ' reduced list; the second rebuilds Status from the flags UpdateStateRemoval left.
            UpdateExtendedInfo()
            UpdateExtendedInfo(True)
        End Sub

#End Region

#Region " Intel Piracy Protection "

        ''' <summary>
        ''' Returns true if the given enemy name is found in this system
        ''' </summary>
        ''' <param name="enemyName"></param>
        Public Function ContainsEnemyName(enemyName As String) As Boolean
            ' Only full reports, help requests and system count updates are searched; count
            ' updates and ship updates are skipped. Name matching is left to Intel.ContainsName,
            ' and the first hit ends the search.
            For Each intel In _receivedIntel
                If intel.Classification = IntelClassifications.HostileFull _
                    OrElse intel.Classification = IntelClassifications.HostileHelpRequest _
                    OrElse intel.Classification = IntelClassifications.HostileSystemCountUpdate Then
                    If intel.ContainsName(enemyName) Then
                        Return True
                    End If
                End If
            Next

            Return False
        End Function

#End Region

#Region " Intel Expiration "

        ''' <summary>
        ''' Arms a report's expiry with the period for its kind under the current render mode.
        ''' UpdateIntelLists calls this again on older hostile reports when related updates arrive.
        ''' Classifications outside the three groups get no StartToExpire call here.
        ''' </summary>
        Private Sub StartExpiration(intelligence As Intel)

            Select Case intelligence.Classification
                Case IntelClassifications.HostileFull, _
                    IntelClassifications.HostileShipUpdate, _
                    IntelClassifications.HostileCountUpdate, _
                    IntelClassifications.HostileSystemShipUpdate, _
                    IntelClassifications.HostileSystemCountUpdate, _
                    IntelClassifications.HostileHelpRequest
                    intelligence.StartToExpire(ApplicationConstants.GetExpirationTime(ExpirationTimes.Hostile, _renderMode))
                    Exit Select
                Case IntelClassifications.SystemStatus
                    intelligence.StartToExpire(ApplicationConstants.GetExpirationTime(ExpirationTimes.SystemStatus, _renderMode))
                    Exit Select
                Case IntelClassifications.SystemClear
                    intelligence.StartToExpire(ApplicationConstants.GetExpirationTime(ExpirationTimes.SystemClear, _renderMode))
                    Exit Select
            End Select

        End Sub

#End Region

#Region " Intel Management + Classification + XmlSerialization "

        ''' <summary>
        ''' Decides, from the new report's classification, which active reports it supersedes, moves
        ''' those to history and appends the new report. It returns False only when a
        ''' HostileSystemCountUpdate adds nothing to an active full report or help request. In that
        ''' case the new report goes to history and nothing is removed, because removals are applied
        ''' only after the Select.
        ''' </summary>
        Private Function UpdateIntelLists(intelligence As Intel) As Boolean

            Dim removableItems As New List(Of Integer)

            Select Case intelligence.Classification

                ' A full hostile report supersedes every active report of the eight listed kinds,
                ' leaving only reports of other classifications.
                Case IntelClassifications.HostileFull
                    For i = _receivedIntel.Count - 1 To 0 Step -1
                        If _
                            _receivedIntel(i).Classification = IntelClassifications.HostileFull _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.HostileHelpRequest _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.SystemClear _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.SystemStatus _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.HostileCountUpdate _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.HostileShipUpdate _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.HostileSystemShipUpdate _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.HostileSystemCountUpdate _
                            Then
                            removableItems.Add(i)
                        End If
                    Next


                    Exit Select
                ' A system count update keeps full reports and help requests and re-arms their
                ' expiry. It also keeps any HostileSystemShipUpdate. The other listed kinds,
                ' including older system count updates, are retired.
                Case IntelClassifications.HostileSystemCountUpdate
                    For i = _receivedIntel.Count - 1 To 0 Step -1
                        If _receivedIntel(i).Classification = IntelClassifications.HostileFull _
                           OrElse _receivedIntel(i).Classification = IntelClassifications.HostileHelpRequest Then
                            StartExpiration(_receivedIntel(i))

                            ' The older report's expiry is re-armed before the duplicate test, so
                            ' it is refreshed even when the new report is rejected. For an old
                            ' report of 3 named hostiles and a new one of 2 naming a subset of
                            ' them, the new report is rejected.
                            If IsLessPreciseDuplicate(_receivedIntel(i), intelligence) Then
                                _history.Add(intelligence)
                                Return False
                            End If
                        ElseIf _receivedIntel(i).Classification = IntelClassifications.SystemClear _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.SystemStatus _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.HostileCountUpdate _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.HostileShipUpdate _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.HostileSystemCountUpdate Then
                            removableItems.Add(i)
                        End If
                    Next

                    Exit Select
                ' A system ship update keeps full reports and help requests, re-arming them, and
                ' also keeps system count updates. Clear reports, status reports, count updates,
                ' ship updates and older system ship updates are retired.
                Case IntelClassifications.HostileSystemShipUpdate
                    For i = _receivedIntel.Count - 1 To 0 Step -1
                        If _receivedIntel(i).Classification = IntelClassifications.HostileFull _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.HostileHelpRequest Then
                            StartExpiration(_receivedIntel(i))
                        ElseIf _receivedIntel(i).Classification = IntelClassifications.SystemClear _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.SystemStatus _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.HostileCountUpdate _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.HostileShipUpdate _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.HostileSystemShipUpdate Then
                            removableItems.Add(i)
                        End If
                    Next

                    Exit Select
                ' Count updates and ship updates keep every hostile kind active and re-arm its
                ' expiry, so they extend the existing picture rather than replace it. Only clear
                ' and status reports are retired.
                Case IntelClassifications.HostileCountUpdate, IntelClassifications.HostileShipUpdate
                    For i = _receivedIntel.Count - 1 To 0 Step -1
                        If _receivedIntel(i).Classification = IntelClassifications.HostileFull _
                        OrElse _receivedIntel(i).Classification = IntelClassifications.HostileHelpRequest _
                        OrElse _receivedIntel(i).Classification = IntelClassifications.HostileCountUpdate _
                        OrElse _receivedIntel(i).Classification = IntelClassifications.HostileShipUpdate _
                        OrElse _receivedIntel(i).Classification = IntelClassifications.HostileSystemShipUpdate _
                        OrElse _receivedIntel(i).Classification = IntelClassifications.HostileSystemCountUpdate _
                        Then
                            StartExpiration(_receivedIntel(i))
                        ElseIf _
                            _receivedIntel(i).Classification = IntelClassifications.SystemClear _
                            OrElse _receivedIntel(i).Classification = IntelClassifications.SystemStatus Then
                            removableItems.Add(i)
                        End If
                    Next

                    Exit Select
                ' A clear report retires every active report, with indices added from the top
                ' down.
                Case IntelClassifications.SystemClear
                    For i = _receivedIntel.Count - 1 To 0 Step -1
                        removableItems.Add(i)
                    Next

                    Exit Select
                ' Only the highest-indexed status report is retired, because the loop stops at the
                ' first match from the end. Any other status reports stay active.
                Case IntelClassifications.SystemStatus
                    For i = _receivedIntel.Count - 1 To 0 Step -1
                        If _receivedIntel(i).Classification = IntelClassifications.SystemStatus Then
                            removableItems.Add(i)
                            Exit For
                        End If
                    Next

                    Exit Select
            End Select

            ' Indices were collected from the end, so removing them in this order keeps the
            ' remaining indices valid. A classification with no case above removes nothing and is
            ' simply appended.
            For Each index In removableItems
                _history.Add(_receivedIntel(index))
                _receivedIntel.RemoveAt(index)
            Next

            _receivedIntel.Add(intelligence)

            Return True
        End Function
        ''' <summary>
        ''' True when the new report claims no more hostiles than the old one and names nobody the
        ''' old one lacks. Old 3 with A, B, C against new 2 with A, B gives True. New 2 with A, D
        ''' gives False because D is new, and new 4 gives False at the count check.
        ''' </summary>
        Private Function IsLessPreciseDuplicate(oldIntel As Intel, newIntel As Intel) As Boolean
            If oldIntel.HostileCount < newIntel.HostileCount Then
                Return False
            End If

            ' If the older intel has more hostiles listed than there are less precise
            ' or equal new reports, it is retained instead of the new one.
            Dim foundNewEnemy As Boolean
            For Each enemy In newIntel.Enemies
                If Not oldIntel.ContainsName(enemy.Name) Then
                    foundNewEnemy = True
                End If
            Next
            If foundNewEnemy Then
                Return False
            End If

            Return True
        End Function
        ''' <summary>
        ''' AndAlso binds tighter than OrElse, so any report counts unless it is a ship update or a
        ''' system ship update. Such an update still counts when it claims more hostiles than the
        ''' current total. With _hostileCount at 3, a ship update of 2 is skipped and one of 5
        ''' counts.
        ''' </summary>
        Private Function IsCountedIntel(intel As Intel) As Boolean
            Return intel.Classification <> IntelClassifications.HostileShipUpdate _
               AndAlso intel.Classification <> IntelClassifications.HostileSystemShipUpdate _
               OrElse intel.HostileCount > _hostileCount
        End Function
        ''' <summary>
        ''' Returns the last received intel on this system
        ''' </summary>
        Public Function GetLastReceivedIntel() As Intel
            ' Finds the active report whose TimeStamp equals the last recorded one; with several
            ' equal timestamps, the first in list order wins. Returns Nothing when the list is
            ' empty or that report has been retired.
            If ReceivedIntel.Count = 0 Then
                Return Nothing
            End If

            For Each intel In ReceivedIntel
                If intel.TimeStamp = _lastReceivedIntelTimeStamp Then
                    Return intel
                End If
            Next

            Return Nothing
        End Function
        ''' <summary>
        ''' The flag selects one of two passes. True rebuilds Status from the current flags. False
        ''' recomputes counts, fleet size, ship names and classifications, the enemies collection
        ''' and the channel texts from the active list. Callers run the False pass first and the
        ''' True pass after any state change.
        ''' </summary>
        Private Sub UpdateExtendedInfo(Optional stateUpdate As Boolean = False)
            If stateUpdate Then
                Dim states As String = String.Empty
                Dim toFlag As SystemStates

                ' Tests the flag values 2 through 2^30. Because 2^31 does not fit in an Integer,
                ' the last step tests Integer.MaxValue instead, which HasFlag reports only when
                ' bits 0 through 30 are all set. The flag with value 1 is not tested in this loop.
                For i As Integer = 1 To 31
                    toFlag = CInt(IIf(i = 31, Integer.MaxValue, Math.Pow(2, i)))

                    If _currentState.HasFlag(toFlag) Then
                        states = states & ApplicationConstants.GetFriendlyStateName(toFlag) & ", "
                    End If
                Next

                ' Removes the trailing separator, so two set flags give their two friendly names
                ' joined by a single comma.
                If states.EndsWith(", ") Then
                    states = states.Remove(states.Length - 2)
                End If

                ' When no tested flag is set, Status falls back to the friendly name of Default.
                If String.IsNullOrWhiteSpace(states) Then
                    Status = ApplicationConstants.GetFriendlyStateName(SystemStates.Default)
                Else
                    Status = states
                End If

                ' The count pass sets EnemyShips from ship names, which may be empty. A hostile
                ' system then shows "Unknown" instead of a blank.
                If String.IsNullOrWhiteSpace(EnemyShips) AndAlso _currentState.HasFlag(SystemStates.Hostile) Then
                    EnemyShips = "Unknown"
                End If
            Else
                ' TotalIntelCount reads the backing fields that the two setters just above have
                ' written.
                IntelCount = _receivedIntel.Count
                ExpiredIntelCount = _history.Count
                TotalIntelCount = _intelCount + _expiredIntelCount

                'Calculation of enemy population
                Dim hostiles As Integer = 0
                Dim unvalidatedHostiles As Integer = 0

                ' Update the hostile count 
                For Each intel As Intel In _receivedIntel
                    ' The same test as IsCountedIntel, written inline. _hostileCount still holds
                    ' the previous total here, because HostileCount is assigned only after both
                    ' loops.
                    If intel.Classification <> IntelClassifications.HostileShipUpdate _
                       AndAlso intel.Classification <> IntelClassifications.HostileSystemShipUpdate _
                       OrElse intel.HostileCount > _hostileCount Then
                        hostiles += intel.HostileCount
                        unvalidatedHostiles += intel.UnValidatedHostileCount
                    End If
                Next

                For Each intel As Intel In _receivedIntel
                    For Each enemy As NigsCharacter In intel.Enemies
                        Dim isDuplicate As Boolean = False
                        ' Only the counted reports before this one in list order are checked, so the
                        ' first counted report that names an enemy keeps it and every later counted
                        ' report that names it again costs one. For example, with counts 2 and 1 both
                        ' naming the same enemy, the sum of 3 drops to 2.
                        For Each intel2 As Intel In _receivedIntel
                            If intel Is intel2 Then
                                Exit For
                            End If

                            If IsCountedIntel(intel2) AndAlso intel2.ContainsName(enemy.Name) Then
                                isDuplicate = True
                            End If
                        Next

                        ' The subtraction is skipped once hostiles has reached zero.
                        ' unvalidatedHostiles is decremented under that same test rather than one
                        ' on its own value.
                        If isDuplicate AndAlso hostiles <> 0 AndAlso IsCountedIntel(intel) Then
                            hostiles -= 1
                            unvalidatedHostiles -= 1
                        End If
                    Next
                Next

                ' Determine fleetsize
                HostileCount = hostiles
                UnvalidatedHostileCount = unvalidatedHostiles
                ' DetermineFleetSize receives Me after both counts are set, so it sees the new
                ' totals.
                FleetClassification = CInt(ApplicationConstants.DetermineFleetSize(Me))

                ' Comparing a DateTime with Nothing compares it with DateTime.MinValue, so this
                ' branch means a report timestamp has been recorded. The text uses the Hours,
                ' Minutes and Seconds components: 3725 seconds gives "1h 2m 5s ago".
                If _lastReceivedIntelTimeStamp <> Nothing Then
                    Dim after As TimeSpan = (DateTime.Now - _lastReceivedIntelTimeStamp)
                    LastReceivedIntel = String.Format("{0}h {1}m {2}s ago", after.Hours, after.Minutes, after.Seconds)
                Else
                    LastReceivedIntel = "Unknown"
                End If

                ' The timer runs only while an actual time can be shown, and its tick handler
                ' keeps the text current.
                If _lastReceivedIntel <> "Unknown" Then
                    _lastReceivedTimer.Start()
                Else
                    _lastReceivedTimer.Stop()
                End If

                ' Pick enemy names
                Dim names As String = String.Empty
                Dim testList As New List(Of IntelShip)

                ' Ship names from every active report are joined without removing duplicates, so a
                ' ship named in two reports appears twice.
                For Each intel In _receivedIntel
                    For Each ship In intel.Ships
                        names = names & ship.Name & ", "
                        testList.Add(ship)
                    Next
                Next

                ' Remove last ", " occurence
                If names.EndsWith(", ") Then
                    names = names.Remove(names.Length - 2)
                End If

                ' Assign names
                EnemyShips = names

                ' Determine classification
                If testList.Count = 0 Then
                    ShipClassification = "Unknown"
                End If

                ' The lowest priority number wins, and -1 marks a ship without a priority:
                ' priorities 4, -1 and 2 give 2. If every ship returns -1 or there are no ships,
                ' classify stays at Integer.MaxValue and both classifications become Unknown.
                Dim classify As Integer = Integer.MaxValue
                For Each shp In testList
                    Dim prio As Integer = _stpm.GetPriority(shp)
                    If prio <> -1 AndAlso prio < classify Then
                        classify = prio
                    End If
                Next

                If classify = -1 OrElse classify = Integer.MaxValue Then
                    ShipClassification = "Unknown"
                    PriorityClassification = PriorityClassifications.Unknown
                Else
                    ShipClassification = _stpm.GetNameByPriority(classify)
                    PriorityClassification = _stpm.GetPriorityClassification(classify)
                End If

                ' Collect distinctive enemies for further system processing (viewer)
                _enemiesCollection.Clear()
                ' The enemies collection is cleared and refilled on each pass. An enemy is added
                ' only from the first active report in list order that names it, whatever that
                ' report's classification. It is also skipped if a case-insensitively equal name
                ' is already present. Clear and each Add raise CollectionChanged, which reruns the
                ' recount in _enemies_CollectionChanged and overwrites HostileCount using the
                ' just-updated total as its threshold.
                For Each intel2 As Intel In _receivedIntel
                    For Each enemy In intel2.Enemies
                        Dim fEnemy = enemy
                        Dim isDuplicate As Boolean = False

                        For Each intel3 As Intel In _receivedIntel
                            If intel2 Is intel3 Then
                                Exit For
                            End If

                            If intel3.ContainsName(fEnemy.Name) Then
                                isDuplicate = True
                            End If
                        Next

                        If Not isDuplicate Then
                            If _enemiesCollection.FirstOrDefault(
                                Function(x) _
                                    x.Name.ToLowerInvariant() = fEnemy.Name.ToLowerInvariant()) _
                                Is Nothing Then
                                _enemiesCollection.Add(fEnemy)
                            End If
                        End If
                    Next
                Next

                ' Current Concatenated message
                Dim nr As String = String.Empty

                ' Each active report's message becomes one "> message" line, with a newline
                ' between lines and none after the last.
                For i As Integer = 0 To _receivedIntel.Count - 1
                    If i = _receivedIntel.Count - 1 Then
                        nr &= String.Format("> {0}", _receivedIntel(i).Message)
                    Else
                        nr &= String.Format("> {0}{1}", _receivedIntel(i).Message, vbNewLine)
                    End If
                Next

                ChannelMessages = nr

                ' Current Concatenated message
                Dim nre As String = String.Empty

                ' Uses the same layout with the channel name appended after " -- ". This text also
                ' feeds the tooltip.
                For i = 0 To _receivedIntel.Count - 1
                    If i = _receivedIntel.Count - 1 Then
                        nre &=
                            String.Format(
                                "> {0} -- {1}",
                                _receivedIntel(i).Message,
                                _receivedIntel(i).ChannelName
                            )
                    Else
                        nre &=
                            String.Format(
                                "> {0} -- {1}{2}",
                                _receivedIntel(i).Message,
                                _receivedIntel(i).ChannelName,
                                vbNewLine
                            )
                    End If
                Next

                ChannelMessagesExt = nre

                ' Channel names
                Dim chn As New List(Of String)

                ' Collects distinct channel names in first-seen order, one per line. The
                ' comparison is case-sensitive, since List.Contains uses default string equality.
                For i As Integer = 0 To _receivedIntel.Count - 1
                    If Not chn.Contains(_receivedIntel(i).ChannelName) Then
                        chn.Add(_receivedIntel(i).ChannelName)
                    End If
                Next

                Dim channelNameText As String = String.Empty

                For i As Integer = 0 To chn.Count - 1
                    If i = chn.Count - 1 Then
                        channelNameText &= String.Format("{0}", chn(i))
                    Else
                        channelNameText &= String.Format("{0}{1}", chn(i), vbNewLine)
                    End If
                Next

                ChannelNames = channelNameText

                ' With no active reports the tooltip is just the system name. Otherwise the name
                ' is followed by the channel-annotated messages.
                If Not HasActiveIntel Then
                    ToolTip = SystemName

                Else
                    ToolTip = SystemName & ":" & vbNewLine & ChannelMessagesExt
                End If
            End If
        End Sub
        ''' <summary>
        ''' Once the Hours component reaches 2, the text is fixed to a constant message and the
        ''' timer stops until UpdateExtendedInfo starts it again.
        ''' </summary>
        Private Sub _lastReceivedTimer_Tick(sender As Object, e As EventArgs) Handles _lastReceivedTimer.Tick
            If _lastReceivedIntelTimeStamp <> Nothing Then
                Dim after As TimeSpan = (DateTime.Now - _lastReceivedIntelTimeStamp)

                If after.Hours >= 2 Then
                    LastReceivedIntel = String.Format("More than 2 hours ago")
                    _lastReceivedTimer.Stop()
                Else
                    LastReceivedIntel = String.Format("{0}h {1}m {2}s ago", after.Hours, after.Minutes, after.Seconds)
                End If
            Else
                LastReceivedIntel = "Unknown"
            End If
        End Sub
        ''' <summary>
        ''' Determines the final combined classification and collects state changes
        ''' into easy useable event args
        ''' </summary>
        Private Sub UpdateState(intelligence As Intel)
            ' Flags are cleared with Xor only after HasFlag confirms they are set, because Xor
            ' toggles and would otherwise switch a missing flag on. Every flag removed or added is
            ' collected, so a single StateChanged event reports the whole transition.
            _previousState = _currentState
            Dim offClassifications As New List(Of SystemStates)
            Dim onClassifications As New List(Of SystemStates)

            ' Any incoming report clears Default first. If the classification matches none of the
            ' three cases below, Default stays cleared and no event is raised.
            If _currentState.HasFlag(SystemStates.Default) Then
                offClassifications.Add(SystemStates.Default)
                _currentState = _currentState Xor SystemStates.Default
            End If

            Select Case intelligence.Classification

                Case IntelClassifications.HostileFull, _
                    IntelClassifications.HostileHelpRequest, _
                    IntelClassifications.HostileCountUpdate, _
                    IntelClassifications.HostileShipUpdate, _
                    IntelClassifications.HostileSystemShipUpdate, _
                    IntelClassifications.HostileSystemCountUpdate
                    If _currentState.HasFlag(SystemStates.Clear) Then
                        offClassifications.Add(SystemStates.Clear)
                        _currentState = _currentState Xor SystemStates.Clear
                    End If
                    If _currentState.HasFlag(SystemStates.SystemStatus) Then
                        offClassifications.Add(SystemStates.SystemStatus)
                        _currentState = _currentState Xor SystemStates.SystemStatus
                    End If
                    ' Hostile is switched off and back on, so each new hostile report puts Hostile
                    ' in both lists of the event even when the flag was already set.
                    If _currentState.HasFlag(SystemStates.Hostile) Then
                        offClassifications.Add(SystemStates.Hostile)
                        _currentState = _currentState Xor SystemStates.Hostile
                    End If
                    ' A new hostile report ends any running RecentActivity period and zeroes its
                    ' stopwatch.
                    If _currentState.HasFlag(SystemStates.RecentActivity) Then
                        offClassifications.Add(SystemStates.RecentActivity)
                        _currentState = _currentState Xor SystemStates.RecentActivity
                        StopRecentActivity()
                    End If

                    ' Help requests set the flag here. Only a SystemClear report and the end of
                    ' RecentActivity clear it.
                    If intelligence.Classification = IntelClassifications.HostileHelpRequest Then
                        IsHelpRequested = True
                    End If

                    _currentState = _currentState Or SystemStates.Hostile
                    onClassifications.Add(SystemStates.Hostile)
                    RaiseEvent StateChanged(Me, New SystemStateChangedEventArgs(onClassifications, offClassifications, _previousState, _currentState))
                    Exit Select
                Case IntelClassifications.SystemStatus
                    ' SystemStatus is toggled off and on in the same way, so each status report
                    ' produces an event even when the flag was already set.
                    If _currentState.HasFlag(SystemStates.SystemStatus) Then
                        offClassifications.Add(SystemStates.SystemStatus)
                        _currentState = _currentState Xor SystemStates.SystemStatus
                    End If

                    _currentState = _currentState Or SystemStates.SystemStatus
                    onClassifications.Add(SystemStates.SystemStatus)
                    RaiseEvent StateChanged(Me, New SystemStateChangedEventArgs(onClassifications, offClassifications, _previousState, _currentState))

                    Exit Select
                Case IntelClassifications.SystemClear
                    ' A clear report removes SystemStatus, Hostile and any earlier Clear, and
                    ' drops the help request. RecentActivity is not touched in this branch, so a
                    ' running period continues.
                    If _currentState.HasFlag(SystemStates.SystemStatus) Then
                        offClassifications.Add(SystemStates.SystemStatus)
                        _currentState = _currentState Xor SystemStates.SystemStatus
                    End If
                    If _currentState.HasFlag(SystemStates.Hostile) Then
                        offClassifications.Add(SystemStates.Hostile)
                        _currentState = _currentState Xor SystemStates.Hostile
                    End If
                    If _currentState.HasFlag(SystemStates.Clear) Then
                        offClassifications.Add(SystemStates.Clear)
                        _currentState = _currentState Xor SystemStates.Clear
                    End If
                    IsHelpRequested = False

                    ' The saved previous state is checked because Hostile has already been removed
                    ' from the current one. Going from Hostile to clear therefore yields Clear
                    ' plus RecentActivity, with Hostile in the off list.
                    If _previousState.HasFlag(SystemStates.Hostile) Then
                        _currentState = _currentState Or SystemStates.RecentActivity
                        StartRecentActivity()
                        onClassifications.Add(SystemStates.RecentActivity)
                    End If

                    _currentState = _currentState Or SystemStates.Clear
                    onClassifications.Add(SystemStates.Clear)
                    RaiseEvent StateChanged(Me, New SystemStateChangedEventArgs(onClassifications, offClassifications, _previousState, _currentState))

                    Exit Select
            End Select
        End Sub
        Private Sub UpdateStateRemoval(intelligence As Intel)
            ' Undoes the effect of a report leaving the active list. Callers invoke it before
            ' removing the report, so the scan below excludes the report itself by reference.
            _previousState = _currentState
            Dim offClassifications As New List(Of SystemStates)
            Dim onClassifications As New List(Of SystemStates)

            Select Case intelligence.Classification

                Case IntelClassifications.HostileFull, _
                    IntelClassifications.HostileHelpRequest, _
                    IntelClassifications.HostileCountUpdate, _
                    IntelClassifications.HostileShipUpdate, _
                    IntelClassifications.HostileSystemShipUpdate, _
                    IntelClassifications.HostileSystemCountUpdate
                    ' While any other active report is hostile, the Select is left at once: no
                    ' flags change and no event is raised.
                    For Each other As Intel In _receivedIntel
                        If other IsNot intelligence AndAlso ( _
                            other.Classification = IntelClassifications.HostileFull _
                            OrElse other.Classification = IntelClassifications.HostileHelpRequest _
                            OrElse other.Classification = IntelClassifications.HostileCountUpdate _
                            OrElse other.Classification = IntelClassifications.HostileShipUpdate _
                            OrElse other.Classification = IntelClassifications.HostileSystemShipUpdate _
                            OrElse other.Classification = IntelClassifications.HostileSystemCountUpdate) Then
                            Exit Select
                        End If
                    Next
                    ' Hostile and any running RecentActivity are cleared before RecentActivity is
                    ' set again, so each appears in the off list when it was present.
                    If _currentState.HasFlag(SystemStates.Hostile) Then
                        offClassifications.Add(SystemStates.Hostile)
                        _currentState = _currentState Xor SystemStates.Hostile
                    End If
                    If _currentState.HasFlag(SystemStates.RecentActivity) Then
                        offClassifications.Add(SystemStates.RecentActivity)
                        _currentState = _currentState Xor SystemStates.RecentActivity
                        StopRecentActivity()
                    End If

                    ' The last hostile report leaving the active list ends in RecentActivity, with
                    ' its timer and stopwatch restarted from zero.
                    _currentState = _currentState Or SystemStates.RecentActivity
                    StartRecentActivity()
                    onClassifications.Add(SystemStates.RecentActivity)
                    RaiseEvent StateChanged(Me, New SystemStateChangedEventArgs(onClassifications, offClassifications, _previousState, _currentState))
                    Exit Select
                Case IntelClassifications.SystemStatus
                    If _currentState.HasFlag(SystemStates.SystemStatus) Then
                        offClassifications.Add(SystemStates.SystemStatus)
                        _currentState = _currentState Xor SystemStates.SystemStatus
                    End If

                    ' When removing SystemStatus leaves no flags at all, Default is restored so
                    ' the state does not stay empty.
                    If _currentState = 0 Then
                        onClassifications.Add(SystemStates.Default)
                        _currentState = _currentState Or SystemStates.Default
                    End If
                    RaiseEvent StateChanged(Me, New SystemStateChangedEventArgs(onClassifications, offClassifications, _previousState, _currentState))

                    Exit Select
                Case IntelClassifications.SystemClear
                    If _currentState.HasFlag(SystemStates.Clear) Then
                        offClassifications.Add(SystemStates.Clear)
                        _currentState = _currentState Xor SystemStates.Clear
                    End If

                    ' Removing the last Clear flag falls back to Default in the same way.
                    If _currentState = 0 Then
                        onClassifications.Add(SystemStates.Default)
                        _currentState = _currentState Or SystemStates.Default
                    End If
                    RaiseEvent StateChanged(Me, New SystemStateChangedEventArgs(onClassifications, offClassifications, _previousState, _currentState))

                    Exit Select
            End Select
        End Sub
        ''' <summary>
        ''' Returns 0 when the flag is not set. Otherwise it returns the ElapsedTime of the first
        ''' matching active report in list order, or the recent-activity stopwatch in seconds. CInt
        ''' rounds to the nearest integer with ties to even. A state outside the four cases, or a
        ''' set flag with no matching report, also yields 0.
        ''' </summary>
        Public Function GetStateElapsedTime(state As SystemStates) As Integer
            If _currentState.HasFlag(state) Then
                Select Case state
                    Case SystemStates.Hostile
                        For i = 0 To _receivedIntel.Count - 1
                            If _
                                _receivedIntel(i).Classification = IntelClassifications.HostileFull _
                                OrElse _receivedIntel(i).Classification = IntelClassifications.HostileHelpRequest _
                                OrElse _receivedIntel(i).Classification = IntelClassifications.HostileCountUpdate _
                                OrElse _receivedIntel(i).Classification = IntelClassifications.HostileShipUpdate _
                                OrElse _receivedIntel(i).Classification = IntelClassifications.HostileSystemShipUpdate _
                                OrElse _receivedIntel(i).Classification = IntelClassifications.HostileSystemCountUpdate _
                                Then
                                Return CInt(_receivedIntel(i).ElapsedTime)
                            End If
                        Next

                        Exit Select
                    Case SystemStates.SystemStatus
                        For i = 0 To _receivedIntel.Count - 1
                            If _receivedIntel(i).Classification = IntelClassifications.SystemStatus Then
                                Return CInt(_receivedIntel(i).ElapsedTime)
                            End If
                        Next

                        Exit Select
                    Case SystemStates.Clear
                        For i = 0 To _receivedIntel.Count - 1
                            If _receivedIntel(i).Classification = IntelClassifications.SystemClear Then
                                Return CInt(_receivedIntel(i).ElapsedTime)
                            End If
                        Next

                        Exit Select
                    Case SystemStates.RecentActivity
                        Return GetRecentActivityElapsed()
                End Select
            End If

            Return 0
        End Function
        ''' <summary>
        ''' Builds event arguments that describe a move from Default to the current flags. The
        ''' previous state is always Default and the off list holds only Default, whatever the
        ''' current flags are. Unlike the status loop, this loop starts at i = 0, so the flag with
        ''' value 1 is included.
        ''' </summary>
        Public Function GetChangeFromDefault() As SystemStateChangedEventArgs
            Dim offClassifications As New List(Of SystemStates)
            Dim onClassifications As New List(Of SystemStates)
            offClassifications.Add(SystemStates.Default)

            Dim toFlag As SystemStates
            For i As Integer = 0 To 31
                ' As in UpdateExtendedInfo, Integer.MaxValue replaces 2^31, which does not fit in
                ' an Integer.
                toFlag = CInt(IIf(i = 31, Integer.MaxValue, Math.Pow(2, i)))

                If _currentState.HasFlag(toFlag) Then
                    onClassifications.Add(toFlag)
                End If
            Next

            Return New SystemStateChangedEventArgs(onClassifications, offClassifications, SystemStates.Default, _currentState)
        End Function

#End Region

#Region " Recent Activity Handlers "

        ''' <summary>
        ''' Start Monitoring the amount of time spent since
        ''' Hostile contacts in the system was last reported
        ''' </summary>
        Private Sub StartRecentActivity()
            ' Arms a single RecentActivity period. The timer interval is the configured
            ' expiration, in seconds, for the current render mode. The stopwatch restarts from
            ' zero, so GetStateElapsedTime measures this period only.
            _recentActivityTimer.Interval = TimeSpan.FromSeconds(ApplicationConstants.GetExpirationTime(ExpirationTimes.RecentActivity, _renderMode))
            _recentActivityTimer.Start()
            _recentActivityStopWatch.Restart()
        End Sub
        Private Sub StopRecentActivity()
            ' Stops the timer and zeroes the stopwatch, so the elapsed time reads 0 afterwards.
            _recentActivityTimer.Stop()
            _recentActivityStopWatch.Reset()
        End Sub
        Private Function GetRecentActivityElapsed() As Integer
            ' Returns whole seconds, rounded by CInt.
            Return CInt(_recentActivityStopWatch.Elapsed.TotalSeconds)
        End Function
        Private Sub _recentActivityTimer_Tick(sender As Object, e As EventArgs) Handles _recentActivityTimer.Tick
            ' Fires once per StartRecentActivity, because it stops the timer itself. It ends
            ' RecentActivity, restores Default if no flag remains, clears the help request, raises
            ' StateChanged, and then refreshes counts and status.
            Dim offClassifications As New List(Of SystemStates)
            Dim onClassifications As New List(Of SystemStates)

            _previousState = _currentState

            If _currentState.HasFlag(SystemStates.RecentActivity) Then
                offClassifications.Add(SystemStates.RecentActivity)
                _currentState = _currentState Xor SystemStates.RecentActivity
            End If

            If _currentState = 0 Then
                onClassifications.Add(SystemStates.Default)
                _currentState = _currentState Or SystemStates.Default
            End If
            IsHelpRequested = False

            RaiseEvent StateChanged(Me, New SystemStateChangedEventArgs(onClassifications, offClassifications, _previousState, _currentState))
            StopRecentActivity()

            UpdateExtendedInfo()
            UpdateExtendedInfo(True)
        End Sub

#End Region

#Region " Update Ship counts for every ship which changed state "

        ''' <summary>
        ''' Only a change of an enemy's Valid property triggers a recount; other property changes
        ''' are ignored. The recount uses the current _hostileCount as the IsCountedIntel threshold,
        ''' which is the total from the last recount rather than the one before it.
        ''' </summary>
        Private Sub _enemies_ItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs) _
            Handles _enemiesCollection.ItemPropertyChanged
            If e.PropertyName <> "Valid" Then
                Return
            End If

            ' Update the hostile count 
            Dim hostiles As Integer = 0
            Dim unvalidatedHostiles As Integer = 0
            ' This recount applies the same duplicate-name subtraction as the other two count
            ' passes.
            For Each intel As Intel In _receivedIntel
                If intel.Classification <> IntelClassifications.HostileShipUpdate _
                   AndAlso intel.Classification <> IntelClassifications.HostileSystemShipUpdate _
                   OrElse intel.HostileCount > _hostileCount Then
                    hostiles += intel.HostileCount
                    unvalidatedHostiles += intel.UnValidatedHostileCount
                End If
            Next

            For Each intel As Intel In _receivedIntel
                For Each enemy As NigsCharacter In intel.Enemies
                    Dim isDuplicate As Boolean = False
                    For Each intel2 As Intel In _receivedIntel
                        If intel Is intel2 Then
                            Exit For
                        End If

                        If IsCountedIntel(intel2) AndAlso intel2.ContainsName(enemy.Name) Then
                            isDuplicate = True
                        End If
                    Next

                    If isDuplicate AndAlso IsCountedIntel(intel) Then
                        hostiles -= 1
                        unvalidatedHostiles -= 1
                    End If
                Next
            Next

            HostileCount = hostiles
            UnvalidatedHostileCount = unvalidatedHostiles
            FleetClassification = CInt(ApplicationConstants.DetermineFleetSize(Me))
        End Sub
        ''' <summary>
        ''' Runs on every Clear, Add and Remove of the enemies collection, including each step of
        ''' the rebuild in UpdateExtendedInfo and each replacement in SwitchNames. Each run
        ''' recomputes the counts and fleet size from the active reports.
        ''' </summary>
        Private Sub _enemies_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) _
            Handles _enemiesCollection.CollectionChanged

            ' Update the hostile count 
            Dim hostiles As Integer = 0
            Dim unvalidatedHostiles As Integer = 0

            ' Update the hostile count 
            For Each intel As Intel In _receivedIntel
                If intel.Classification <> IntelClassifications.HostileShipUpdate _
                   AndAlso intel.Classification <> IntelClassifications.HostileSystemShipUpdate _
                   OrElse intel.HostileCount > _hostileCount Then
                    hostiles += intel.HostileCount
                    unvalidatedHostiles += intel.UnValidatedHostileCount
                End If
            Next

            For Each intel As Intel In _receivedIntel
                For Each enemy As NigsCharacter In intel.Enemies
                    Dim isDuplicate As Boolean = False
                    For Each intel2 As Intel In _receivedIntel
                        If intel Is intel2 Then
                            Exit For
                        End If

                        If IsCountedIntel(intel2) AndAlso intel2.ContainsName(enemy.Name) Then
                            isDuplicate = True
                        End If
                    Next

                    If isDuplicate AndAlso IsCountedIntel(intel) Then
                        hostiles -= 1
                        unvalidatedHostiles -= 1
                    End If
                Next
            Next

            HostileCount = hostiles
            UnvalidatedHostileCount = unvalidatedHostiles
            FleetClassification = CInt(ApplicationConstants.DetermineFleetSize(Me))
        End Sub

#End Region

#Region "Name Switchtes"

        ''' <summary>
        ''' Switches names out of the received intel items
        ''' </summary>
        Public Sub SwitchNames(intelligence As Intel, names As IList(Of NigsCharacter))
            ' Returns at once when there is no report or no replacement names. The work is posted
            ' with BeginInvoke, so it runs later on the application dispatcher, and the
            ' replacements are not yet visible when this method returns.
            If intelligence Is Nothing _
                OrElse names Is Nothing _
                OrElse names.Count = 0 Then
                Return
            End If

            Application.Current.Dispatcher.BeginInvoke(Sub()
                                                           Dim referenceIntel As Intel = Nothing
                                                           ' Reference equality confirms that this exact report
                                                           ' is still active when the posted code runs. A
                                                           ' report retired in the meantime is handled by the
                                                           ' history pass below.
                                                           For Each rintel As Intel In _receivedIntel
                                                               If rintel Is intelligence Then
                                                                   referenceIntel = intelligence
                                                                   Exit For
                                                               End If
                                                           Next

                                                           If Not referenceIntel Is Nothing _
                                                               AndAlso Not referenceIntel.Enemies Is Nothing Then
                                                               For Each iname In names
                                                                   Dim fShpName = iname
                                                                   ' Only names that already exist, compared
                                                                   ' case-insensitively, are replaced; a replacement
                                                                   ' that matches nothing is ignored, as are blank
                                                                   ' names. Removing and re-adding swaps in the new
                                                                   ' character object, so with "foo" present and "Foo"
                                                                   ' supplied, "foo" is replaced by "Foo".
                                                                   If Not String.IsNullOrWhiteSpace(fShpName.Name) Then
                                                                       Dim obsolete =
                                                                           referenceIntel.Enemies.FirstOrDefault(Function(x) _
                                                                               x.Name.ToLowerInvariant() = _
                                                                               fShpName.Name.ToLowerInvariant())

                                                                       If Not obsolete Is Nothing Then
                                                                           referenceIntel.Enemies.Remove(obsolete)
                                                                           referenceIntel.Enemies.Add(iname)
                                                                       End If
                                                                   End If
                                                               Next
                                                           End If

                                                           referenceIntel = Nothing
                                                           For Each rintel As Intel In _history
                                                               If rintel Is intelligence Then
                                                                   referenceIntel = intelligence
                                                                   Exit For
                                                               End If
                                                           Next

                                                           If Not referenceIntel Is Nothing _
                                                               AndAlso Not referenceIntel.Enemies Is Nothing Then
                                                               For Each iname In names
                                                                   Dim fShpName = iname
                                                                   If Not String.IsNullOrWhiteSpace(fShpName.Name) Then
                                                                       Dim obsolete =
                                                                           referenceIntel.Enemies.FirstOrDefault(Function(x) _
                                                                               x.Name.ToLowerInvariant() = _
                                                                               fShpName.Name.ToLowerInvariant())

                                                                       If Not obsolete Is Nothing Then
                                                                           referenceIntel.Enemies.Remove(obsolete)
                                                                           referenceIntel.Enemies.Add(iname)
                                                                       End If
                                                                   End If
                                                               Next
                                                           End If

                                                           ' The enemies collection is updated too. Each Remove
                                                           ' and Add raises CollectionChanged and so reruns the
                                                           ' hostile recount.
                                                           For Each iname In names
                                                               Dim fShpName = iname
                                                               If Not String.IsNullOrWhiteSpace(fShpName.Name) Then
                                                                   Dim obsolete =
                                                                       _enemiesCollection.FirstOrDefault(Function(x) _
                                                                           x.Name.ToLowerInvariant() = _
                                                                           fShpName.Name.ToLowerInvariant())

                                                                   If Not obsolete Is Nothing Then
                                                                       _enemiesCollection.Remove(obsolete)
                                                                       _enemiesCollection.Add(iname)
                                                                   End If
                                                               End If
                                                           Next

                                                       End Sub)
        End Sub

#End Region

#Region " Path visualization setup/expiration "

        ''' <summary>
        ''' Stops any previous timer and creates a new one. Assigning the WithEvents field moves the
        ''' Tick handler to the new instance. The flag and the start time are what callers read
        ''' through NeedsPathVisualizing and ElapsedPathVisualizationTime.
        ''' </summary>
        Public Sub StartPathVisualization()
            If _pathVisualizationTimer IsNot Nothing Then
                _pathVisualizationTimer.Stop()
            End If

            _pathVisualizationTimer = New DispatcherTimer() With {.Interval = New TimeSpan(0, 0, 0)}

            NeedsPathVisualizing = True
            VisualizationStart = DateTime.Now
        End Sub
        ''' <summary>
        ''' Stops path visualization
        ''' </summary>
        Public Sub StopPathVisualization()
            ' Resetting VisualizationStart to Nothing sets it to DateTime.MinValue.
            If _pathVisualizationTimer IsNot Nothing Then
                _pathVisualizationTimer.Stop()
            End If
            NeedsPathVisualizing = False
            VisualizationStart = Nothing
        End Sub
        Private Sub _pathVisualizationTimer_Tick(sender As Object, e As EventArgs) Handles _pathVisualizationTimer.Tick
            StopPathVisualization()
        End Sub

#End Region

#Region " Intel System State Management "

        ''' <summary>
        ''' Once a second, retires each expired active report, walking from the end so that RemoveAt
        ''' leaves the remaining indices valid. UpdateStateRemoval runs before the removal, since it
        ''' expects the report to still be listed. Counts and status are refreshed after each
        ''' removal.
        ''' </summary>
        Private Sub _intelCheckTimer_Tick(sender As Object, e As EventArgs) Handles _intelCheckTimer.Tick
            For i As Integer = _receivedIntel.Count - 1 To 0 Step -1
                If _receivedIntel(i).HasExpired Then
                    UpdateStateRemoval(_receivedIntel(i))
                    _history.Add(_receivedIntel(i))
                    _receivedIntel.RemoveAt(i)

                    UpdateExtendedInfo()
                    UpdateExtendedInfo(True)
                End If
            Next

            ' The timer stops when nothing is active. AddAndEnableIntel starts it again when a new
            ' report brings the count to one.
            If _receivedIntel.Count = 0 Then
                _intelCheckTimer.Stop()
            End If
        End Sub

#End Region

#Region " Object Override "

        ''' <summary>
        ''' Formats as the system name, " -- " and the enum text of the current flags. It reads
        ''' _system directly, so System must be set.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0} -- {1}", _system.Name, _currentState.ToString)
        End Function

#End Region

    End Class

End Namespace
