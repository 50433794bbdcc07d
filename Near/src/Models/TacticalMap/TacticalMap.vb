' Holds the state behind a tactical map view: the workspace control and its items, the item being
' edited, character positions, structure lists with their progress indicators, stargate progress,
' and a filtered system search. Each property writes through SetProperty from
' NotifyPropertyChangedExtObject, so bound views hear about changes. Assigning CurrentEditItem
' runs SetTypedEditItem, which sorts the item by its exact runtime type into one of three typed
' slots and clears the other two. For a jump bridge or route it then raises SetInfo with the names
' of both ends; for a system it may load intel and open panels, depending on user settings. The
' two filter setters hand a 750 ms KeepAliveTimer and a collection view's Refresh to
' KeepAliveTimer.Nudge, so typing and filtering are tied together through those timer fields.
Imports System.Collections.Concurrent
Imports System.Data.Entity
Imports System.Net.NetworkInformation
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Near.Core
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.IntelEntities
Imports Near.Models.Interfaces
Imports Near.Models.TacticalMap.GateCamp
Imports Essence.Interfaces.Models
Imports Near.Services.Core.Models.ESI
Imports Near.Services.Core.Models.ESI.Universe
Imports Talmedor.Collections
Imports Talmedor.Controls
Imports Talmedor.Controls.ControlHelpers.FlyoutHelpers
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers
Imports Talmedor.Util
Imports Talmedor.Util.Commands

Namespace Models.TacticalMap

    Partial Public Class TacticalMap
        Inherits NotifyPropertyChangedExtObject

#Region "Class Wide Declarations"

        ''' <summary>
        ''' SetTypedEditItem reads the ShowNotePanelOnClick and ShowTacticalMapIntelPanelOnClick
        ''' flags from this object and sets its panel flags. Because the field is declared
        ''' WithEvents, Handles clauses can subscribe to its events.
        ''' </summary>
        Private WithEvents _userSettings As UserSettings
        Private WithEvents _logger As Talmedor.Deployment.Logger
        ''' <summary>
        ''' ReadOnly, so this field can only be assigned in an initializer or a constructor.
        ''' </summary>
        Private ReadOnly _myCore As Essence.Core.DataCore

        Private WithEvents _nearManager As NearManager
        ''' <summary>
        ''' Supplies system intel to SetTypedEditItem through GetSystemIntel when a clicked system
        ''' has none yet.
        ''' </summary>
        Private WithEvents _intelMngr As IntelManager

        Private _nameResolver As INameResolver
        Private _killmailResolver As IKillboardResolver

        Private _nextId As Long

        Private Const _dotlan As String = "http://evemaps.dotlan.net"

        ''' <summary>
        ''' Two-level lookup: a map system first, then one of its SystemStates, gives a Storyboard.
        ''' The outer dictionary instance is fixed by ReadOnly, but entries can still be added or
        ''' removed.
        ''' </summary>
        Private ReadOnly _animationDictionary As New Dictionary(Of TacticalSystem, Dictionary(Of SystemStates, Storyboard))

        ''' <summary>
        ''' Dim at class level declares a Private field, the same as the fields around it.
        ''' </summary>
        Dim _tryReturnAfterFollowIntelTimer As KeepAliveTimer
        ''' <summary>
        ''' Point is a value structure, so this starts at (0, 0) rather than Nothing.
        ''' </summary>
        Private _previousPosition As Point

        ''' <summary>
        ''' Used only by the CurrentSystemFilter setter; the find-system filter has its own timer,
        ''' so nudging one filter never touches the other.
        ''' </summary>
        Private _keepAliveTimer750 As KeepAliveTimer
        ''' <summary>
        ''' Used only by the CurrentFindSystemFilter setter, and only once _systemsToFindView
        ''' exists.
        ''' </summary>
        Private _findSystemKeepAliveTimer750 As KeepAliveTimer

#End Region

#Region "Properties"

        ''' <summary>
        ''' TacticalMapItems - Tactical Map Items
        ''' </summary>
        Private WithEvents _tacticalMapItems As New ThreadSafeObservableCollection(Of WorkSpaceItem)
        ''' <summary>
        ''' TacticalMapItems - Tactical Map Items
        ''' </summary>
        Public Property TacticalMapItems As ThreadSafeObservableCollection(Of WorkSpaceItem)
            Set(ByVal value As ThreadSafeObservableCollection(Of WorkSpaceItem))
                ' The backing field is declared WithEvents, so assigning a new collection here
                ' moves any Handles subscriptions from the old collection to the new one.
                SetProperty(_tacticalMapItems, value, NameOf(TacticalMapItems), True)
            End Set
            Get
                Return _tacticalMapItems
            End Get
        End Property

        ''' <summary>
        ''' Ws - Tactical Map Workspace control
        ''' </summary>
        Private _ws As WorkSpace
        ''' <summary>
        ''' Ws - Tactical Map Workspace control
        ''' </summary>
        Public Property Ws As WorkSpace
            Set(ByVal value As WorkSpace)
                SetProperty(_ws, value, NameOf(Ws), True)
            End Set
            Get
                Return _ws
            End Get
        End Property

        ''' <summary>
        ''' CurrentSystem - Current System
        ''' </summary>
        Private _currentSystem As IntelSolarSystem
        ''' <summary>
        ''' CurrentSystem - Current System
        ''' </summary>
        Public Property CurrentSystem As IntelSolarSystem
            Set(ByVal value As IntelSolarSystem)
                ' Reference check: assigning the same instance again returns before SetProperty,
                ' so no change notification fires. A different instance with equal contents still
                ' goes through.
                If _currentSystem Is value Then Return
                SetProperty(_currentSystem, value, NameOf(CurrentSystem), True)
            End Set
            Get
                Return _currentSystem
            End Get
        End Property

        ''' <summary>
        ''' CurrentRegion - Current Region
        ''' </summary>
        Private _currentRegion As String
        ''' <summary>
        ''' CurrentRegion - Current Region
        ''' </summary>
        Public Property CurrentRegion As String
            Set(ByVal value As String)
                ' No guard here, so every assignment is handed to SetProperty, which decides
                ' whether a change is reported.
                SetProperty(_currentRegion, value, NameOf(CurrentRegion), True)
            End Set
            Get
                Return _currentRegion
            End Get
        End Property

        ''' <summary>
        ''' UpdateForAll - Update for All tracking users
        ''' </summary>
        Private _updateForAll As Boolean
        ''' <summary>
        ''' UpdateForAll - Update for All tracking users
        ''' </summary>
        Public Property UpdateForAll As Boolean
            Set(ByVal value As Boolean)
                SetProperty(_updateForAll, value, NameOf(UpdateForAll), True)
            End Set
            Get
                Return _updateForAll
            End Get
        End Property

        ''' <summary>
        ''' LineThickness - Line thickness
        ''' </summary>
        Protected _lineThickness As Double = 4
        ''' <summary>
        ''' LineThickness - Line thickness
        ''' </summary>
        Public Property LineThickness As Double
            Set(ByVal value As Double)
                ' The backing field starts at 4 and is Protected, so a derived class can write it
                ' directly and skip the notification this setter raises.
                SetProperty(_lineThickness, value, NameOf(LineThickness), True)
            End Set
            Get
                Return _lineThickness
            End Get
        End Property

        ''' <summary>
        ''' DashArray - Line pattern
        ''' </summary>
        Protected _dashArray As New DoubleCollection() From {4, 4}
        ''' <summary>
        ''' DashArray - Line pattern
        ''' </summary>
        Public Property DashArray As DoubleCollection
            Set(ByVal value As DoubleCollection)
                ' The backing collection starts as {4, 4}, alternating dash and gap lengths, and
                ' is created per map instance, so changing its contents affects only this map.
                SetProperty(_dashArray, value, NameOf(DashArray), True)
            End Set
            Get
                Return _dashArray
            End Get
        End Property

        ''' <summary>
        ''' Settings - Tactical Map Settings
        ''' </summary>
        Private _settings As New TacticalSystemSettings
        ''' <summary>
        ''' Settings - Tactical Map Settings
        ''' </summary>
        Public Property Settings As TacticalSystemSettings
            Set(ByVal value As TacticalSystemSettings)
                ' The backing field is created with the map, so Settings is not Nothing until
                ' something assigns Nothing to it.
                SetProperty(_settings, value, NameOf(Settings), True)
            End Set
            Get
                Return _settings
            End Get
        End Property

        ''' <summary>
        ''' CurrentSystemJbA - Current System Jump Bridge A
        ''' </summary>
        Private _currentSystemJbA As IntelSolarSystem
        ''' <summary>
        ''' CurrentSystemJbA - Current System Jump Bridge A
        ''' </summary>
        Public Property CurrentSystemJbA As IntelSolarSystem
            Set(ByVal value As IntelSolarSystem)
                If _currentSystemJbA Is value Then Return
                ' Same reference short-circuit as CurrentSystem: only a different instance reaches
                ' SetProperty.
                SetProperty(_currentSystemJbA, value, NameOf(CurrentSystemJbA), True)
            End Set
            Get
                Return _currentSystemJbA
            End Get
        End Property

        ''' <summary>
        ''' CurrentSystemJbB - Current System Jump Bridge B
        ''' </summary>
        Private _currentSystemJbB As IntelSolarSystem
        ''' <summary>
        ''' CurrentSystemJbB - Current System Jump Bridge B
        ''' </summary>
        Public Property CurrentSystemJbB As IntelSolarSystem
            Set(ByVal value As IntelSolarSystem)
                If _currentSystemJbB Is value Then Return
                ' Mirrors CurrentSystemJbA for the other end of the bridge.
                SetProperty(_currentSystemJbB, value, NameOf(CurrentSystemJbB), True)
            End Set
            Get
                Return _currentSystemJbB
            End Get
        End Property

        ''' <summary>
        ''' CurrentSystemRouteA - Current System Route A
        ''' </summary>
        Private _currentSystemRouteA As IntelSolarSystem
        ''' <summary>
        ''' CurrentSystemRouteA - Current System Route A
        ''' </summary>
        Public Property CurrentSystemRouteA As IntelSolarSystem
            Set(ByVal value As IntelSolarSystem)
                ' Unlike the jump bridge ends, the route ends have no reference check; repeated
                ' assignments always reach SetProperty.
                SetProperty(_currentSystemRouteA, value, NameOf(CurrentSystemRouteA), True)
            End Set
            Get
                Return _currentSystemRouteA
            End Get
        End Property

        ''' <summary>
        ''' CurrentSystemRouteB - Current System Route B
        ''' </summary>
        Private _currentSystemRouteB As IntelSolarSystem
        ''' <summary>
        ''' CurrentSystemRouteB - Current System Route B
        ''' </summary>
        Public Property CurrentSystemRouteB As IntelSolarSystem
            Set(ByVal value As IntelSolarSystem)
                SetProperty(_currentSystemRouteB, value, NameOf(CurrentSystemRouteB), True)
            End Set
            Get
                Return _currentSystemRouteB
            End Get
        End Property

        ''' <summary>
        ''' CharacterPositions - CharacterPositions
        ''' </summary>
        Private _characterPositions As New ThreadSafeObservableCollection(Of CharacterPosition)
        ''' <summary>
        ''' CharacterPositions - CharacterPositions
        ''' </summary>
        Public Property CharacterPositions As ThreadSafeObservableCollection(Of CharacterPosition)
            Set(ByVal value As ThreadSafeObservableCollection(Of CharacterPosition))
                ' Replacing the whole collection notifies bindings. Changes inside the collection
                ' are reported by ThreadSafeObservableCollection itself, not by this setter.
                SetProperty(_characterPositions, value, NameOf(CharacterPositions), True)
            End Set
            Get
                Return _characterPositions
            End Get
        End Property

        ''' <summary>
        ''' CurrentEditItem - Current Edit Item
        ''' </summary>
        Private _currentEditItem As WorkSpaceItem
        ''' <summary>
        ''' CurrentEditItem - Current Edit Item
        ''' </summary>
        Public Property CurrentEditItem As WorkSpaceItem
            Set(ByVal value As WorkSpaceItem)
                ' The reference check stops SetTypedEditItem from running again when the same item
                ' is reselected. SetInfo is then not raised a second time, and panels closed by
                ' the user are not reopened.
                If _currentEditItem Is value Then Return
                SetProperty(_currentEditItem, value, NameOf(CurrentEditItem), True)
                ' Runs after SetProperty has stored the new item, so SetTypedEditItem works on the
                ' value just assigned.
                SetTypedEditItem(_currentEditItem)
            End Set
            Get
                Return _currentEditItem
            End Get
        End Property

        ''' <summary>
        ''' CurrentEditJumpBridge - Current Edit Jump Bridge
        ''' </summary>
        Private _currentEditJumpBridge As TacticalJumpBridge
        ''' <summary>
        ''' CurrentEditJumpBridge - Current Edit Jump Bridge
        ''' </summary>
        Public Property CurrentEditJumpBridge As TacticalJumpBridge
            Set(ByVal value As TacticalJumpBridge)
                If _currentEditJumpBridge Is value Then Return
                ' CurrentEditJumpBridge, CurrentEditRoute and CurrentEditSystem are normally
                ' filled by SetTypedEditItem, which keeps at most one of them non-Nothing at a
                ' time.
                SetProperty(_currentEditJumpBridge, value, NameOf(CurrentEditJumpBridge), True)
            End Set
            Get
                Return _currentEditJumpBridge
            End Get
        End Property

        ''' <summary>
        ''' CurrentEditRoute - Current Edit Route
        ''' </summary>
        Private _currentEditRoute As TacticalRoute
        ''' <summary>
        ''' CurrentEditRoute - Current Edit Route
        ''' </summary>
        Public Property CurrentEditRoute As TacticalRoute
            Set(ByVal value As TacticalRoute)
                SetProperty(_currentEditRoute, value, NameOf(CurrentEditRoute), True)
            End Set
            Get
                Return _currentEditRoute
            End Get
        End Property

        ''' <summary>
        ''' CurrentEditSystem - Current Edit System
        ''' </summary>
        Private _currentEditSystem As TacticalSystem
        ''' <summary>
        ''' CurrentEditSystem - Current Edit System
        ''' </summary>
        Public Property CurrentEditSystem As TacticalSystem
            Set(ByVal value As TacticalSystem)
                SetProperty(_currentEditSystem, value, NameOf(CurrentEditSystem), True)
            End Set
            Get
                Return _currentEditSystem
            End Get
        End Property

        ''' <summary>
        ''' Splits a generic workspace item into one typed edit slot and clears the other two, so
        ''' bindings see exactly one active editor. Called only from the CurrentEditItem setter.
        ''' </summary>
        Private Sub SetTypedEditItem(ByVal wsi As WorkSpaceItem)
            ' Clearing the selection empties all three typed slots. The saved end names in the
            ' string fields stay as they were.
            If wsi Is Nothing Then
                CurrentEditSystem = Nothing
                CurrentEditJumpBridge = Nothing
                CurrentEditRoute = Nothing
            Else
                ' Compares exact runtime types, so an instance of a class derived from one of
                ' these three matches no case. The typed slots then keep their previous values
                ' even though CurrentEditItem has changed.
                Select Case wsi.GetType
                    Case GetType(TacticalJumpBridge)
                        CurrentEditSystem = Nothing
                        CurrentEditRoute = Nothing
                        CurrentEditJumpBridge = DirectCast(wsi, TacticalJumpBridge)
                        ' Expects at least two connections, each whose Item2 holds at least one
                        ' item; with fewer, the indexing throws. End 0 becomes A and end 1 becomes
                        ' B. Only the name strings are stored here, not the CurrentSystemJbAEdit
                        ' or CurrentSystemJbBEdit properties.
                        _currentSystemAEdit = CurrentEditJumpBridge.ConnectedItems(0).Item2(0).ItemName
                        _currentSystemBEdit = CurrentEditJumpBridge.ConnectedItems(1).Item2(0).ItemName
                        ' The payload is a three-element array: a caption, then the names of end 0
                        ' and end 1, in the same order as the fields just set.
                        RaiseEvent SetInfo(Me, New Object() {"Jump Bridge Edit", CurrentEditJumpBridge.ConnectedItems(0).Item2(0).ItemName, CurrentEditJumpBridge.ConnectedItems(1).Item2(0).ItemName})
                        Exit Select
                    Case GetType(TacticalRoute)
                        CurrentEditSystem = Nothing
                        CurrentEditJumpBridge = Nothing
                        CurrentEditRoute = DirectCast(wsi, TacticalRoute)
                        ' The route ends are saved in their own pair of string fields, so the last
                        ' jump bridge names stay untouched.
                        _currentRouteSystemAEdit = CurrentEditRoute.ConnectedItems(0).Item2(0).ItemName
                        _currentRouteSystemBEdit = CurrentEditRoute.ConnectedItems(1).Item2(0).ItemName
                        ' Same three-element payload as the jump bridge case, with a route
                        ' caption.
                        RaiseEvent SetInfo(Me, New Object() {"Route Edit", CurrentEditRoute.ConnectedItems(0).Item2(0).ItemName, CurrentEditRoute.ConnectedItems(1).Item2(0).ItemName})
                        Exit Select
                    Case GetType(TacticalSystem)
                        ' The system slot is filled before the other two are cleared; listeners of
                        ' CurrentEditSystem therefore fire first.
                        CurrentEditSystem = DirectCast(wsi, TacticalSystem)
                        CurrentEditJumpBridge = Nothing
                        CurrentEditRoute = Nothing
                        ' The two settings are checked independently, so both panels can open from
                        ' one click. If both are on, intel is fetched at most once: the second
                        ' Nothing check sees the value stored by the first, provided
                        ' GetSystemIntel returned an object.
                        If _userSettings.ShowNotePanelOnClick Then
                            If CurrentEditSystem.IntelSystem Is Nothing Then
                                ' Intel is loaded lazily, only when a panel that shows it is about
                                ' to open, and then cached on the map system for later clicks.
                                CurrentEditSystem.IntelSystem = _intelMngr.GetSystemIntel(CurrentEditSystem.ItemName, True)
                            End If
                            ' Clicking can only open this panel. Nothing here sets it back to
                            ' False, so closing it is left to the user or to other code.
                            _userSettings.ShowNotePanel = True
                        End If
                        If _userSettings.ShowTacticalMapIntelPanelOnClick Then
                            If CurrentEditSystem.IntelSystem Is Nothing Then
                                CurrentEditSystem.IntelSystem = _intelMngr.GetSystemIntel(CurrentEditSystem.ItemName, True)
                            End If
                            ' Like the note panel, this flag is only switched on here, never off.
                            _userSettings.ShowTacticalMapIntelPanel = True
                        End If
                        Exit Select
                End Select
            End If
        End Sub

        ''' <summary>
        ''' CurrentSystemJbAEdit - Current System Jump Bridge A Edit
        ''' </summary>
        Private _currentSystemJbAEdit As IntelSolarSystem
        ''' <summary>
        ''' CurrentSystemJbAEdit - Current System Jump Bridge A Edit
        ''' </summary>
        Public Property CurrentSystemJbAEdit As IntelSolarSystem
            Set(ByVal value As IntelSolarSystem)
                If _currentSystemJbAEdit Is value Then Return
                SetProperty(_currentSystemJbAEdit, value, NameOf(CurrentSystemJbAEdit), True)
            End Set
            Get
                Return _currentSystemJbAEdit
            End Get
        End Property

        ''' <summary>
        ''' CurrentSystemJbBEdit - Current System Jump Bridge B Edit
        ''' </summary>
        Private _currentSystemJbBEdit As IntelSolarSystem
        ''' <summary>
        ''' CurrentSystemJbBEdit - Current System Jump Bridge B Edit
        ''' </summary>
        Public Property CurrentSystemJbBEdit As IntelSolarSystem
            Set(ByVal value As IntelSolarSystem)
                If _currentSystemJbBEdit Is value Then Return
                SetProperty(_currentSystemJbBEdit, value, NameOf(CurrentSystemJbBEdit), True)
            End Set
            Get
                Return _currentSystemJbBEdit
            End Get
        End Property

        ''' <summary>
        ''' Plain string fields holding the names of the jump bridge ends captured by
        ''' SetTypedEditItem. They raise no notifications and are kept apart from the
        ''' IntelSolarSystem-typed edit properties.
        ''' </summary>
        Private _currentSystemAEdit As String
        Private _currentSystemBEdit As String
        ''' <summary>
        ''' CurrentSystemRouteAEdit - Current System Route A Edit
        ''' </summary>
        Private _currentSystemRouteAEdit As IntelSolarSystem
        ''' <summary>
        ''' CurrentSystemRouteAEdit - Current System Route A Edit
        ''' </summary>
        Public Property CurrentSystemRouteAEdit As IntelSolarSystem
            Set(ByVal value As IntelSolarSystem)
                ' Reference check as on the jump bridge edit ends: reassigning the same instance
                ' raises nothing.
                If _currentSystemRouteAEdit Is value Then Return
                SetProperty(_currentSystemRouteAEdit, value, NameOf(CurrentSystemRouteAEdit), True)
            End Set
            Get
                Return _currentSystemRouteAEdit
            End Get
        End Property

        ''' <summary>
        ''' CurrentSystemRouteBEdit - Current System Route B Edit
        ''' </summary>
        Private _currentSystemRouteBEdit As IntelSolarSystem
        ''' <summary>
        ''' CurrentSystemRouteBEdit - Current System Route B Edit
        ''' </summary>
        Public Property CurrentSystemRouteBEdit As IntelSolarSystem
            Set(ByVal value As IntelSolarSystem)
                If _currentSystemRouteBEdit Is value Then Return
                SetProperty(_currentSystemRouteBEdit, value, NameOf(CurrentSystemRouteBEdit), True)
            End Set
            Get
                Return _currentSystemRouteBEdit
            End Get
        End Property

        ''' <summary>
        ''' Names of the route ends captured by SetTypedEditItem, stored apart from the jump bridge
        ''' names so that switching between item kinds keeps both pairs.
        ''' </summary>
        Private _currentRouteSystemAEdit As String
        Private _currentRouteSystemBEdit As String

#Region "Structure Info "

        ''' <summary>
        ''' PublicStructures - PublicStructures
        ''' </summary>
        Private _publicStructures As ThreadSafeObservableCollection(Of StructureInfo)
        ''' <summary>
        ''' PublicStructures - PublicStructures
        ''' </summary>
        Public Property PublicStructures As ThreadSafeObservableCollection(Of StructureInfo)
            Set(ByVal value As ThreadSafeObservableCollection(Of StructureInfo))
                ' The backing field has no initializer, so PublicStructures is Nothing until
                ' assigned. Bindings and code reading it must allow for that, unlike
                ' CharacterPositions, which starts as an empty collection.
                SetProperty(_publicStructures, value, NameOf(PublicStructures), True)
            End Set
            Get
                Return _publicStructures
            End Get
        End Property

        ''' <summary>
        ''' PrivateStructures - PrivateStructures
        ''' </summary>
        Private _privateStructures As ThreadSafeObservableCollection(Of StructureInfo)
        ''' <summary>
        ''' PrivateStructures - PrivateStructures
        ''' </summary>
        Public Property PrivateStructures As ThreadSafeObservableCollection(Of StructureInfo)
            Set(ByVal value As ThreadSafeObservableCollection(Of StructureInfo))
                ' Also starts as Nothing, like PublicStructures.
                SetProperty(_privateStructures, value, NameOf(PrivateStructures), True)
            End Set
            Get
                Return _privateStructures
            End Get
        End Property

        ''' <summary>
        ''' SelectedPrivateStructure - SelectedPrivateStructure
        ''' </summary>
        Private _selectedPrivateStructure As StructureInfo
        ''' <summary>
        ''' SelectedPrivateStructure - SelectedPrivateStructure
        ''' </summary>
        Public Property SelectedPrivateStructure As StructureInfo
            Set(ByVal value As StructureInfo)
                SetProperty(_selectedPrivateStructure, value, NameOf(SelectedPrivateStructure), True)
            End Set
            Get
                Return _selectedPrivateStructure
            End Get
        End Property

        ''' <summary>
        ''' StructuresProgressVisibility - StructuresProgressVisibility
        ''' </summary>
        Private _structuresProgressVisibility As Visibility
        ''' <summary>
        ''' StructuresProgressVisibility - StructuresProgressVisibility
        ''' </summary>
        Public Property StructuresProgressVisibility As Visibility
            Set(ByVal value As Visibility)
                ' Visibility defaults to its first member, Visible, so the progress indicator
                ' shows until a value is assigned.
                SetProperty(_structuresProgressVisibility, value, NameOf(StructuresProgressVisibility), True)
            End Set
            Get
                Return _structuresProgressVisibility
            End Get
        End Property

        ''' <summary>
        ''' StructuresProgressMessage - StructuresProgressMessage
        ''' </summary>
        Private _structuresProgressMessage As String
        ''' <summary>
        ''' StructuresProgressMessage - StructuresProgressMessage
        ''' </summary>
        Public Property StructuresProgressMessage As String
            Set(ByVal value As String)
                SetProperty(_structuresProgressMessage, value, NameOf(StructuresProgressMessage), True)
            End Set
            Get
                Return _structuresProgressMessage
            End Get
        End Property

        ''' <summary>
        ''' PublicStructureOperationInProgress - PublicStructureOperationInProgress
        ''' </summary>
        Private _publicStructureOperationInProgress As Boolean
        ''' <summary>
        ''' PublicStructureOperationInProgress - PublicStructureOperationInProgress
        ''' </summary>
        Public Property PublicStructureOperationInProgress As Boolean
            Set(ByVal value As Boolean)
                ' Starts False; a Boolean backing field needs no initializer.
                SetProperty(_publicStructureOperationInProgress, value, NameOf(PublicStructureOperationInProgress), True)
            End Set
            Get
                Return _publicStructureOperationInProgress
            End Get
        End Property

        ''' <summary>
        ''' PsProgressBarIndeterminate - PsProgressBarIndeterminate
        ''' </summary>
        Private _psProgressBarIndeterminate As Boolean
        ''' <summary>
        ''' PsProgressBarIndeterminate - PsProgressBarIndeterminate
        ''' </summary>
        Public Property PsProgressBarIndeterminate As Boolean
            Set(ByVal value As Boolean)
                ' Starts False, so the public structure progress bar is determinate until this is
                ' set.
                SetProperty(_psProgressBarIndeterminate, value, NameOf(PsProgressBarIndeterminate), True)
            End Set
            Get
                Return _psProgressBarIndeterminate
            End Get
        End Property

        ''' <summary>
        ''' PsCurrentValue - PsCurrentValue
        ''' </summary>
        Private _psCurrentValue As Integer
        ''' <summary>
        ''' PsCurrentValue - PsCurrentValue
        ''' </summary>
        Public Property PsCurrentValue As Integer
            Set(ByVal value As Integer)
                ' PsCurrentValue and PsMaxValue both start at 0, giving an empty progress range
                ' until a maximum is assigned.
                SetProperty(_psCurrentValue, value, NameOf(PsCurrentValue), True)
            End Set
            Get
                Return _psCurrentValue
            End Get
        End Property

        ''' <summary>
        ''' PsMaxValue - PsMaxValue
        ''' </summary>
        Private _psMaxValue As Integer
        ''' <summary>
        ''' PsMaxValue - PsMaxValue
        ''' </summary>
        Public Property PsMaxValue As Integer
            Set(ByVal value As Integer)
                SetProperty(_psMaxValue, value, NameOf(PsMaxValue), True)
            End Set
            Get
                Return _psMaxValue
            End Get
        End Property

        ''' <summary>
        ''' NewPrivateStructure - NewPrivateStructure
        ''' </summary>
        Private _newPrivateStructure As New StructureInfo
        ''' <summary>
        ''' NewPrivateStructure - NewPrivateStructure
        ''' </summary>
        Public Property NewPrivateStructure As StructureInfo
            Set(ByVal value As StructureInfo)
                ' The backing field is created with the map, so a form bound to
                ' NewPrivateStructure has an object to edit before anything is assigned.
                SetProperty(_newPrivateStructure, value, NameOf(NewPrivateStructure), True)
            End Set
            Get
                Return _newPrivateStructure
            End Get
        End Property

        ''' <summary>
        ''' CurrentStructureInfoSystem - Current Structure Info System
        ''' </summary>
        Private _currentStructureInfoSystem As IntelSolarSystem
        ''' <summary>
        ''' CurrentStructureInfoSystem - Current Structure Info System
        ''' </summary>
        Public Property CurrentStructureInfoSystem As IntelSolarSystem
            Set(ByVal value As IntelSolarSystem)
                If _currentStructureInfoSystem Is value Then Return
                ' Reference short-circuit: only a different instance reaches SetProperty.
                SetProperty(_currentStructureInfoSystem, value, NameOf(CurrentStructureInfoSystem), True)
            End Set
            Get
                Return _currentStructureInfoSystem
            End Get
        End Property

        ''' <summary>
        ''' SystemsView - Systems View
        ''' </summary>
        Private _systemsView As CollectionView
        ''' <summary>
        ''' SystemsView - SystemsView
        ''' </summary>
        Public ReadOnly Property SystemsView As CollectionView
            Get
                ' There is no setter, so replacing _systemsView raises no change notification
                ' through this property; bindings keep the view they first read.
                Return _systemsView
            End Get
        End Property

        ''' <summary>
        ''' CurrentSystemFilter - Current System Filter
        ''' </summary>
        Private _currentSystemFilter As String
        ''' <summary>
        ''' CurrentSystemFilter - Current System Filter
        ''' </summary>
        Public Property CurrentSystemFilter As String
            Set(ByVal value As String)
                ' The text is stored before the timer is nudged, so the filter is already current
                ' whenever the refresh reads it.
                SetProperty(_currentSystemFilter, value, NameOf(CurrentSystemFilter), True)
                ' The Refresh delegate is bound to the view instance held at this moment. Each
                ' keystroke hands the same 750 ms timer field and delegate to Nudge.
                KeepAliveTimer.Nudge(_keepAliveTimer750, TimeSpan.FromMilliseconds(750), AddressOf _systemsView.Refresh)
            End Set
            Get
                Return _currentSystemFilter
            End Get
        End Property

        ''' <summary>
        ''' SelectedStructureInfoType - SelectedStructureInfoType
        ''' </summary>
        Private _selectedStructureInfoType As StructureInfo
        ''' <summary>
        ''' SelectedStructureInfoType - SelectedStructureInfoType
        ''' </summary>
        Public Property SelectedStructureInfoType As StructureInfo
            Set(ByVal value As StructureInfo)
                SetProperty(_selectedStructureInfoType, value, NameOf(SelectedStructureInfoType), True)
            End Set
            Get
                Return _selectedStructureInfoType
            End Get
        End Property

#End Region

#Region "Stargate Info "

        ''' <summary>
        ''' SgProgressVisibility - SgProgressVisibility
        ''' </summary>
        Private _sgProgressVisibility As Visibility
        ''' <summary>
        ''' SgProgressVisibility - SgProgressVisibility
        ''' </summary>
        Public Property SgProgressVisibility As Visibility
            Set(ByVal value As Visibility)
                ' Starts as Visible, the Visibility default, like the structure progress
                ' indicator.
                SetProperty(_sgProgressVisibility, value, NameOf(SgProgressVisibility), True)
            End Set
            Get
                Return _sgProgressVisibility
            End Get
        End Property

        ''' <summary>
        ''' SgProgressMessage - SgProgressMessage
        ''' </summary>
        Private _sgProgressMessage As String
        ''' <summary>
        ''' SgProgressMessage - SgProgressMessage
        ''' </summary>
        Public Property SgProgressMessage As String
            Set(ByVal value As String)
                SetProperty(_sgProgressMessage, value, NameOf(SgProgressMessage), True)
            End Set
            Get
                Return _sgProgressMessage
            End Get
        End Property

        ''' <summary>
        ''' StargateOperationInProgress - StargateOperationInProgress
        ''' </summary>
        Private _stargateOperationInProgress As Boolean
        ''' <summary>
        ''' StargateOperationInProgress - StargateOperationInProgress
        ''' </summary>
        Public Property StargateOperationInProgress As Boolean
            Set(ByVal value As Boolean)
                ' Starts False and is kept apart from PublicStructureOperationInProgress, so
                ' stargate and structure work can each report being busy on their own.
                SetProperty(_stargateOperationInProgress, value, NameOf(StargateOperationInProgress), True)
            End Set
            Get
                Return _stargateOperationInProgress
            End Get
        End Property

        ''' <summary>
        ''' SgProgressBarIndeterminate - SgProgressBarIndeterminate
        ''' </summary>
        Private _sgProgressBarIndeterminate As Boolean
        ''' <summary>
        ''' SgProgressBarIndeterminate - SgProgressBarIndeterminate
        ''' </summary>
        Public Property SgProgressBarIndeterminate As Boolean
            Set(ByVal value As Boolean)
                ' Starts False, so the stargate progress bar is determinate until this is set.
                SetProperty(_sgProgressBarIndeterminate, value, NameOf(SgProgressBarIndeterminate), True)
            End Set
            Get
                Return _sgProgressBarIndeterminate
            End Get
        End Property

        ''' <summary>
        ''' SgCurrentValue - SgCurrentValue
        ''' </summary>
        Private _sgCurrentValue As Integer
        ''' <summary>
        ''' SgCurrentValue - SgCurrentValue
        ''' </summary>
        Public Property SgCurrentValue As Integer
            Set(ByVal value As Integer)
                ' SgCurrentValue and SgMaxValue both start at 0, the same as the structure
                ' counters.
                SetProperty(_sgCurrentValue, value, NameOf(SgCurrentValue), True)
            End Set
            Get
                Return _sgCurrentValue
            End Get
        End Property

        ''' <summary>
        ''' SgMaxValue - SgMaxValue
        ''' </summary>
        Private _sgMaxValue As Integer
        ''' <summary>
        ''' SgMaxValue - SgMaxValue
        ''' </summary>
        Public Property SgMaxValue As Integer
            Set(ByVal value As Integer)
                SetProperty(_sgMaxValue, value, NameOf(SgMaxValue), True)
            End Set
            Get
                Return _sgMaxValue
            End Get
        End Property

#End Region

#Region "Find System"

        ''' <summary>
        ''' CurrentFindSystemFilter - Current Find System Filter
        ''' </summary>
        Private _currentFindSystemFilter As String
        ''' <summary>
        ''' CurrentFindSystemFilter - Current Find System Filter
        ''' </summary>
        Public Property CurrentFindSystemFilter As String
            Set(ByVal value As String)
                ' The filter text is stored first, so it is current whether or not a refresh is
                ' scheduled.
                SetProperty(_currentFindSystemFilter, value, NameOf(CurrentFindSystemFilter), True)
                ' Before the find view exists, setting the filter only stores the text. No timer
                ' is nudged, and no delegate is built on a Nothing view.
                If _systemsToFindView IsNot Nothing Then
                    KeepAliveTimer.Nudge(_findSystemKeepAliveTimer750, TimeSpan.FromMilliseconds(750), AddressOf _systemsToFindView.Refresh)
                End If
            End Set
            Get
                Return _currentFindSystemFilter
            End Get
        End Property

        ''' <summary>
        ''' CurrentSystemToFind - Current System To Find
        ''' </summary>
        Private _currentSystemToFind As IntelSolarSystem
        ''' <summary>
        ''' CurrentSystemToFind - Current System To Find
        ''' </summary>
        Public Property CurrentSystemToFind As IntelSolarSystem
            Set(ByVal value As IntelSolarSystem)
                ' No reference check; every assignment reaches SetProperty.
                SetProperty(_currentSystemToFind, value, NameOf(CurrentSystemToFind), True)
            End Set
            Get
                Return _currentSystemToFind
            End Get
        End Property

        ''' <summary>
        ''' SystemsToFindView - Systems To Find View
        ''' </summary>
        Private _systemsToFindView As CollectionView
        ''' <summary>
        ''' SystemsToFindView - Systems To Find View
        ''' </summary>
        Public ReadOnly Property SystemsToFindView As CollectionView
            Get
                ' Read-only like SystemsView: swapping _systemsToFindView does not notify through
                ' this property.
                Return _systemsToFindView
            End Get
        End Property

#End Region

#End Region

#Region "Public Events"

        Public Event ShowExtendedInformation As ShowExtendedInformationEventHandler
        Public Event ClearInfo As ClearInfoEventHandler
        ''' <summary>
        ''' Raised by SetTypedEditItem with an Object array holding a caption and two end names when
        ''' a jump bridge or route is selected.
        ''' </summary>
        Public Event SetInfo As SetInfoEventHandler
        Public Event WorkSpaceItemPropertyEdited As WorkSpaceItemPropertyEditedEventHandler
        Public Event OpenRegionMap As OpenRegionMapEventHandler
        Public Event OpenRegionMapByRegionName As OpenRegionMapByRegionNameEventHandler
        Public Event SetDestination As SetDestinationEventHandler
        Public Event AddWaypoint As AddWaypointEventHandler

#End Region

#Region "Commands"


#Region "Command Properties"

#Region "Tactical"


#Region "Add Elements to Map"
#End Region

#Region "Clean Up"
        ''' <summary>
        ''' Executed when a kill check ends, so a view can reset what it shows of it.
        ''' </summary>
        Public Shared ReadOnly Property StopKillCheck As New RoutedCommand(NameOf(StopKillCheck), GetType(TacticalMap))

        ''' <summary>
        ''' Executed when a gate camp check ends, so a view can reset what it shows of it.
        ''' </summary>
        Public Shared ReadOnly Property StopGateCampCheck As New RoutedCommand(NameOf(StopGateCampCheck), GetType(TacticalMap))
#End Region


#End Region

#Region "Structures"

#Region "Tasks"
        ''' <summary>
        ''' Cancellation source for structure tasks. It is Nothing until one is created, and it is
        ''' separate from _ctGates, so cancelling structure work leaves stargate work running.
        ''' </summary>
        Private _ct As CancellationTokenSource

#End Region

#Region "Common"
#End Region

#End Region

#Region "Stargates"

#Region "Tasks"
        ''' <summary>
        ''' Cancellation source for stargate tasks, independent of _ct.
        ''' </summary>
        Private _ctGates As CancellationTokenSource

#End Region

#Region "Common"
#End Region
#End Region

#Region "Find System"
#End Region

#End Region

#End Region

#Region "Fields"
        ''' <summary>
        ''' A third, separate cancellation source, so canceling a structure update on the map leaves
        ''' _ct and _ctGates untouched.
        ''' </summary>
        Private _updateStructuresOnMap As CancellationTokenSource
        ''' <summary>
        ''' Starts False; no code shown here reads or sets it.
        ''' </summary>
        Private _loadingMap As Boolean

        ''' <summary>
        ''' Starts False, so no gate camp check is marked as running when the map is created.
        ''' </summary>
        Private _gateCampCheckInProgress As Boolean

        ''' <summary>
        ''' Integer-to-Integer lookup whose instance is fixed by ReadOnly; its entries can still
        ''' change.
        ''' </summary>
        Private ReadOnly _statsDic As New Dictionary(Of Integer, Integer)

#End Region

    End Class

End Namespace
