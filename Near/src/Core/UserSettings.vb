' Holds the application's user settings as one object that is written to and read from XML, with
' change notification on its properties and typed old/new events for the settings other parts of
' the program react to. Persisted values sit in private fields behind public read/write
' properties. Lookup lists, display dictionaries and collection views are kept out of the file
' with XmlIgnore or NonSerialized and are rebuilt at runtime. After construction or
' deserialization, InitializeUserSettings must run once with the data core, language loader and
' audio manager. It fills the system, region, structure, ship and Zkb entity collections, builds
' the filtered views, checks the saved language, intel filter type, home system and voices against
' what exists now, and then raises InitializationComplete. The predicates built by SystemsFilter
' and ZkbEntityFilter read their inputs each time a view evaluates them, so changing a security
' flag needs only a view refresh, not a new filter.
Imports Near.Core.Entities.AudioEntities
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.KillBoardEntities
Imports Near.Models.Enums
Imports Talmedor.Collections
Imports Talmedor.Styling
Imports Talmedor.Util
Imports Talmedor.Util.EventArguments
Imports Near.Services.Core.Models.ESI.Universe
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Data
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Xml.Serialization
Imports Essence.Core
Imports Essence.Core.Enums
Imports Essence.Tables.Enums
Imports Essence.Tables.Inventory
Imports Essence.Tables.Map

Namespace Core
    ''' <summary>
    '''     Bucket for all the settings being saved
    ''' </summary>
    <Serializable>
    Public Class UserSettings
        Inherits NotifyPropertyChangedExtObject

#Region "Fields"

        ''' <summary>
        ''' Display names tried one at a time against core.Browser.TryFindProductTypeByName in
        ''' InitializeUserSettings. A name with no matching product type is skipped, so _structures
        ''' ends up with between zero and nine entries, in this list's order. The field is private
        ''' and NonSerialized, so it is not saved, and edits here take effect at the next
        ''' initialization.
        ''' </summary>
        <NonSerialized> <XmlIgnore> Private ReadOnly _structureNames As _
            New List(Of String) From
                    {
                    "Upwell Palatine Keepstar",
                    "Astrahus",
                    "Fortizar",
                    "Keepstar",
                    "Azbel",
                    "Raitaru",
                    "Sotiyo",
                    "Athanor",
                    "Tatara"
                    }

        ''' <summary>
        ''' These flags start False and are saved through their public properties. When the XML
        ''' loader reads the file it assigns through the setters, so any side effect in a setter
        ''' also runs while the settings are being loaded.
        ''' </summary>
        Private _useLohCompaction As Boolean = False
        ''' <summary>
        ''' Read by the DisableHardwareAcceleration setter, which changes the WPF render mode for
        ''' the whole process on every assignment, including the one made while loading.
        ''' </summary>
        Private _disableHardwareAcceleration As Boolean = False
        ''' <summary>
        ''' A change raises AllowMultipleInstancesChanged; nothing in this class enforces or lifts
        ''' an instance limit itself.
        ''' </summary>
        Private _allowMultipleInstances As Boolean = False
        ''' <summary>
        ''' _debugMode, _checkDevBuild and _removePdb are written to XML only while True, because of
        ''' the ShouldSerialize functions further down. A False value is left out of the file and
        ''' comes back as this default.
        ''' </summary>
        Private _debugMode As Boolean = False
        Private _saveOnClose As Boolean = False
        Private _checkDevBuild As Boolean = False
        Private _removePdb As Boolean = False
        ''' <summary>
        ''' Logging switch; its setter raises LoggingStateChanged, whose name differs from the
        ''' property's.
        ''' </summary>
        Private _isLoggingEnabled As Boolean = False
        ''' <summary>
        ''' Default path built from the Personal special folder (the user's Documents folder) with a
        ''' fixed relative path added; String.Format joins the two with a backslash. A saved value
        ''' replaces it during loading, because the XML loader assigns through ChatLogsDirectory.
        ''' </summary>
        Private _chatLogsDirectory As String = String.Format("{0}\EVE\logs\Chatlogs",
                                                             Environment.GetFolderPath(
                                                                 Environment.SpecialFolder.Personal))

        ''' <summary>
        ''' Built the same way as the chat log default but ending in the Gamelogs folder. A saved
        ''' value that differs replaces it through GameLogsDirectory, which raises
        ''' GameLogDirectoryChanged to whatever subscribers exist at that moment.
        ''' </summary>
        Private _gameLogsDirectory As String = String.Format("{0}\EVE\logs\Gamelogs",
                                                             Environment.GetFolderPath(
                                                                 Environment.SpecialFolder.Personal))

        ''' <summary>
        ''' Seeded with two culture names. Seeding "en-US" here means the language fallback in
        ''' InitializeUserSettings finds a match even when the language loader reports no resources,
        ''' unless the collection is replaced through Languages. Names of the loader's resource
        ''' files are added when not already present.
        ''' </summary>
        <NonSerialized> Private _languages As New SortedObservableCollection(Of String) From {"en-US", "nl-NL"}
        ''' <summary>
        ''' Saved language. InitializeUserSettings keeps it only if an equal entry exists in
        ''' _languages; otherwise it is replaced with "en-US".
        ''' </summary>
        Private _currentLanguage As String = "en-US"
        ''' <summary>
        ''' Start-up flags. Each setter raises its own typed event with old and new values; this
        ''' class only stores the choice.
        ''' </summary>
        Private _runOnStartUp As Boolean = False
        Private _runOnStartUpAll As Boolean = False

        ''' <summary>
        ''' Every non-wormhole solar system from the data core. InitializeUserSettings adds to it
        ''' without clearing it first, so that method is expected to run once per instance.
        ''' HomeSystemView and ParseSystemsView are two separately filtered and sorted views over
        ''' this single collection.
        ''' </summary>
        <NonSerialized> Private WithEvents _systems _
            As New SortedItemChangedObservableCollection(Of IntelSolarSystem)()

        ''' <summary>
        ''' Region names filled at initialization in the order the data core yields them; not saved.
        ''' </summary>
        <NonSerialized> Private WithEvents _regions As New ObservableCollection(Of String)
        ''' <summary>
        ''' StructureInfo entries resolved from _structureNames; not saved, rebuilt on each
        ''' initialization.
        ''' </summary>
        <NonSerialized> Private WithEvents _structures As New ObservableCollection(Of StructureInfo)
        ''' <summary>
        ''' Both views stay Nothing until InitializeUserSettings builds them. RefreshSystemsViews
        ''' checks for Nothing because the XML loader can set the security flags before the views
        ''' exist.
        ''' </summary>
        <NonSerialized> Private _homeSystemView As CollectionView
        <NonSerialized> Private _parseSystemsView As CollectionView
        ''' <summary>
        ''' Ship catalogue built from core.ProductTypes at initialization. Its property carries
        ''' XmlIgnore, so it is rebuilt rather than loaded.
        ''' </summary>
        <NonSerialized> Private _ships As New SortedObservableCollection(Of IntelShip)
        ''' <summary>
        ''' The only system object that is saved. After loading it is a separate instance from the
        ''' ones in _systems, and InitializeUserSettings swaps it for the matching item from
        ''' HomeSystemView.
        ''' </summary>
        Private _homeSystem As IntelSolarSystem
        ''' <summary>
        ''' Starts True. The HomeSystem setter forces it back to True whenever the home system is
        ''' cleared; the TravelMode setter itself does not look at HomeSystem.
        ''' </summary>
        Private _travelMode As Boolean = True


        ''' <summary>
        ''' Security class switches that the SystemsFilter predicates read each time they run. With
        ''' these defaults, high-sec systems are left out of both system views until IncludeHighSec
        ''' is turned on.
        ''' </summary>
        Private _includeHighSec As Boolean = False
        Private _includeLowSec As Boolean = True
        Private _includeNullSec As Boolean = True
        ''' <summary>
        ''' Semicolon-separated text parsed by ExtraShipIdentifiersList, which trims the space after
        ''' each semicolon. The default holds 16 entries, and "hot drop" stays one entry because
        ''' only semicolons split the text.
        ''' </summary>
        Private _extraShipIdentifiers As String = "nv; logi; cyno; cyna; vaga; ceptor; inty; intys; inti; intis; ceptors; blop; blops; hot drop; pod; capsule"

        ''' <summary>
        ''' Parsed the same way by GarbageIdentifiersList. The default has 36 entries, and
        ''' multi-word phrases such as "solar system" and "last seen" are kept whole.
        ''' </summary>
        Private _garbageIdentifiers As String =
                    "fleet; yes; and; you; have; at; is; in; solar system; possible; possibly; probably; dscan; on scan; stargate; gate; last seen; any; eyes; incoming; mostly; just; came; from; heading; back; no; dir; direction; jumped; into; are; hunter; hunters; hunting; hunted"

        ''' <summary>
        ''' Radar window options. TopMost and ResizeEnabled raise typed events, the three Visibile
        ''' flags share RadarOnRadarSettingsChanged, and HideTitleBar and Opacity raise only
        ''' OnPropertyChanged.
        ''' </summary>
        Private _radarTopMost As Boolean = True
        Private _radarHideTitleBar As Boolean = False
        ''' <summary>
        ''' Opacity values are plain doubles. None of the opacity setters in this class clamp the
        ''' value, so keeping it between 0 and 1 is up to the caller.
        ''' </summary>
        Private _radarOpacity As Double = 0.8
        Private _radarResizeEnabled As Boolean = True
        Private _radarSettingsVisibile As Boolean = True
        Private _radarActiveListenerVisibile As Boolean = True
        Private _radarRenderModeVisibile As Boolean = False
        ''' <summary>
        ''' Connection line switches. Both setters raise the same ShowConnectedSystemLinesChanged
        ''' event.
        ''' </summary>
        Private _showConnectedSystemsLines As Boolean = True
        Private _showConnectedSystemsArcLines As Boolean = True
        ''' <summary>
        ''' Intel render switches with no typed events; blinking defaults off and showing the radar
        ''' defaults on.
        ''' </summary>
        Private _blinkOnIntelRender As Boolean = False
        Private _showRadarOnIntelRender As Boolean = True
        Private _automaticallyHideRadar As Boolean = False
        ''' <summary>
        ''' Initial close time for the radar. A change raises RadarAutoHideTimeChanged with old and
        ''' new values, and the ULong type keeps the value from being negative.
        ''' </summary>
        Private _timeToCloseRadar As ULong = 30000
        ''' <summary>
        ''' Self-popup switch; its setter raises only OnPropertyChanged.
        ''' </summary>
        Private _ignoreSelfPopUp As Boolean = False

        ''' <summary>
        ''' Map from enum value to display label, offered as the choices for
        ''' CurrentRadarRepresentation; it holds a single entry. Dictionaries are kept out of XML by
        ''' XmlIgnore on their properties, because XmlSerializer cannot serialize Dictionary types.
        ''' </summary>
        <NonSerialized> Private _radarRepresentationsDictionary As _
            New Dictionary(Of RadarRepresentations, String) From
            {
            {RadarRepresentations.LadderSimple, "Simple Ladder"}
            }

        ''' <summary>
        ''' Saved representation. The setter does not check that the value is a key of the
        ''' representations dictionary.
        ''' </summary>
        Private _currentRadarRepresentation As RadarRepresentations = RadarRepresentations.LadderSimple
        ''' <summary>
        ''' The default of 4 lies inside the 2 to 8 choices in _radarJumpRadii, but RadarJumpRadius
        ''' accepts any UInteger.
        ''' </summary>
        Private _radarJumpRadius As UInteger = 4
        ''' <summary>
        ''' Fixed node size switch and the size used with it. Both setters raise
        ''' RadarFixedNodeChanged with no data.
        ''' </summary>
        Private _radarNodeFixedSize As Boolean = False
        Private _radarNodeSize As Double = 7.5

        ''' <summary>
        ''' Seven choices, 2 through 8, offered for the jump radius; not saved.
        ''' </summary>
        <NonSerialized> Private _radarJumpRadii As _
            New SortedObservableCollection(Of UInteger) From {2, 3, 4, 5, 6, 7, 8}

        ''' <summary>
        ''' Three render modes with their labels. CurrentRadarRenderMode holds the chosen key, which
        ''' is saved while this map is not.
        ''' </summary>
        <NonSerialized> Private _radarRenderModesDictionary As _
            New Dictionary(Of RadarRenderModes, String) From
            {
            {RadarRenderModes.Status, "Status"},
            {RadarRenderModes.ShipType, "Ship Type"},
            {RadarRenderModes.FleetSize, "Fleet Size"}
            }

        Private _currentRadarRenderMode As RadarRenderModes = RadarRenderModes.Status
        ''' <summary>
        ''' Tray popup opacity, unclamped like the other opacity values.
        ''' </summary>
        Private _trayPopupOpacity As Double = 0.8

        ''' <summary>
        ''' Audio and ratting switches. Their setters raise only OnPropertyChanged, so code that
        ''' needs them reads the current value when it acts.
        ''' </summary>
        Private _silentMode As Boolean = False
        Private _rattingMode As Boolean = True
        ''' <summary>
        ''' Cooldown values stored as plain integers. Their setters have no range check, so zero or
        ''' negative values are kept as given.
        ''' </summary>
        Private _rattingNotificationCd As Integer = 120
        Private _playRatSpecificNotification As Boolean = False
        Private _afkRattingCheck As Boolean = False
        Private _rattingAfkNotification As Integer = 120
        Private _ignoreSelfAudio As Boolean = False
        Private _varyMessages As Boolean = True
        Private _shipTypeSpecific As Boolean = True
        Private _fleetSizeSpecific As Boolean = True
        Private _pronounceNames As Boolean = False

        Private _clearNotification As Boolean = False
        ''' <summary>
        ''' Initial volume 0.3. AudioVolume raises AudioVolumeChanged with old and new values
        ''' whenever it changes and does not clamp.
        ''' </summary>
        Private _audioVolume As Double = 0.3

        ''' <summary>
        ''' Six notification kinds with labels. The field has no NonSerialized attribute, but its
        ''' property carries XmlIgnore, so it is not written to XML. DisableVoice replaces it with a
        ''' three-entry map that leaves out the voice kinds.
        ''' </summary>
        Private _soundNotificationDictionary As _
            New Dictionary(Of SoundNotificationTypes, String) From
            {
            {SoundNotificationTypes.None, "None"},
            {SoundNotificationTypes.SystemPing, "System sound"},
            {SoundNotificationTypes.CustomAudio, "Custom audio file"},
            {SoundNotificationTypes.Voice, "Voice"},
            {SoundNotificationTypes.VoiceAndPing, "Voice + system sound"},
            {SoundNotificationTypes.VoiceAndAudio, "Voice + custom audio"}
            }

        ''' <summary>
        ''' Five system sound choices with labels; not written to XML.
        ''' </summary>
        Private _systemPingDictionary As _
            New Dictionary(Of SystemPings, String) From
            {
            {SystemPings.Asterisk, "Asterisk"},
            {SystemPings.Beep, "Beep"},
            {SystemPings.Exclamation, "Exclamation"},
            {SystemPings.Hand, "Hand"},
            {SystemPings.Question, "Question"}
            }

        ''' <summary>
        ''' Starts as Nothing. The setter's string comparison treats Nothing and an empty string as
        ''' equal, so moving between them raises no notification.
        ''' </summary>
        Private _previewSystemPing As String

        ''' <summary>
        ''' Audio configuration per radius, saved through AudioRadii. InitializeUserSettings adds a
        ''' default AudioRadius for each radius from 0 to ApplicationConstants.AudioRadii that is
        ''' missing, and re-binds saved voices to the audio manager's voice objects.
        ''' </summary>
        Private _audioRadii _
            As New ObservableCollection(Of AudioRadius)

        ''' <summary>
        ''' Separate audio configuration exposed as GeneralAudioNotificationSettings. When nothing
        ''' was loaded, initialization creates it with ApplicationConstants.AudioRattingRadius.
        ''' </summary>
        Private _generalAudio As AudioRadius
        ''' <summary>
        ''' Zero by default; the ULong type keeps the delay from being negative.
        ''' </summary>
        Private _delayBetweenAudio As ULong = 0

        ''' <summary>
        ''' The Zkb filter entries the user chose, saved to XML. AddCurrentZkbEntity and
        ''' AddCurrentZkbGroup append to it after a duplicate check.
        ''' </summary>
        Private _zkbFilterEntities As _
            New SortedObservableCollection(Of ZkbFilterEntity)

        ''' <summary>
        ''' Pick list of the eligible market groups, structures and ships. It is rebuilt from market
        ''' data at initialization and wrapped by both Zkb views. It is not saved, so saved
        ''' selections live only in _zkbFilterEntities.
        ''' </summary>
        <NonSerialized> Private _zkbFilterEntitiesSource _
            As New ObservableCollection(Of ZkbFilterEntity)

        ''' <summary>
        ''' Views over _zkbFilterEntitiesSource that stay Nothing until InitializeUserSettings.
        ''' SetZkbGroupFilter and SetZkbEntityFilter use them without a check, so those methods must
        ''' not be called before initialization.
        ''' </summary>
        <NonSerialized> Private _zkbGroupsView As CollectionView
        <NonSerialized> Private _zkbEntitiesView As CollectionView
        ''' <summary>
        ''' Current picks from the two Zkb views; not saved. The Add methods set them back to
        ''' Nothing after a successful add.
        ''' </summary>
        <NonSerialized> Private _currentZkbEntity As ZkbFilterEntity
        <NonSerialized> Private _currentZkbGroup As ZkbFilterEntity

        ''' <summary>
        ''' Clipboard switches; all three use the inherited SetProperty and raise no typed event.
        ''' </summary>
        Private _clipboardMonitoringEnabled As Boolean = True
        Private _showClipboardValidatedNames As Boolean = True
        Private _makeNisVisibleAfterValidation As Boolean = True

        ''' <summary>
        ''' Window options for Nigs and Nis. TopMost, ResizeEnabled and FollowOrigin raise typed
        ''' events; the other display switches raise only OnPropertyChanged.
        ''' </summary>
        Private _nigsTopMost As Boolean = True
        Private _nigsResizeEnabled As Boolean = True
        Private _nisShowHistory As Boolean = True
        Private _nisShowCharacterDetails As Boolean = True
        Private _nigsUseVerticalEnemyOverviewLayout As Boolean = False
        Private _nisShowKillsBeforeLosses As Boolean = True
        Private _nigsShowKills As Boolean = True 'kill mails on the nis
        Private _nigsShowLosses As Boolean = True 'loss mails on the nis
        ''' <summary>
        ''' Off by default. Its setter raises CompactKillMailsChanged in addition to
        ''' OnPropertyChanged.
        ''' </summary>
        Private _nisShowCompactKillAndLossMails As Boolean = False

        ''' <summary>
        ''' Three triggers with labels for opening extended character information; not saved.
        ''' CurrentPopupTrigger defaults to MouseClick.
        ''' </summary>
        Private _extendedInfoTriggersDictionary As _
            New Dictionary(Of PopupTriggers, String) From
            {
            {PopupTriggers.None, "Never"},
            {PopupTriggers.MouseClick, "Mouse Click"},
            {PopupTriggers.MouseEnter, "Mouse Enter"}
            }

        Private _currentPopupTrigger As PopupTriggers = PopupTriggers.MouseClick
        ''' <summary>
        ''' Nigs window opacity, unclamped.
        ''' </summary>
        Private _nigsOpacity As Double = 0.85
        Private _nigsFollowOrigin As Boolean = False
        ''' <summary>
        ''' Load counts, a time window and maximum heights for the kill and loss lists; their
        ''' setters have no range checks.
        ''' </summary>
        Private _nigsLoadKills As Integer = 10
        Private _nigsLoadLosses As Integer = 10
        Private _nigsKillMailsWithin As Integer = 90
        Private _nigsKillsDetailsMaxHeight As Integer = 400
        Private _nigsLossesDetailsMaxHeight As Integer = 400

        ''' <summary>
        ''' Name handling switches, both on by default.
        ''' </summary>
        Private _nigsAddNamesFromIntel As Boolean = True
        Private _nigsInitializeKnownNamesFromDb As Boolean = True
        ''' <summary>
        ''' Expiration values stored as plain integers without validation.
        ''' </summary>
        Private _nigsKnownNamesExpiration As Integer = 1
        Private _nigsIntelExpiration As Integer = 12
        Private _nigsCharacterInfoExpiration As Integer = 12

        ''' <summary>
        ''' Labels offered for filtering the system intel collection. InitializeUserSettings matches
        ''' the saved _currentSystemIntelCollectionFilterType against this list, so renaming a label
        ''' here turns an existing saved value into the "Radar" fallback.
        ''' </summary>
        <NonSerialized> Private _systemIntelCollectionFilterTypes As _
            New ObservableCollection(Of String) From
            {
            "None",
            "Character Name",
            "System Name",
            "Region Name",
            "Last Activity",
            "Radar"
            }

        ''' <summary>
        ''' The default must equal one of the labels above. "Radar" is also the fallback used at
        ''' initialization.
        ''' </summary>
        Private _currentSystemIntelCollectionFilterType As String = "Radar"

        ''' <summary>
        ''' Filter texts start as Nothing. Their setters treat Nothing and an empty string as the
        ''' same value.
        ''' </summary>
        Private _currentFilterStrCharacterName As String
        Private _currentFilterStrSystemName As String
        Private _currentFilterStrRegionName As String
        ''' <summary>
        ''' Declared as String but initialised with the number 60, which Visual Basic converts to
        ''' the text "60". The same applies to the other LastActivity filter strings below.
        ''' </summary>
        Private _currentFilterStrLastActivity As String = 60
        ''' <summary>
        ''' Sort flags that the two sort setters keep from both being True. The defaults sort on
        ''' activity.
        ''' </summary>
        Private _sortOnActivity As Boolean = True
        Private _sortOnLastActivity As Boolean = False

        ''' <summary>
        ''' Nis panel visibility switches, all on by default; their setters raise only
        ''' OnPropertyChanged.
        ''' </summary>
        Private _nisShowSystemsOverview As Boolean = True
        Private _nisShowSystemDetails As Boolean = True
        Private _nisShowNamesOverview As Boolean = True
        Private _nisShowHistoryOverview As Boolean = True
        Private _nisShowOnWindowSettings As Boolean = True
        Private _nisAutoLoadCharacter As Boolean = True
        Private _nisKeepAutoLoadingForSystem As Boolean = True
        Private _nisShowCharacterPath As Boolean = True


        ''' <summary>
        ''' Five labels for the character names filter. Unlike the system intel filter type, the
        ''' saved choice is not checked against this list at initialization.
        ''' </summary>
        <NonSerialized> Private _namesCollectionFilterTypes As _
            New ObservableCollection(Of String) From {"None - Current Session", "Character Name", "Active System",
                                                       "Last Activity", "Active Radar"}

        ''' <summary>
        ''' The default matches the last label of _namesCollectionFilterTypes exactly.
        ''' </summary>
        Private _currentNamesCollectionFilterType As String = "Active Radar"

        Private _currentNamesFilterStrCharacterName As String
        Private _currentNamesFilterStrLastActivity As String = 60


        ''' <summary>
        ''' Three labels for the history filter, with "Radar" as the saved default.
        ''' </summary>
        <NonSerialized> Private _historyCollectionFilterTypes As _
            New ObservableCollection(Of String) From {"None", "Last Activity", "Radar"}

        Private _currentHistoryCollectionFilterType As String = "Radar"
        Private _currentHistoryFilterStrLastActivity As String = 60
        ''' <summary>
        ''' Off by default. Its setter raises only OnPropertyChanged.
        ''' </summary>
        Private _nisShowOnGridZkbExclusion As Boolean = False
        ''' <summary>
        ''' Click behaviour switches set through SetProperty.
        ''' </summary>
        Private _systemNameCopyToClipBoard As Boolean = True
        Private _systemSetDestinationOnRight As Boolean = True

        ''' <summary>
        ''' Thirteen sizes from 8 to 20 offered for selection. The FontSize setters accept values
        ''' outside this list.
        ''' </summary>
        <NonSerialized> Private ReadOnly _fontSizes As New List(Of Double) _
            From {8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20}

        ''' <summary>
        ''' Most font sizes default to 12. The structure and gate camp popups below default to 14.
        ''' </summary>
        Private _fontSizeNis As Double = 12
        Private _fontSizeSettings As Double = 12
        Private _fontSizeTacticalMap As Double = 12
        Private _fontSizeTrayPopup As Double = 12
        Private _fontSizeRadar As Double = 12
        Private _fontSizeTutorial As Double = 12
        Private _fontSizeStructureInfoPopup As Double = 14
        Private _fontSizeGateCampInfoPopup As Double = 14

        ''' <summary>
        ''' Tactical map panel switches set through SetProperty, with no typed events.
        ''' </summary>
        Private _tacticalMapBehavioursEnabled As Boolean = True
        Private _showTacticalMapIntelPanel As Boolean = False
        Private _showTacticalMapIntelPanelOnClick As Boolean = False

        ''' <summary>
        ''' Size and close delay of the structure info popup, stored without range checks.
        ''' </summary>
        Private _structureInfoPopupWidth As Integer = 430
        Private _structureInfoPopupHeight As Integer = 300
        Private _automaticallyCloseStructureInfoPopup As Boolean = True
        Private _closeStructureInfoPopupDelay As Integer = 10

        ''' <summary>
        ''' Late update switches, all True by default. Each is stored on its own; the general switch
        ''' does not change the three specific ones.
        ''' </summary>
        Private _disableAllLateUpdates As Boolean = True
        Private _disableLateUpdateCount As Boolean = True
        Private _disableLateUpdateShip As Boolean = True
        Private _disableLateUpdateCharacterName As Boolean = True

        ''' <summary>
        ''' Three return behaviours with labels for the tactical map. The chosen key is saved
        ''' separately in _currentReturnAfterFollowTacticalMapBehavior.
        ''' </summary>
        <NonSerialized> Private ReadOnly _returnAfterFollowTacticalMapBehaviors As _
            New Dictionary(Of IntelligenceFollowReturnBehaviors, String) From
            {
            {IntelligenceFollowReturnBehaviors.DoNotReturn, "Do Not Return"},
            {IntelligenceFollowReturnBehaviors.ReturnToActiveListener, "Return To Active Listener"},
            {IntelligenceFollowReturnBehaviors.ReturnToPreviousPosition, "Return To Previous Position"}
            }

        ''' <summary>
        ''' Saved return behaviour; DoNotReturn by default.
        ''' </summary>
        Private _currentReturnAfterFollowTacticalMapBehavior As IntelligenceFollowReturnBehaviors = _
                IntelligenceFollowReturnBehaviors.DoNotReturn

        ''' <summary>
        ''' Delay paired with the return behaviour; no range check.
        ''' </summary>
        Private _returnAfterFollowDelay As Integer = 10

        ''' <summary>
        ''' Four map load behaviours with labels; ZoomToFit is the saved default.
        ''' </summary>
        <NonSerialized> Private ReadOnly _zoomLoadBehaviors As _
            New Dictionary(Of MapLoadBehaviors, String) From
            {
            {MapLoadBehaviors.ZoomToFill, "Zoom To Fill"},
            {MapLoadBehaviors.ZoomToFit, "Zoom To Fit"},
            {MapLoadBehaviors.ZoomToDefaultScale, "Zoom To Default Scale"},
            {MapLoadBehaviors.ScrollToCentre, "Scroll To Centre"}
            }

        Private _currentZoomLoadBehavior As MapLoadBehaviors = MapLoadBehaviors.ZoomToFit

        ''' <summary>
        ''' Follow choices for intel. The active-listener choices below use a separate enum with the
        ''' same three labels, and both defaults are DoNotFollow.
        ''' </summary>
        <NonSerialized> Private ReadOnly _followIntelOnTacticalMapBehaviors As _
            New Dictionary(Of IntelligenceFollowBehaviors, String) From
            {
            {IntelligenceFollowBehaviors.DoNotFollow, "Do Not Follow"},
            {IntelligenceFollowBehaviors.BringToCentre, "Bring To Centre"},
            {IntelligenceFollowBehaviors.BringIntoView, "Bring Into View"}
            }

        Private _currentFollowIntelOnTacticalMapBehavior As IntelligenceFollowBehaviors =
                    IntelligenceFollowBehaviors.DoNotFollow

        <NonSerialized> Private ReadOnly _followListenerOnTacticalMapBehaviors As _
            New Dictionary(Of ActiveListenerFollowBehaviors, String) From
            {
            {ActiveListenerFollowBehaviors.DoNotFollow, "Do Not Follow"},
            {ActiveListenerFollowBehaviors.BringToCentre, "Bring To Centre"},
            {ActiveListenerFollowBehaviors.BringIntoView, "Bring Into View"}
            }

        Private _currentFollowListenerOnTacticalMapBehavior As ActiveListenerFollowBehaviors =
                    ActiveListenerFollowBehaviors.DoNotFollow

        ''' <summary>
        ''' Tactical map and grid switches. Most go through SetProperty with no typed event, while
        ''' TopMost, FullScreen and EnableTacticalMapEditing raise their own events.
        ''' </summary>
        Private _doNotFollowRecentActivityState As Boolean = True
        Private _afterMapLoadBehaviorTryListenerBehavior As Boolean = True
        Private _useScrollingAnimations As Boolean = True
        Private _autoSwitchRegionMaps As Boolean = False
        Private _tacticalMapTopMost As Boolean = False
        Private _tacticalMapFullScreen As Boolean = False
        Private _tacticalMapFollowsActiveListener As Boolean = False
        Private _tacticalMapZoomToFitAfterLoad As Boolean = True
        Private _extractExampleTacticalMaps As Boolean = True
        Private _showOnGridTacticalMapSettings As Boolean = True
        Private _showCharacterFinder As Boolean = True
        Private _showTacticalMapEditPanel As Boolean = True
        Private _showSelectionInTacticalMode As Boolean = False
        Private _showScrollBarsInTacticalMode As Boolean = True
        Private _autoAlign As Boolean = False
        Private _showGridLines As Boolean = False

        ''' <summary>
        ''' Grid line switches. The Unit, Secondary and Tertiary setters compare the value before
        ''' calling SetProperty.
        ''' </summary>
        Private _showMarkerLines As Boolean = True
        Private _showGridLinesUnit As Boolean = False
        Private _showGridLinesSecondary As Boolean = False
        Private _showGridLinesTertiary As Boolean = True
        Private _enableTacticalMapEditing As Boolean = True
        ''' <summary>
        ''' Saved tactical filter label. Unlike the intel filter type, it is not checked at
        ''' initialization.
        ''' </summary>
        Private _currentTacticalSystemFilterType As String = "Radar"
        ''' <summary>
        ''' Name of the tactical map in use; Nothing until one is set.
        ''' </summary>
        Private _currentTacticalMap As String
        ''' <summary>
        ''' Kind of entity to add on the tactical map; "System" by default.
        ''' </summary>
        Private _currentTacticalEntityToAdd As String = "System"
        Private _showNotePanel As Boolean = False
        Private _showNotePanelOnClick As Boolean = False


        ''' <summary>
        ''' Nine statistic choices with labels. Changing CurrentTsStatisticType raises
        ''' TacticalMapStatisticsChanged.
        ''' </summary>
        Private _tsStaticticTypesDictionary As _
            New Dictionary(Of TacticalSystemStatisticTypes, String) From
            {
                {TacticalSystemStatisticTypes.None, "None"},
                {TacticalSystemStatisticTypes.Jumps, "Jumps"},
                {TacticalSystemStatisticTypes.Jumps24, "Jumps (<=24h)"},
                {TacticalSystemStatisticTypes.ShipAndPodKills, "Ship / Pod Kills"},
                {TacticalSystemStatisticTypes.ShipAndPodKills24, "Ship / Pod Kills (<=24h)"},
                {TacticalSystemStatisticTypes.NpcKills, "NPC Kills"},
                {TacticalSystemStatisticTypes.NpcKills24, "NPC Kills (<=24h)"},
                {TacticalSystemStatisticTypes.NpcKillsDelta, "NPC Kills Delta"},
                {TacticalSystemStatisticTypes.Sovereignty, "Sovereignty"}
            }

        ''' <summary>
        ''' Statistic type and statistics switch, both off by default.
        ''' </summary>
        Private _currentTsStatisticType As TacticalSystemStatisticTypes = TacticalSystemStatisticTypes.None
        Private _isMapStatisticsEnabled As Boolean = False
        ''' <summary>
        ''' Retention default of 24, stored without a range check.
        ''' </summary>
        Private _statisticsRetention As Integer = 24


        ''' <summary>
        ''' Gate camp settings. Assigning IsGateCampFeatureEnabled raises an event every time, even
        ''' when the value does not change.
        ''' </summary>
        Private _isGateCampFeatureEnabled As Boolean = False
        Private _gateKillsMaxLoad As Integer = 10
        Private _gateKillsWithinHours As Integer = 1
        Private _useKillMailFilterForGateCamp As Boolean = False
        Private _gateCampInfoPopupWidth As Integer = 430
        Private _gateCampInfoPopupHeight As Integer = 300
        Private _automaticallyCloseGateCampInfoPopup As Boolean = True
        Private _closeGateCampInfoPopupDelay As Integer = 10

#End Region


#Region "Methods"

        ''' <summary>
        '''     Native
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        '''     Fill the collections of this UserSettings object
        ''' </summary>
        ''' <param name="lang">The language reference, used to add all available languages to the list</param>
        Public Sub InitializeUserSettings(core As DataCore, lang As DynamicResourceLoader, audio As AudioManager)
            ' Both arguments are checked before any collection is filled, so a throw here leaves
            ' the instance as it was.
            If lang Is Nothing Then Throw New ArgumentNullException("lang")
            If audio Is Nothing Then Throw New ArgumentNullException("audio")

            'Add all non Wh systems to collection
            For Each solarSystem As SolarSystem In core.SolarSystems
                ' Wormhole systems are left out, so neither system view can offer them. Each
                ' system that is kept is stored with its name, security status and region name.
                If solarSystem.SecurityStatus <> SecurityStatuses.Wormhole Then _
                    _systems.Add(New IntelSolarSystem(solarSystem.Name, solarSystem.SecurityStatus, solarSystem.Region.Name))
            Next

            'Add regions
            For Each region As Celestial In core.Regions
                ' Region names are added in the order core.Regions yields them;
                ' ObservableCollection does not sort them.
                _regions.Add(region.Name)
            Next

            'Add all available structures
            For Each structureName As String In _structureNames
                ' The explicit Nothing resets the variable on each pass. A Dim inside a Visual
                ' Basic loop without an initializer keeps its value from the previous pass.
                Dim result As ProductType = Nothing
                ' Only names that resolve to a product type produce a StructureInfo. It carries
                ' the type id and the name as the data core spells it.
                If core.Browser.TryFindProductTypeByName(structureName, result) Then _
                    _structures.Add(New StructureInfo With {.TypeId = result.TypeId, .TypeName = result.Name})
            Next

            'Add parseSystemsView
            _parseSystemsView = New ListCollectionView(_systems)
            ' Sorts by security status first, descending, then by name. The order of security
            ' classes follows the numeric values of the SecurityStatuses enum.
            ParseSystemsView.SortDescriptions.Add(New SortDescription("SecurityStatus", ListSortDirection.Descending))
            ParseSystemsView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            ' The "parseSys" key makes the predicate accept every system whose security class is
            ' included, with no name matching. For example, with only low and null sec included,
            ' high-sec systems drop out and the rest stay.
            ParseSystemsView.Filter = SystemsFilter("parseSys")
            ' The view is stored in the field behind a read-only property. This notification tells
            ' bindings that read Nothing earlier to fetch the new view.
            OnPropertyChanged("ParseSystemsView")

            'Add homesystems
            _homeSystemView = New ListCollectionView(_systems)
            HomeSystemView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            ' With a saved home system, the view starts filtered to names containing that name.
            ' Without one, SystemsFilter() receives Nothing and the view shows no systems until
            ' SetSystemsFilter is called.
            If _homeSystem IsNot Nothing Then
                HomeSystemView.Filter = SystemsFilter(_homeSystem.Name)
            Else
                HomeSystemView.Filter = SystemsFilter()
            End If
            ' Raised for the same reason as for ParseSystemsView: the property is read-only and
            ' the view was created after bindings could read it.
            OnPropertyChanged("HomeSystemView")
            ' Replaces the deserialized home system with the item the view currently points at,
            ' which belongs to _systems. The setter compares by reference, so this raises
            ' HomeSystemChanged. If the saved name matches no included system, the view is empty
            ' and CurrentItem is Nothing; the setter then clears the home system and turns
            ' TravelMode on.
            If _homeSystem IsNot Nothing Then HomeSystem = DirectCast(HomeSystemView.CurrentItem, IntelSolarSystem)


            'Add usable zkb groups to a collection
            Dim marketGroupShips As MarketGroup = Nothing
            Dim marketGroupStructures As MarketGroup = Nothing
            ' Both root groups must be found. If either name is missing, the Zkb source stays
            ' empty and both Zkb views show nothing.
            If core.Browser.TryFindMarketGroupByName("Structures", marketGroupStructures, False) AndAlso _
               core.Browser.TryFindMarketGroupByName("Ships", marketGroupShips, False) Then

                For Each marketGroup As MarketGroup In core.MarketGroups
                    ' A market group qualifies when IsSameOrSubMarketGroup matches it against the
                    ' structure root or the ship root, and its name is not one of the seven
                    ' excluded names. An excluded group is dropped by its name alone, so groups
                    ' beneath it with other names can still qualify.
                    If (core.Browser.IsSameOrSubMarketGroup(marketGroup.MarketGroupId, marketGroupStructures.MarketGroupId) OrElse
                        core.Browser.IsSameOrSubMarketGroup(marketGroup.MarketGroupId, marketGroupShips.MarketGroupId)) AndAlso
                       (marketGroup.Name <> "Amarr" AndAlso marketGroup.Name <> "Caldari" AndAlso _
                       marketGroup.Name <> "Gallente" AndAlso marketGroup.Name <> "Minmatar" AndAlso _
                       marketGroup.Name <> "Pirate Faction" And marketGroup.Name <> "Navy Faction" AndAlso
                       marketGroup.Name <> "ORE") Then
                        ' Market group entries carry only the group id and name; their TypeId is
                        ' not set here.
                        _zkbFilterEntitiesSource.Add(New ZkbFilterEntity _
                                                         With _
                                                         {
                                                             .EntityType = ZkbFilterEntityTypes.MarketGroup,
                                                             .MarketGroupId = marketGroup.MarketGroupId,
                                                             .MarketGroupName = marketGroup.Name
                                                         })
                    End If
                Next


                'Get all structures
                For Each structureType As ProductType In _
                    core.Browser.FindProductsBelongingToMarketGroup({marketGroupStructures.MarketGroupId},
                                                                    MarketGroupItemsFilter.Items, Nothing)

                    ' Each product type that FindProductsBelongingToMarketGroup returns for the
                    ' structure root with the Items filter becomes a Structure entity.
                    _zkbFilterEntitiesSource.Add(New ZkbFilterEntity _
                                                     With _
                                                     {
                                                         .EntityType = ZkbFilterEntityTypes.Structure,
                                                         .TypeId = structureType.TypeId,
                                                         .ProductTypeName = structureType.Name
                                                     })
                Next

                'Get all ships
                For Each ship As ProductType In _
                    core.Browser.FindProductsBelongingToMarketGroup({marketGroupShips.MarketGroupId},
                                                                    MarketGroupItemsFilter.Items, Nothing)

                    ' Ship entities are gathered the same way from the ship root.
                    _zkbFilterEntitiesSource.Add(New ZkbFilterEntity _
                                                     With _
                                                     {
                                                         .EntityType = ZkbFilterEntityTypes.Ship,
                                                         .TypeId = ship.TypeId,
                                                         .ProductTypeName = ship.Name
                                                     })
                Next
                ' Capsules are looked up by exact name and added as Ship entities. The second
                ' lookup reuses the same variable, and each lookup adds an entry only when it
                ' succeeds.
                Dim capsule As ProductType = Nothing
                If core.Browser.TryFindProductTypeByName("Capsule", capsule) Then _
                    _zkbFilterEntitiesSource.Add(New ZkbFilterEntity _
                                                     With _
                                                     {
                                                         .EntityType = ZkbFilterEntityTypes.Ship,
                                                         .TypeId = capsule.TypeId,
                                                         .ProductTypeName = capsule.Name
                                                     })
                If core.Browser.TryFindProductTypeByName("Capsule - Genolution 'Auroral' 197-variant", capsule) Then _
                    _zkbFilterEntitiesSource.Add(New ZkbFilterEntity _
                                                     With _
                                                     {
                                                         .EntityType = ZkbFilterEntityTypes.Ship,
                                                         .TypeId = capsule.TypeId,
                                                         .ProductTypeName = capsule.Name
                                                     })
            End If


            ' Both Zkb views wrap the same source and sort by Name, each with its own filter.
            _zkbGroupsView = New ListCollectionView(_zkbFilterEntitiesSource)
            ZkbGroupsView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            ' The first argument is left out, so inclusiveFilter is Nothing and the predicate
            ' rejects every item. The groups list stays empty until SetZkbGroupFilter supplies
            ' text, for example "allEnt" to list every group.
            ZkbGroupsView.Filter = ZkbEntityFilter(, ZkbFilterEntityTypes.MarketGroup)
            ' Raised because ZkbGroupsView is read-only and its view exists only from this point
            ' on.
            OnPropertyChanged("ZkbGroupsView")

            _zkbEntitiesView = New ListCollectionView(_zkbFilterEntitiesSource)
            ZkbEntitiesView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            ' The Entity type makes the predicate accept ships and structures, so market groups do
            ' not appear in this view.
            ZkbEntitiesView.Filter = ZkbEntityFilter(, ZkbFilterEntityTypes.Entity)
            OnPropertyChanged("ZkbEntitiesView")

            'Update language collection
            For Each langFile As ResourceFile In lang.Resources
                ' Each resource file name is added once; names already present, such as the two
                ' seeded cultures, are skipped.
                If Not _languages.Contains(langFile.Name) Then _
                    _languages.Add(langFile.Name)
            Next

            'Keep the current language
            If _currentLanguage IsNot Nothing Then
                ' FirstOrDefault returns the saved name when it is in _languages and Nothing
                ' otherwise. The field is set directly, so only OnPropertyChanged fires here, not
                ' LanguageChanged.
                _currentLanguage = _languages.FirstOrDefault(Function(x) x = _currentLanguage)
                ' If the saved name was not found, the statement after this block assigns "en-US"
                ' through the property, which raises LanguageChanged. For example, a saved "de-DE"
                ' that the loader does not provide ends as "en-US", with Nothing reported as the
                ' old value.
                OnPropertyChanged("CurrentLanguage")
            End If
            'Reset the current language
            If _currentLanguage Is Nothing Then CurrentLanguage = _languages.FirstOrDefault(Function(x) x = "en-US")

            'Keep the current intelfiltertype
            If _currentSystemIntelCollectionFilterType IsNot Nothing Then
                ' Same check for the intel filter type. A saved label not in
                ' _systemIntelCollectionFilterTypes becomes Nothing here, and the following
                ' statement sets "Radar" through the property, raising
                ' SystemIntelCollectionFilterTypeChanged and RefreshSystemIntelCollection.
                _currentSystemIntelCollectionFilterType =
                    _systemIntelCollectionFilterTypes.FirstOrDefault(Function(x) x = _currentSystemIntelCollectionFilterType)
                ' Raised even when the saved label was kept, so bound selectors read it again.
                OnPropertyChanged("CurrentSystemIntelCollectionFilterType")
            End If
            'Reset the current intelfiltertype
            If _currentSystemIntelCollectionFilterType Is Nothing Then _
                CurrentSystemIntelCollectionFilterType = _systemIntelCollectionFilterTypes.FirstOrDefault(Function(x) x = "Radar")

            'Add all ships to a collection
            For Each type As ProductType In core.ProductTypes
                ' Only types whose group category is named "Ship" and that have a market group are
                ' added. AndAlso stops early, so type.MarketGroup.Name is not read for a type
                ' without a market group.
                If type.Group.Category.Name = "Ship" AndAlso type.MarketGroup IsNot Nothing Then _
                    _ships.Add(New IntelShip(type.Name, type.TypeId, type.MarketGroupId, type.MarketGroup.Name))
            Next

            'Add audioradii
            For radius As UInteger = 0 To ApplicationConstants.AudioRadii
                ' The loop runs from 0 to ApplicationConstants.AudioRadii inclusive, so a bound of
                ' 3 covers radii 0, 1, 2 and 3. The value is copied into a local so the lambda
                ' below does not capture the loop variable.
                Dim radius1 As UInteger = radius
                ' Lookup is by Radius value. If the loaded list holds two entries for one radius,
                ' only the first is checked and the other is left as loaded.
                Dim radiusResult = _audioRadii.FirstOrDefault(Function(x) x.Radius = radius1)
                ' A missing radius gets a default configuration, so after this loop every radius
                ' in the range has an entry.
                If radiusResult Is Nothing Then
                    'couldn't locate the radius config, create a new one
                    _audioRadii.Add(New AudioRadius(radius))
                ElseIf radiusResult.CurrentVoice IsNot Nothing Then
                    'Matching radius config found, check if voice still exists
                    Dim voice As AudioVoice = _
                            audio.Voices.FirstOrDefault(Function(x) x.Name.ToLowerInvariant() = _
                                                                    radiusResult.CurrentVoice.Name.ToLowerInvariant())
                    ' Voices are matched by lower-cased name, so a saved voice is re-bound to the
                    ' audio manager's object even if its capitalisation differs.
                    If voice IsNot Nothing Then
                        radiusResult.CurrentVoice = voice
                    Else
                        ' A voice the audio manager no longer offers is cleared, so the radius is
                        ' left with no voice instead of a saved one that cannot be played.
                        radiusResult.CurrentVoice = Nothing
                    End If
                End If
            Next

            'Create general audio notification settings when missing, gather current voice when there
            If _generalAudio Is Nothing Then
                ' Goes through the property so the new object is announced. Its radius comes from
                ' ApplicationConstants.AudioRattingRadius.
                GeneralAudioNotificationSettings = New AudioRadius(ApplicationConstants.AudioRattingRadius)
            ElseIf _generalAudio.CurrentVoice IsNot Nothing Then
                ' Same lower-cased name match as for the radii. A voice no longer offered by the
                ' audio manager becomes Nothing.
                Dim voiceResult As AudioVoice = _
                        audio.Voices.FirstOrDefault(Function(x) x.Name.ToLowerInvariant() = _
                                                                _generalAudio.CurrentVoice.Name.ToLowerInvariant())
                If voiceResult IsNot Nothing Then
                    _generalAudio.CurrentVoice = voiceResult
                Else
                    _generalAudio.CurrentVoice = Nothing
                End If
            End If

            ' The two sort flags may not both be True. If they are, SortOnLastActivity is turned
            ' off through its setter, which raises ResetSortSystemIntelCollection.
            If _sortOnActivity AndAlso _sortOnLastActivity Then SortOnLastActivity = False

            ' Raised last, after every collection and view exists and the saved choices have been
            ' checked, with Nothing as the event data.
            RaiseEvent InitializationComplete(Me, Nothing)
        End Sub


        Public Property UseLohCompaction As Boolean
            Set(value As Boolean)
                ' Passed to the inherited SetProperty; no typed event is raised for this setting.
                SetProperty(_useLohCompaction, value)
            End Set
            Get
                Return _useLohCompaction
            End Get
        End Property

        Public Property DisableHardwareAcceleration As Boolean
            Set(value As Boolean)
                SetProperty(_disableHardwareAcceleration, value)
                ' Sets the WPF render mode for the whole process on every assignment, even an
                ' unchanged one, and also when the XML loader assigns the property. A saved True
                ' therefore switches the process to software rendering as soon as the settings
                ' load.
                If value Then
                    RenderOptions.ProcessRenderMode = RenderMode.SoftwareOnly
                Else
                    ' RenderMode.Default lets WPF use hardware rendering where it is available.
                    RenderOptions.ProcessRenderMode = RenderMode.Default
                End If
            End Set

            Get
                Return _disableHardwareAcceleration
            End Get
        End Property

        ''' <summary>
        '''     When set to true, this will disable the single instance limitation on the application
        ''' </summary>
        Public Property AllowMultipleInstances As Boolean
            Get
                Return _allowMultipleInstances
            End Get
            Set(value As Boolean)
                ' Leaving early on an unchanged value keeps AllowMultipleInstancesChanged from
                ' firing for assignments that change nothing, such as the loader writing the
                ' default.
                If _allowMultipleInstances = value Then Exit Property

                ' The previous value is captured before the field is overwritten, so the event
                ' arguments carry both old and new.
                Dim oldval As Boolean = _allowMultipleInstances

                _allowMultipleInstances = value
                OnPropertyChanged("AllowMultipleInstances")
                ' The typed event is raised after OnPropertyChanged.
                RaiseEvent AllowMultipleInstancesChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldval, value))
            End Set
        End Property

        ''' <summary>
        '''     Key indicator to notify the application he should enter debug mode
        ''' </summary>
        Public Property DebugMode As Boolean
            Get
                Return _debugMode
            End Get
            Set(value As Boolean)
                ' Same guard as AllowMultipleInstances. Because of ShouldSerializeDebugMode, this
                ' setter is called during loading only when the file holds True.
                If _debugMode = value Then Exit Property

                Dim oldval As Boolean = _debugMode

                _debugMode = value
                OnPropertyChanged("DebugMode")
                ' Carries old and new values; this is the event that reports entering or leaving
                ' debug mode.
                RaiseEvent DebugModeChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldval, value))
            End Set
        End Property

        ''' <summary>
        '''     When set to true, the config file will be overwritten upon close of the application
        ''' </summary>
        Public Property SaveOnClose As Boolean
            Get
                Return _saveOnClose
            End Get
            Set(value As Boolean)
                ' During loading, SaveOnCloseChanged is raised only when the stored value differs
                ' from the False default.
                If _saveOnClose = value Then Exit Property

                Dim oldval As Boolean = _saveOnClose

                _saveOnClose = value
                OnPropertyChanged("SaveOnClose")
                RaiseEvent SaveOnCloseChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldval, value))
            End Set
        End Property

        ''' <summary>
        '''     Serializer helper
        ''' </summary>
        ''' <returns>Serialize or don't serialize</returns>
        Public Function ShouldSerializeDebugMode() As Boolean
            ' XmlSerializer looks for ShouldSerializeDebugMode by naming convention and writes
            ' DebugMode only when it returns True. A False value is left out of the file and comes
            ' back as the field default.
            Return _debugMode
        End Function

        ''' <summary>
        '''     When set to true, the application will check with github to determine if it's a development build of our own
        '''     branch,
        '''     in that case it will warn the users that they're not using the 'stable' build.
        ''' </summary>
        Public Property CheckDevBuild As Boolean
            Get
                Return _checkDevBuild
            End Get
            Set(value As Boolean)
                ' Only OnPropertyChanged fires; unlike DebugMode, this setting has no typed change
                ' event.
                If _checkDevBuild <> value Then
                    _checkDevBuild = value
                    OnPropertyChanged("CheckDevBuild")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Serializer helper
        ''' </summary>
        ''' <returns>Serialize or don't serialize</returns>
        Public Function ShouldSerializeCheckDevBuild() As Boolean
            ' Same ShouldSerialize convention: CheckDevBuild appears in the XML only while it is
            ' True.
            Return _checkDevBuild
        End Function

        ''' <summary>
        '''     When set to true, the application will remove the pdb file before starting up.
        '''     This is a trick that allows user to download a new version of the application when a mal instance of the
        '''     application is still running in the background.
        ''' </summary>
        Public Property RemovePdb As Boolean
            Get
                Return _removePdb
            End Get
            Set(value As Boolean)
                ' Guarded setter with no typed event.
                If _removePdb <> value Then
                    _removePdb = value
                    OnPropertyChanged("RemovePdb")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Serializer helper
        ''' </summary>
        ''' <returns>Serialize or don't serialize</returns>
        Public Function ShouldSerializeRemovePdb() As Boolean
            ' RemovePdb is written to the XML only while it is True.
            Return _removePdb
        End Function

        Public Property IsLoggingEnabled As Boolean
            Get
                Return _isLoggingEnabled
            End Get
            Set(value As Boolean)
                ' The change event for this property is named LoggingStateChanged, not after the
                ' property.
                If _isLoggingEnabled = value Then Exit Property

                Dim oldval As Boolean = _isLoggingEnabled

                _isLoggingEnabled = value
                OnPropertyChanged("IsLoggingEnabled")
                RaiseEvent LoggingStateChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldval, value))
            End Set
        End Property

        ''' <summary>
        '''     Our logging location for the live log stream, previously 'chatLogDirectory'
        ''' </summary>
        Public Property ChatLogsDirectory As String
            Get
                Return _chatLogsDirectory
            End Get
            Set(value As String)
                ' Visual Basic string comparison treats Nothing and an empty string as equal, so
                ' switching between those two raises nothing. Any other change raises
                ' ChatLogDirectoryChanged with the previous path.
                If _chatLogsDirectory <> value Then
                    Dim oldVal As String = _chatLogsDirectory

                    _chatLogsDirectory = value
                    OnPropertyChanged("ChatLogsDirectory")
                    RaiseEvent ChatLogDirectoryChanged(Me, New PropertyChangedExtEventArgs(Of String)(oldVal, value))
                End If
            End Set
        End Property


        ''' <summary>
        '''     The location of the eve gamelogs
        ''' </summary>
        Public Property GameLogsDirectory As String
            Get
                Return _gameLogsDirectory
            End Get
            Set(value As String)
                ' Same rule as ChatLogsDirectory; the old path is captured before assignment for
                ' the event.
                If _gameLogsDirectory <> value Then
                    Dim oldVal As String = _gameLogsDirectory
                    _gameLogsDirectory = value
                    OnPropertyChanged("GameLogsDirectory")
                    RaiseEvent GameLogDirectoryChanged(Me, New PropertyChangedExtEventArgs(Of String)(oldVal, value))
                End If
            End Set
        End Property

        ''' <summary>
        '''     The available languages of the application
        ''' </summary>
        <XmlIgnore>
        Public Property Languages As SortedObservableCollection(Of String)
            Get
                Return _languages
            End Get
            Set(value As SortedObservableCollection(Of String))
                ' Compared by reference, so assigning a different collection with the same
                ' contents still notifies. Changes made inside the current collection do not pass
                ' through here.
                If _languages IsNot value Then
                    _languages = value
                    OnPropertyChanged("Languages")
                End If
            End Set
        End Property

        ''' <summary>
        '''     The used language of the application
        ''' </summary>
        Public Property CurrentLanguage As String
            Get
                Return _currentLanguage
            End Get
            Set(value As String)
                ' Nothing and "" count as equal here too. The fallback in InitializeUserSettings
                ' depends on Nothing differing from "en-US", so that its assignment does notify.
                If _currentLanguage <> value Then
                    Dim oldVal As String = _currentLanguage

                    _currentLanguage = value
                    OnPropertyChanged("CurrentLanguage")
                    'InternalPropertyChanged makes sure the dict explorer gets refreshed
                    InternalPropertyChanged("CurrentLanguage")
                    ' LanguageChanged is the last of the three notifications, after
                    ' OnPropertyChanged and InternalPropertyChanged.
                    RaiseEvent LanguageChanged(Me, New PropertyChangedExtEventArgs(Of String)(oldVal, value))
                End If
            End Set
        End Property

        ''' <summary>
        '''     Boolean indicator, xml does not react to bool?... so we needed our own!
        ''' </summary>
        Public Property RunOnStartUp As Boolean
            Get
                Return _runOnStartUp
            End Get
            Set(value As Boolean)
                ' Guarded setter raising RunOnStartUpChanged with old and new values.
                If _runOnStartUp <> value Then
                    Dim oldVal As Boolean = _runOnStartUp
                    _runOnStartUp = value
                    OnPropertyChanged("RunOnStartUp")
                    RaiseEvent RunOnStartUpChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldVal, value))
                End If
            End Set
        End Property

        ''' <summary>
        '''     Boolean indicator, xml does not react to bool?... so we needed our own!
        ''' </summary>
        Public Property RunOnStartUpAll As Boolean
            Get
                Return _runOnStartUpAll
            End Get
            Set(value As Boolean)
                ' Same pattern for the second start-up flag, with its own event.
                If _runOnStartUpAll <> value Then
                    Dim oldVal As Boolean = _runOnStartUpAll
                    _runOnStartUpAll = value
                    OnPropertyChanged("RunOnStartUpAll")
                    RaiseEvent RunOnStartUpAllChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldVal, value))
                End If
            End Set
        End Property

        ''' <summary>
        '''     All the systems that can be used in the application
        ''' </summary>
        <XmlIgnore>
        Public Property Systems As SortedItemChangedObservableCollection(Of IntelSolarSystem)
            Get
                Return _systems
            End Get
            Set(value As SortedItemChangedObservableCollection(Of IntelSolarSystem))
                ' Replacing the collection does not re-point HomeSystemView or ParseSystemsView.
                ' They keep wrapping the instance that existed when InitializeUserSettings ran.
                If _systems IsNot value Then
                    _systems = value
                    OnPropertyChanged("Systems")
                End If
            End Set
        End Property

        <XmlIgnore>
        Public Property Regions As ObservableCollection(Of String)
            Get
                Return _regions
            End Get
            Set(value As ObservableCollection(Of String))
                ' Reference comparison, like the other collection properties.
                If _regions IsNot value Then
                    _regions = value
                    OnPropertyChanged("Regions")
                End If
            End Set
        End Property

        <XmlIgnore>
        Public Property Structures As ObservableCollection(Of StructureInfo)
            Set(value As ObservableCollection(Of StructureInfo))
                ' Structures goes through the inherited SetProperty instead of the explicit
                ' reference check used by Systems and Regions.
                SetProperty(_structures, value)
            End Set
            Get
                Return _structures
            End Get
        End Property

        ''' <summary>
        '''     The possible system to set as homesystem
        ''' </summary>
        <XmlIgnore>
        Public ReadOnly Property HomeSystemView As CollectionView
            Get
                ' Nothing until InitializeUserSettings runs. Bindings made earlier pick up the
                ' view through the later OnPropertyChanged("HomeSystemView").
                Return _homeSystemView
            End Get
        End Property

        <XmlIgnore>
        Public ReadOnly Property ParseSystemsView As CollectionView
            Get
                ' Same life cycle as HomeSystemView; its filter stays on the "parseSys" key.
                Return _parseSystemsView
            End Get
        End Property

        ''' <summary>
        '''     The available ships
        ''' </summary>
        <XmlIgnore>
        Public Property Ships As SortedObservableCollection(Of IntelShip)
            Get
                Return _ships
            End Get
            Set(value As SortedObservableCollection(Of IntelShip))
                ' Reference comparison, like the other collection properties.
                If _ships IsNot value Then
                    _ships = value
                    OnPropertyChanged("Ships")
                End If
            End Set
        End Property


        Public Property HomeSystem As IntelSolarSystem
            Get
                Return _homeSystem
            End Get
            Set(value As IntelSolarSystem)
                ' Reference equality: an IntelSolarSystem with the same name but a different
                ' instance counts as a change. This is what lets InitializeUserSettings swap the
                ' loaded object for the view item.
                If _homeSystem Is value Then Exit Property

                Dim oldVal As IntelSolarSystem = _homeSystem

                _homeSystem = value
                ' Clearing the home system while TravelMode is off turns TravelMode on first, so
                ' TravelModeChanged is raised before HomeSystemChanged.
                If _homeSystem Is Nothing AndAlso Not _travelMode Then TravelMode = True
                OnPropertyChanged("HomeSystem")
                ' The event arguments carry the previous and the new system; either may be
                ' Nothing.
                RaiseEvent HomeSystemChanged(Me, New PropertyChangedExtEventArgs(Of IntelSolarSystem)(oldVal, value))
            End Set
        End Property

        Public Property TravelMode As Boolean
            Get
                Return _travelMode
            End Get
            Set(value As Boolean)
                If _travelMode <> value Then
                    _travelMode = value
                    OnPropertyChanged("TravelMode")
                    ' The old value is taken as Not value. That is accurate because this branch
                    ' runs only when the value really changes.
                    RaiseEvent TravelModeChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(Not value, value))
                End If
            End Set
        End Property

        Public Property IncludeHighSec As Boolean
            Get
                Return _includeHighSec
            End Get
            Set(value As Boolean)
                ' Only the views are refreshed; no OnPropertyChanged is raised for IncludeHighSec.
                ' The predicates read the flag when the refresh evaluates them.
                If _includeHighSec <> value Then
                    _includeHighSec = value
                    RefreshSystemsViews()
                End If
            End Set
        End Property

        Public Property IncludeLowSec As Boolean
            Get
                Return _includeLowSec
            End Get
            Set(value As Boolean)
                If _includeLowSec <> value Then
                    _includeLowSec = value
                    ' Same refresh-only handling for low sec.
                    RefreshSystemsViews()
                End If
            End Set
        End Property

        Public Property IncludeNullSec As Boolean
            Get
                Return _includeNullSec
            End Get
            Set(value As Boolean)
                If _includeNullSec <> value Then
                    _includeNullSec = value
                    ' Same refresh-only handling for null sec.
                    RefreshSystemsViews()
                End If
            End Set
        End Property


        Public Sub SetSystemsFilter(inclusiveFilter As String)
            ' Only HomeSystemView gets the new predicate; ParseSystemsView keeps its "parseSys"
            ' filter. Assigning CollectionView.Filter makes the view re-evaluate its items.
            ' HomeSystemView is Nothing before InitializeUserSettings, so calling this earlier
            ' fails.
            HomeSystemView.Filter = SystemsFilter(inclusiveFilter)
        End Sub

        ''' <summary>
        ''' Builds a predicate that captures inclusiveFilter and reads the Include flags each time
        ''' it runs. Example: with the text "ab" and low sec included, a low-sec system named "Xab"
        ''' passes, while a high-sec "Xab" fails unless IncludeHighSec is on.
        ''' </summary>
        Public Function SystemsFilter(Optional inclusiveFilter As String = Nothing) As Predicate(Of Object)
            Return _
                New Predicate(Of Object)(Function(item As IntelSolarSystem)
                                             ' Nothing, empty or whitespace text rejects every
                                             ' system, which is why HomeSystemView starts empty.
                                             If String.IsNullOrWhiteSpace(inclusiveFilter) _
                                             Then Return False


                                             ' The "allSys" key passes every item before the
                                             ' security check, ignoring the Include flags.
                                             If inclusiveFilter = "allSys" Then Return True

                                             ' Security classes other than the three listed fall
                                             ' through the Select and reach the final False.
                                             Select Case item.SecurityStatus
                                                 Case SecurityStatuses.HighSec
                                                     If IncludeHighSec Then
                                                         ' The "parseSys" key accepts any system of an
                                                         ' included class without matching the name.
                                                         If inclusiveFilter = "parseSys" Then Return True
                                                         ' Case-insensitive substring match: both sides are
                                                         ' lower-cased, so the text "AB" matches a system
                                                         ' named "xab".
                                                         Return item.Name.ToLower().Contains(inclusiveFilter.ToLower())
                                                     End If
                                                 Case SecurityStatuses.LowSec
                                                     If IncludeLowSec Then
                                                         If inclusiveFilter = "parseSys" Then Return True
                                                         Return item.Name.ToLower().Contains(inclusiveFilter.ToLower())
                                                     End If
                                                 Case SecurityStatuses.NullSec
                                                     If IncludeNullSec Then
                                                         If inclusiveFilter = "parseSys" Then Return True
                                                         Return item.Name.ToLower().Contains(inclusiveFilter.ToLower())
                                                     End If
                                             End Select

                                             ' Also reached when a class is excluded, because that
                                             ' Case body leaves the If without returning.
                                             Return False
                                         End Function)
        End Function

        Private Sub RefreshSystemsViews()
            ' The views are Nothing before InitializeUserSettings, while the XML loader may
            ' already be setting the Include flags; these checks cover that case.
            If _homeSystemView IsNot Nothing Then _
                _homeSystemView.Refresh()

            If _parseSystemsView IsNot Nothing Then _
                _parseSystemsView.Refresh()
        End Sub

        ''' <summary>
        '''     Ship identifiers allow the users to add custom identifiers to the ship composition line
        ''' </summary>
        Public Property ExtraShipIdentifiers As String
            Get
                Return _extraShipIdentifiers
            End Get
            Set(value As String)
                If _extraShipIdentifiers <> value Then
                    _extraShipIdentifiers = value
                    OnPropertyChanged("ExtraShipIdentifiers")
                End If
            End Set
        End Property

        Public ReadOnly Property ExtraShipIdentifiersList As IReadOnlyList(Of IntelShip)
            Get
                ' Rebuilt from the current text on every read. Empty pieces between two adjacent
                ' semicolons are dropped by RemoveEmptyEntries.
                Dim tmpList = _extraShipIdentifiers.Split(New String() {";"},
                                                          StringSplitOptions.RemoveEmptyEntries)
                Dim result As New List(Of IntelShip)
                For Each item In tmpList
                    ' A piece made only of spaces, as in "a; ;b", survives RemoveEmptyEntries and
                    ' is skipped here.
                    If String.IsNullOrWhiteSpace(item) Then Continue For
                    ' Each piece is trimmed, passed through ApplicationConstants.ToProper and
                    ' wrapped in a new IntelShip, so each read returns new objects.
                    result.Add(New IntelShip(ApplicationConstants.ToProper(item.Trim)))
                Next
                ' The list is returned through IReadOnlyList, so callers cannot add to it, and
                ' changes belong in the text property.
                Return result
            End Get
        End Property

        ''' <summary>
        '''     Garbage identifiers will not trigger a message update when they're the only thing we add on a known intel object
        ''' </summary>
        Public Property GarbageIdentifiers As String
            Get
                Return _garbageIdentifiers
            End Get
            Set(value As String)
                If _garbageIdentifiers <> value Then
                    _garbageIdentifiers = value
                    OnPropertyChanged("GarbageIdentifiers")
                End If
            End Set
        End Property

        Public ReadOnly Property GarbageIdentifiersList As IReadOnlyList(Of String)
            Get
                ' Same parsing as ExtraShipIdentifiersList, but it returns plain strings; the
                ' default text gives 36 entries.
                Dim tmpList = _garbageIdentifiers.Split(New String() {";"},
                                                        StringSplitOptions.RemoveEmptyEntries)
                Dim result As New List(Of String)
                For Each item In tmpList
                    If String.IsNullOrWhiteSpace(item) Then Continue For
                    ' Trim removes the space that follows each semicolon in the default text
                    ' before ToProper runs.
                    result.Add(ApplicationConstants.ToProper(item.Trim))
                Next
                Return result
            End Get
        End Property

        ''' <summary>
        '''     Radar setting should the window be on top or not?
        ''' </summary>
        Public Property RadarTopMost As Boolean
            Get
                Return _radarTopMost
            End Get
            Set(value As Boolean)
                ' Guarded setter; RadarTopMostChanged carries old and new values.
                If _radarTopMost <> value Then
                    Dim oldval As Boolean = _radarTopMost
                    _radarTopMost = value
                    OnPropertyChanged("RadarTopMost")
                    RaiseEvent RadarTopMostChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldval, value))
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting should the window have a titlebar
        ''' </summary>
        Public Property RadarHideTitleBar As Boolean
            Get
                Return _radarHideTitleBar
            End Get
            Set(value As Boolean)
                ' Only OnPropertyChanged is raised, so anything that reacts to the title bar
                ' setting has to watch property changes.
                If _radarHideTitleBar <> value Then
                    _radarHideTitleBar = value
                    OnPropertyChanged("RadarHideTitleBar")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting how transparent we're allowed to make the window
        ''' </summary>
        Public Property RadarOpacity As Double
            Get
                Return _radarOpacity
            End Get
            Set(value As Double)
                ' Exact Double comparison: any difference, however small, counts as a change. No
                ' clamping.
                If _radarOpacity <> value Then
                    _radarOpacity = value
                    OnPropertyChanged("RadarOpacity")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting should the window be resizable
        ''' </summary>
        Public Property RadarResizeEnabled As Boolean
            Get
                Return _radarResizeEnabled
            End Get
            Set(value As Boolean)
                If _radarResizeEnabled <> value Then
                    Dim oldval As Boolean = _radarResizeEnabled
                    ' RadarResizeEnabledChanged follows OnPropertyChanged, with the old value
                    ' captured first.
                    _radarResizeEnabled = value
                    OnPropertyChanged("RadarResizeEnabled")
                    RaiseEvent RadarResizeEnabledChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldval, value))
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting should the radar settings be visible
        ''' </summary>
        Public Property RadarSettingsVisibile As Boolean
            Get
                Return _radarSettingsVisibile
            End Get
            Set(value As Boolean)
                ' The three visibility flags share RadarOnRadarSettingsChanged with Nothing as its
                ' data. A listener cannot tell which one changed and has to read all three again.
                If _radarSettingsVisibile <> value Then
                    _radarSettingsVisibile = value
                    OnPropertyChanged("RadarSettingsVisibile")
                    RaiseEvent RadarOnRadarSettingsChanged(Me, Nothing)
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting should the active listener be visible
        ''' </summary>
        Public Property RadarActiveListenerVisibile As Boolean
            Get
                Return _radarActiveListenerVisibile
            End Get
            Set(value As Boolean)
                If _radarActiveListenerVisibile <> value Then
                    _radarActiveListenerVisibile = value
                    OnPropertyChanged("RadarActiveListenerVisibile")
                    RaiseEvent RadarOnRadarSettingsChanged(Me, Nothing)
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting should the render mode be visible
        ''' </summary>
        Public Property RadarRenderModeVisibile As Boolean
            Get
                Return _radarRenderModeVisibile
            End Get
            Set(value As Boolean)
                If _radarRenderModeVisibile <> value Then
                    _radarRenderModeVisibile = value
                    OnPropertyChanged("RadarRenderModeVisibile")
                    RaiseEvent RadarOnRadarSettingsChanged(Me, Nothing)
                End If
            End Set
        End Property

        ''' <summary>
        '''     Should the radar draw the connection lines
        ''' </summary>
        Public Property ShowConnectedSystemsLines As Boolean
            Get
                Return _showConnectedSystemsLines
            End Get
            Set(value As Boolean)
                If _showConnectedSystemsLines <> value Then
                    Dim oldval As Boolean = _showConnectedSystemsLines
                    _showConnectedSystemsLines = value
                    OnPropertyChanged("ShowConnectedSystemsLines")
                    ' Both line settings raise ShowConnectedSystemLinesChanged. The Boolean values
                    ' in the arguments do not say which setting they belong to.
                    RaiseEvent ShowConnectedSystemLinesChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldval, value))
                End If
            End Set
        End Property

        ''' <summary>
        '''     Should the radar draw the connection lines as arcs
        ''' </summary>
        Public Property ShowConnectedSystemsArcLines As Boolean
            Get
                Return _showConnectedSystemsArcLines
            End Get
            Set(value As Boolean)
                If _showConnectedSystemsArcLines <> value Then
                    Dim oldval As Boolean = _showConnectedSystemsArcLines
                    _showConnectedSystemsArcLines = value
                    OnPropertyChanged("ShowConnectedSystemsArcLines")
                    ' Same shared event as ShowConnectedSystemsLines, with this setting's old and
                    ' new values.
                    RaiseEvent ShowConnectedSystemLinesChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldval, value))
                End If
            End Set
        End Property

        ''' <summary>
        '''     Indicating if we should show the system label on the radar when Intel is rendered in the popupwindow
        ''' </summary>
        Public Property BlinkOnIntelRender As Boolean
            Get
                Return _blinkOnIntelRender
            End Get
            Set(value As Boolean)
                If _blinkOnIntelRender <> value Then
                    ' Display flag with no typed event.
                    _blinkOnIntelRender = value
                    OnPropertyChanged("BlinkOnIntelRender")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Indicating if we should show the radar when Intel is rendered in the popupwindow
        ''' </summary>
        Public Property ShowRadarOnIntelRender As Boolean
            Get
                Return _showRadarOnIntelRender
            End Get
            Set(value As Boolean)
                If _showRadarOnIntelRender <> value Then
                    _showRadarOnIntelRender = value
                    OnPropertyChanged("ShowRadarOnIntelRender")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting should the radar automatically hide when a listener is inactive
        ''' </summary>
        Public Property AutomaticallyHideRadar As Boolean
            Get
                Return _automaticallyHideRadar
            End Get
            Set(value As Boolean)
                If _automaticallyHideRadar <> value Then
                    _automaticallyHideRadar = value
                    OnPropertyChanged("AutomaticallyHideRadar")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting initial time to close the radar
        ''' </summary>
        Public Property TimeToCloseRadar As ULong
            Get
                Return _timeToCloseRadar
            End Get
            Set(value As ULong)
                ' The old value is kept so RadarAutoHideTimeChanged can report both; an unchanged
                ' value raises nothing.
                If _timeToCloseRadar <> value Then
                    Dim oldval As ULong = _timeToCloseRadar
                    _timeToCloseRadar = value
                    OnPropertyChanged("TimeToCloseRadar")
                    RaiseEvent RadarAutoHideTimeChanged(Me, New PropertyChangedExtEventArgs(Of ULong)(oldval, value))
                End If
            End Set
        End Property


        ''' <summary>
        '''     Indicating if we should ignore all of our own popups
        ''' </summary>
        Public Property IgnoreSelfPopUp As Boolean
            Get
                Return _ignoreSelfPopUp
            End Get
            Set(value As Boolean)
                If _ignoreSelfPopUp <> value Then
                    _ignoreSelfPopUp = value
                    OnPropertyChanged("IgnoreSelfPopUp")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting: The available representations
        ''' </summary>
        <XmlIgnore>
        Public Property RadarRepresentationsDictionary As Dictionary(Of RadarRepresentations, String)
            Get
                Return _radarRepresentationsDictionary
            End Get
            Set(value As Dictionary(Of RadarRepresentations, String))
                ' Compared by reference; not saved.
                If _radarRepresentationsDictionary IsNot value Then
                    _radarRepresentationsDictionary = value
                    OnPropertyChanged("RadarRepresentationsDictionary")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting: The current active representation
        ''' </summary>
        Public Property CurrentRadarRepresentation As RadarRepresentations
            Get
                Return _currentRadarRepresentation
            End Get
            Set(value As RadarRepresentations)
                ' Guarded; CurrentRadarRepresentation is saved while the dictionary is not.
                If _currentRadarRepresentation <> value Then
                    Dim oldVal As RadarRepresentations = _currentRadarRepresentation
                    _currentRadarRepresentation = value
                    OnPropertyChanged("CurrentRadarRepresentation")
                    'InternalPropertyChanged makes sure the dict explorer gets refreshed
                    InternalPropertyChanged("CurrentRadarRepresentation")
                    ' Raised after both property notifications, with old and new enum values.
                    RaiseEvent RadarRepresentationChanged(Me, _
                                                             New PropertyChangedExtEventArgs(Of RadarRepresentations) _
                                                                 (oldVal, value))
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting: How far do we go
        ''' </summary>
        Public Property RadarJumpRadius As UInteger
            Get
                Return _radarJumpRadius
            End Get
            Set(value As UInteger)
                ' No range check against RadarJumpRadii: a value of 12 is stored and reported even
                ' though the offered choices end at 8.
                If _radarJumpRadius <> value Then
                    _radarJumpRadius = value
                    OnPropertyChanged("RadarJumpRadius")
                    ' The event arguments carry only the new radius, read back from the field
                    ' after assignment.
                    RaiseEvent RadarJumpRadiusChanged(Me, New RadarJumpRadiusChangedEventArgs(_radarJumpRadius))
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting: should we use a fixed size for the nodes
        ''' </summary>
        Public Property RadarNodeFixedSize As Boolean
            Get
                Return _radarNodeFixedSize
            End Get
            Set(value As Boolean)
                If _radarNodeFixedSize <> value Then
                    ' RadarNodeFixedSize and RadarNodeSize share RadarFixedNodeChanged with no
                    ' data, so a listener reads both again.
                    _radarNodeFixedSize = value
                    OnPropertyChanged("RadarNodeFixedSize")
                    RaiseEvent RadarFixedNodeChanged(Me, Nothing)
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting: our fixed size
        ''' </summary>
        Public Property RadarNodeSize As Double
            Get
                Return _radarNodeSize
            End Get
            Set(value As Double)
                ' Exact Double comparison. Changing the size raises RadarFixedNodeChanged even
                ' while fixed size is off.
                If _radarNodeSize <> value Then
                    _radarNodeSize = value
                    OnPropertyChanged("RadarNodeSize")
                    RaiseEvent RadarFixedNodeChanged(Me, Nothing)
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting: our access range
        ''' </summary>
        <XmlIgnore>
        Public Property RadarJumpRadii As SortedObservableCollection(Of UInteger)
            Get
                Return _radarJumpRadii
            End Get
            Set(value As SortedObservableCollection(Of UInteger))
                ' Reference comparison; the list of choices is not saved.
                If _radarJumpRadii IsNot value Then
                    _radarJumpRadii = value
                    OnPropertyChanged("RadarJumpRadii")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting: The available radar render modes
        ''' </summary>
        <XmlIgnore>
        Public Property RadarRenderModesDictionary As Dictionary(Of RadarRenderModes, String)
            Get
                Return _radarRenderModesDictionary
            End Get
            Set(value As Dictionary(Of RadarRenderModes, String))
                If _radarRenderModesDictionary IsNot value Then
                    _radarRenderModesDictionary = value
                    OnPropertyChanged("RadarRenderModesDictionary")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Radar setting: The current radar render mode
        ''' </summary>
        Public Property CurrentRadarRenderMode As RadarRenderModes
            Get
                Return _currentRadarRenderMode
            End Get
            Set(value As RadarRenderModes)
                ' Guarded like the representation setter, with RadarRenderModeChanged raised last.
                If _currentRadarRenderMode <> value Then
                    Dim oldVal As RadarRenderModes = _currentRadarRenderMode
                    _currentRadarRenderMode = value
                    OnPropertyChanged("CurrentRadarRenderMode")
                    'InternalPropertyChanged makes sure the dict explorer gets refreshed
                    InternalPropertyChanged("CurrentRadarRenderMode")
                    RaiseEvent RadarRenderModeChanged(Me, _
                                                         New PropertyChangedExtEventArgs(Of RadarRenderModes) _
                                                             (oldVal, value))
                End If
            End Set
        End Property


        ''' <summary>
        '''     Tray popup setting, the opacity level
        ''' </summary>
        Public Property TrayPopupOpacity As Double
            Get
                Return _trayPopupOpacity
            End Get
            Set(value As Double)
                ' Exact Double comparison, no clamping.
                If _trayPopupOpacity <> value Then
                    _trayPopupOpacity = value
                    OnPropertyChanged("TrayPopupOpacity")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Notifications shall be silent
        ''' </summary>
        Public Property SilentMode As Boolean
            Get
                Return _silentMode
            End Get
            Set(value As Boolean)
                ' Plain guarded setter; no typed event.
                If _silentMode <> value Then
                    _silentMode = value
                    OnPropertyChanged("SilentMode")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Toggle null sec notifications on and off
        ''' </summary>
        Public Property RattingMode As Boolean
            Get
                Return _rattingMode
            End Get
            Set(value As Boolean)
                If _rattingMode <> value Then
                    _rattingMode = value
                    OnPropertyChanged("RattingMode")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Notification cd for ratting specific audio notifications
        ''' </summary>
        Public Property RattingNotificationCd As Integer
            Get
                Return _rattingNotificationCd
            End Get
            Set(value As Integer)
                ' No range check on the cooldown; zero or negative values are stored as given.
                If _rattingNotificationCd <> value Then
                    _rattingNotificationCd = value
                    OnPropertyChanged("RattingNotificationCd")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Notification specified for ratting
        ''' </summary>
        Public Property PlayRatSpecificNotification As Boolean
            Get
                Return _playRatSpecificNotification
            End Get
            Set(value As Boolean)
                If _playRatSpecificNotification <> value Then
                    _playRatSpecificNotification = value
                    OnPropertyChanged("PlayRatSpecificNotification")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Toggle afkratting check
        ''' </summary>
        Public Property AfkRattingCheck As Boolean
            Get
                Return _afkRattingCheck
            End Get
            Set(value As Boolean)
                If _afkRattingCheck <> value Then
                    _afkRattingCheck = value
                    OnPropertyChanged("AfkRattingCheck")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Notification cd for afk ratting audio notifications
        ''' </summary>
        Public Property RattingAfkNotification As Integer
            Get
                Return _rattingAfkNotification
            End Get
            Set(value As Integer)
                ' Same unchecked handling as the ratting cooldown.
                If _rattingAfkNotification <> value Then
                    _rattingAfkNotification = value
                    OnPropertyChanged("RattingAfkNotification")
                End If
            End Set
        End Property


        ''' <summary>
        '''     Notifications will not trigger features on self in a radius
        ''' </summary>
        Public Property IgnoreSelfAudio As Boolean
            Get
                Return _ignoreSelfAudio
            End Get
            Set(value As Boolean)
                If _ignoreSelfAudio <> value Then
                    _ignoreSelfAudio = value
                    OnPropertyChanged("IgnoreSelfAudio")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Notifications will try to vary their tts message for multiple npcs / alerts
        ''' </summary>
        Public Property VaryMessages As Boolean
            Get
                Return _varyMessages
            End Get
            Set(value As Boolean)
                If _varyMessages <> value Then
                    _varyMessages = value
                    OnPropertyChanged("VaryMessages")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Notifications will (try to) add shiptype to the message
        ''' </summary>
        Public Property ShipTypeSpecific As Boolean
            Get
                Return _shipTypeSpecific
            End Get
            Set(value As Boolean)
                If _shipTypeSpecific <> value Then
                    _shipTypeSpecific = value
                    OnPropertyChanged("ShipTypeSpecific")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Notifications will (try to) add fleetsize to the message
        ''' </summary>
        Public Property FleetSizeSpecific As Boolean
            Get
                Return _fleetSizeSpecific
            End Get
            Set(value As Boolean)
                If _fleetSizeSpecific <> value Then
                    _fleetSizeSpecific = value
                    OnPropertyChanged("FleetSizeSpecific")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Notifications will (try to) pronounce names used in the message instead of only using the ticker
        ''' </summary>
        Public Property PronounceNames As Boolean
            Get
                Return _pronounceNames
            End Get
            Set(value As Boolean)
                If _pronounceNames <> value Then
                    _pronounceNames = value
                    OnPropertyChanged("PronounceNames")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Notifications still get triggered even when system is not active
        ''' </summary>
        Public Property ClearNotification As Boolean
            Get
                Return _clearNotification
            End Get
            Set(value As Boolean)
                ' Early-exit form of the same guard; the result matches the If-block setters.
                If _clearNotification = value Then _
                    Exit Property
                _clearNotification = value
                OnPropertyChanged("ClearNotification")
            End Set
        End Property

        ''' <summary>
        '''     The volume level
        ''' </summary>
        Public Property AudioVolume As Double
            Get
                Return _audioVolume
            End Get
            Set(value As Double)
                ' No clamping. The event's new value is read back from the field and equals value.
                If _audioVolume <> value Then
                    Dim oldVal As Double = _audioVolume
                    _audioVolume = value
                    OnPropertyChanged("AudioVolume")
                    RaiseEvent AudioVolumeChanged(Me, New PropertyChangedExtEventArgs(Of Double)(oldVal, _audioVolume))
                End If
            End Set
        End Property

        <XmlIgnore>
        Public Property SoundNotificationDictionary As Dictionary(Of SoundNotificationTypes, String)
            Get
                Return _soundNotificationDictionary
            End Get
            Set(value As Dictionary(Of SoundNotificationTypes, String))
                ' DisableVoice assigns a new dictionary here, so the reference check passes and
                ' OnPropertyChanged fires.
                If _soundNotificationDictionary IsNot value Then
                    _soundNotificationDictionary = value
                    OnPropertyChanged("SoundNotificationDictionary")
                End If
            End Set
        End Property

        <XmlIgnore>
        Public Property SystemPingDictionary As Dictionary(Of SystemPings, String)
            Get
                Return _systemPingDictionary
            End Get
            Set(value As Dictionary(Of SystemPings, String))
                If _systemPingDictionary IsNot value Then
                    _systemPingDictionary = value
                    OnPropertyChanged("SystemPingDictionary")
                End If
            End Set
        End Property


        Public Property PreviewSystemPing As String
            Get
                Return _previewSystemPing
            End Get
            Set(value As String)
                ' Nothing and "" compare equal in this guard.
                If _previewSystemPing <> value Then
                    _previewSystemPing = value
                    OnPropertyChanged("PreviewSystemPing")
                End If
            End Set
        End Property

        Public Property AudioRadii As ObservableCollection(Of AudioRadius)
            Get
                Return _audioRadii
            End Get
            Set(value As ObservableCollection(Of AudioRadius))
                ' AudioRadii is saved, unlike the dictionaries. A list assigned after
                ' initialization does not get the voice re-binding done there.
                If _audioRadii IsNot value Then
                    _audioRadii = value
                    OnPropertyChanged("AudioRadii")
                End If
            End Set
        End Property

        Public Property GeneralAudioNotificationSettings As AudioRadius
            Get
                Return _generalAudio
            End Get
            Set(value As AudioRadius)
                ' Reference comparison. InitializeUserSettings uses this setter only when nothing
                ' was loaded; its voice update on a loaded object changes a member and does not
                ' notify here.
                If _generalAudio IsNot value Then
                    _generalAudio = value
                    OnPropertyChanged("GeneralAudioNotificationSettings")
                End If
            End Set
        End Property

        ''' <summary>
        '''     How long do we wait before we tts again in a multishot situation
        ''' </summary>
        Public Property DelayBetweenAudio As ULong
            Get
                Return _delayBetweenAudio
            End Get
            Set(value As ULong)
                ' ULong keeps the delay from being negative; no upper limit.
                If _delayBetweenAudio <> value Then
                    _delayBetweenAudio = value
                    OnPropertyChanged("DelayBetweenAudio")
                End If
            End Set
        End Property

        Public Sub DisableVoice()
            ' Replaces the notification choices with the three entries that need no voice, so a
            ' bound picker stops offering the voice kinds.
            SoundNotificationDictionary = _
                New Dictionary(Of SoundNotificationTypes, String) From
                {
                {SoundNotificationTypes.None, "None"},
                {SoundNotificationTypes.SystemPing, "System sound"},
                {SoundNotificationTypes.CustomAudio, "Custom audio file"}
                }

            For Each audioRad As AudioRadius In _audioRadii
                ' Skips radii whose notification is not one of the three voice kinds. For example,
                ' VoiceAndPing is reset to None, not reduced to SystemPing. Only the entries in
                ' _audioRadii are visited; GeneralAudioNotificationSettings is not changed here.
                If Not audioRad.CurrentSoundNotification = SoundNotificationTypes.Voice AndAlso
                   Not audioRad.CurrentSoundNotification = SoundNotificationTypes.VoiceAndAudio AndAlso _
                   Not audioRad.CurrentSoundNotification = SoundNotificationTypes.VoiceAndPing Then Continue For
                audioRad.CurrentSoundNotification = SoundNotificationTypes.None
            Next
        End Sub

        ''' <summary>
        '''     Observable collection containing selected groups  and ships
        ''' </summary>
        Public Property ZkbFilterEntities As SortedObservableCollection(Of ZkbFilterEntity)
            Get
                Return _zkbFilterEntities
            End Get
            Set(value As SortedObservableCollection(Of ZkbFilterEntity))
                ' Saved selection; reference comparison, as with the other collections.
                If _zkbFilterEntities IsNot value Then
                    _zkbFilterEntities = value
                    OnPropertyChanged("ZkbFilterEntities")
                End If
            End Set
        End Property

        <XmlIgnore>
        Public Property ZkbFilterEntitiesSource As ObservableCollection(Of ZkbFilterEntity)
            Get
                Return _zkbFilterEntitiesSource
            End Get
            Set(value As ObservableCollection(Of ZkbFilterEntity))
                ' Not saved. Replacing it does not re-point the Zkb views created from the
                ' original.
                If _zkbFilterEntitiesSource IsNot value Then
                    _zkbFilterEntitiesSource = value
                    OnPropertyChanged("ZkbFilterEntitiesSource")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Overview of the market groups
        ''' </summary>
        <XmlIgnore>
        Public ReadOnly Property ZkbGroupsView As CollectionView
            Get
                ' Nothing until InitializeUserSettings runs.
                Return _zkbGroupsView
            End Get
        End Property

        ''' <summary>
        '''     Overview of the ships and structures
        ''' </summary>
        <XmlIgnore>
        Public ReadOnly Property ZkbEntitiesView As CollectionView
            Get
                ' Nothing until InitializeUserSettings runs; it lists ships and structures only.
                Return _zkbEntitiesView
            End Get
        End Property

        ''' <summary>
        '''     Selected Entity
        ''' </summary>
        <XmlIgnore>
        Public Property CurrentZkbEntity As ZkbFilterEntity
            Set(value As ZkbFilterEntity)
                ' Set by the entity picker and set back to Nothing by AddCurrentZkbEntity after a
                ' successful add.
                SetProperty(_currentZkbEntity, value)
            End Set
            Get
                Return _currentZkbEntity
            End Get
        End Property


        ''' <summary>
        '''     Selected Group
        ''' </summary>
        <XmlIgnore>
        Public Property CurrentZkbGroup As ZkbFilterEntity
            Set(value As ZkbFilterEntity)
                ' Set by the group picker and set back to Nothing by AddCurrentZkbGroup after a
                ' successful add.
                SetProperty(_currentZkbGroup, value)
            End Set
            Get
                Return _currentZkbGroup
            End Get
        End Property

        Public Sub SetZkbGroupFilter(inclusiveFilter As String)
            ' Installs a new predicate for the groups view. "allEnt" lists every market group;
            ' other text does a case-insensitive name match. InitializeUserSettings must have
            ' created the view first.
            ZkbGroupsView.Filter = ZkbEntityFilter(inclusiveFilter, ZkbFilterEntityTypes.MarketGroup)
        End Sub

        Public Sub SetZkbEntityFilter(inclusiveFilter As String)
            ' Same for ships and structures in the entities view.
            ZkbEntitiesView.Filter = ZkbEntityFilter(inclusiveFilter, ZkbFilterEntityTypes.Entity)
        End Sub

        ''' <summary>
        ''' An entity is added only if no filter entry has the same TypeId. The current selection is
        ''' then cleared, which also clears the bound combo boxes.
        ''' </summary>
        Public Sub AddCurrentZkbEntity()
            ' The TypeId check runs against every entry in ZkbFilterEntities, group entries
            ' included. With nothing selected, the method does nothing.
            If CurrentZkbEntity IsNot Nothing _
                AndAlso ZkbFilterEntities.FirstOrDefault(Function(x) x.TypeId = CurrentZkbEntity.TypeId) Is Nothing Then
                ' ZkbFilterEntity is a reference type, so the object from the source list itself
                ' is added, and the picker and the saved list then share it.
                ZkbFilterEntities.Add(CurrentZkbEntity)
                CurrentZkbEntity = Nothing
            End If
        End Sub

        ''' <summary>
        ''' A group is added only if no filter entry has the same MarketGroupId. The current group
        ''' is then cleared, which also clears the bound combo boxes.
        ''' </summary>
        Public Sub AddCurrentZkbGroup()
            ' The duplicate check compares MarketGroupId across all entries, structure and ship
            ' entries included.
            If CurrentZkbGroup IsNot Nothing _
                AndAlso ZkbFilterEntities.FirstOrDefault(Function(x) x.MarketGroupId = CurrentZkbGroup.MarketGroupId) Is Nothing Then
                ZkbFilterEntities.Add(CurrentZkbGroup)
                CurrentZkbGroup = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Builds a predicate for the Zkb views that captures the text and the kind of entry to
        ''' show. Example: ("cap", Entity) accepts a ship named "Capsule" but rejects a market group
        ''' with the same name.
        ''' </summary>
        Public Function ZkbEntityFilter(Optional inclusiveFilter As String = Nothing,
                                        Optional inclusiveEntityType As ZkbFilterEntityTypes =
                                            ZkbFilterEntityTypes.Entity) As Predicate(Of Object)
            Return _
                New Predicate(Of Object)(Function(item As ZkbFilterEntity)
                                             ' No text means no match, which is why both Zkb views
                                             ' start empty.
                                             If String.IsNullOrWhiteSpace(inclusiveFilter) _
                                             Then Return False

                                             ' The "allEnt" key ignores names and accepts every
                                             ' item of the requested kind.
                                             If inclusiveFilter = "allEnt" Then
                                                 Select Case inclusiveEntityType
                                                     Case ZkbFilterEntityTypes.Entity
                                                         If item.EntityType = ZkbFilterEntityTypes.Ship OrElse _
                                                            item.EntityType = ZkbFilterEntityTypes.Structure Then
                                                             Return True
                                                         Else
                                                             Return False
                                                         End If
                                                     Case ZkbFilterEntityTypes.MarketGroup
                                                         If item.EntityType = ZkbFilterEntityTypes.MarketGroup Then
                                                             Return True
                                                         Else
                                                             Return False
                                                         End If
                                                 End Select
                                             End If

                                             ' Names are matched by a case-insensitive substring
                                             ' test on item.Name.
                                             Select Case inclusiveEntityType
                                                 Case ZkbFilterEntityTypes.Entity
                                                     If item.EntityType = ZkbFilterEntityTypes.Ship OrElse _
                                                        item.EntityType = ZkbFilterEntityTypes.Structure Then
                                                         Return item.Name.ToLower().Contains(inclusiveFilter.ToLower())
                                                     Else
                                                         Return False
                                                     End If

                                                 Case ZkbFilterEntityTypes.MarketGroup
                                                     If item.EntityType = ZkbFilterEntityTypes.MarketGroup Then
                                                         Return item.Name.ToLower().Contains(inclusiveFilter.ToLower())
                                                     Else
                                                         Return False
                                                     End If
                                             End Select

                                             ' Reached only for kinds other than Entity and
                                             ' MarketGroup. Passing Ship directly, for example,
                                             ' rejects every item.
                                             Return False
                                         End Function)
        End Function

        ''' <summary>
        '''     Toggle the clipboardmonitoring
        ''' </summary>
        Public Property ClipboardMonitoringEnabled As Boolean
            Set(value As Boolean)
                ' Passed to the inherited SetProperty with no typed event.
                SetProperty(_clipboardMonitoringEnabled, value)
            End Set
            Get
                Return _clipboardMonitoringEnabled
            End Get
        End Property


        ''' <summary>
        '''     Show the validated names after clipboard
        ''' </summary>
        Public Property ShowClipboardValidatedNames As Boolean
            Set(value As Boolean)
                SetProperty(_showClipboardValidatedNames, value)
            End Set
            Get
                Return _showClipboardValidatedNames
            End Get
        End Property

        ''' <summary>
        '''     Make the nis visible after a clipboard validation
        ''' </summary>
        Public Property MakeNisVisibleAfterValidation As Boolean
            Set(value As Boolean)
                SetProperty(_makeNisVisibleAfterValidation, value)
            End Set
            Get
                Return _makeNisVisibleAfterValidation
            End Get
        End Property

        Public Property NigsTopMost As Boolean
            Get
                Return _nigsTopMost
            End Get
            Set(value As Boolean)
                ' Guarded setter raising NigsTopMostChanged with old and new values.
                If _nigsTopMost <> value Then
                    Dim oldval As Boolean = _nigsTopMost
                    _nigsTopMost = value
                    OnPropertyChanged("NigsTopMost")
                    RaiseEvent NigsTopMostChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldval, value))
                End If
            End Set
        End Property

        Public Property NigsResizeEnabled As Boolean
            Get
                Return _nigsResizeEnabled
            End Get
            Set(value As Boolean)
                If _nigsResizeEnabled <> value Then
                    Dim oldval As Boolean = _nigsResizeEnabled
                    _nigsResizeEnabled = value
                    OnPropertyChanged("NigsResizeEnabled")
                    ' NigsResizeEnabledChanged carries old and new values, captured before
                    ' assignment.
                    RaiseEvent NigsResizeEnabledChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldval, value))
                End If
            End Set
        End Property

        Public Property NisShowHistory As Boolean
            Get
                Return _nisShowHistory
            End Get
            Set(value As Boolean)
                ' Nis display switch; only OnPropertyChanged on change.
                If _nisShowHistory <> value Then
                    _nisShowHistory = value
                    OnPropertyChanged("NisShowHistory")
                End If
            End Set
        End Property

        Public Property NisShowCharacterDetails As Boolean
            Get
                Return _nisShowCharacterDetails
            End Get
            Set(value As Boolean)
                If _nisShowCharacterDetails <> value Then
                    _nisShowCharacterDetails = value
                    OnPropertyChanged("NisShowCharacterDetails")
                End If
            End Set
        End Property

        Public Property NigsUseVerticalEnemyOverviewLayout As Boolean
            Get
                Return _nigsUseVerticalEnemyOverviewLayout
            End Get
            Set(value As Boolean)
                If _nigsUseVerticalEnemyOverviewLayout <> value Then
                    _nigsUseVerticalEnemyOverviewLayout = value
                    OnPropertyChanged("NigsUseVerticalEnemyOverviewLayout")
                End If
            End Set
        End Property

        Public Property NisShowKillsBeforeLosses As Boolean
            Get
                Return _nisShowKillsBeforeLosses
            End Get
            Set(value As Boolean)
                If _nisShowKillsBeforeLosses <> value Then
                    _nisShowKillsBeforeLosses = value
                    OnPropertyChanged("NisShowKillsBeforeLosses")
                End If
            End Set
        End Property


        Public Property NigsShowKills As Boolean
            Get
                Return _nigsShowKills
            End Get
            Set(value As Boolean)
                If _nigsShowKills <> value Then
                    _nigsShowKills = value
                    OnPropertyChanged("NigsShowKills")
                End If
            End Set
        End Property

        Public Property NigsShowLosses As Boolean
            Get
                Return _nigsShowLosses
            End Get
            Set(value As Boolean)
                If _nigsShowLosses <> value Then
                    _nigsShowLosses = value
                    OnPropertyChanged("NigsShowLosses")
                End If
            End Set
        End Property

        ''' <summary>
        '''     Display shiptype and progress bars instead of groups etc
        ''' </summary>
        Public Property NisShowCompactKillAndLossMails As Boolean
            Get
                Return _nisShowCompactKillAndLossMails
            End Get
            Set(value As Boolean)
                If _nisShowCompactKillAndLossMails <> value Then
                    Dim oldval As Boolean = _nisShowCompactKillAndLossMails
                    _nisShowCompactKillAndLossMails = value
                    OnPropertyChanged("NisShowCompactKillAndLossMails")
                    ' The new value is read back from the field after assignment.
                    RaiseEvent CompactKillMailsChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldval, _
                                                                                          _nisShowCompactKillAndLossMails))
                End If
            End Set
        End Property

        ''' <summary>
        '''     The triggers available to open up extended character information
        ''' </summary>
        <XmlIgnore>
        Public Property ExtendedInfoTriggersDictionary As Dictionary(Of PopupTriggers, String)
            Get
                Return _extendedInfoTriggersDictionary
            End Get
            Set(value As Dictionary(Of PopupTriggers, String))
                ' Reference comparison; not saved.
                If _extendedInfoTriggersDictionary IsNot value Then
                    _extendedInfoTriggersDictionary = value
                    OnPropertyChanged("ExtendedInfoTriggersDictionary")
                End If
            End Set
        End Property

        ''' <summary>
        '''     The current activated extended info trigger
        ''' </summary>
        Public Property CurrentPopupTrigger As PopupTriggers
            Get
                Return _currentPopupTrigger
            End Get
            Set(value As PopupTriggers)
                ' Saved choice; not checked against the dictionary keys.
                If _currentPopupTrigger <> value Then
                    _currentPopupTrigger = value
                    OnPropertyChanged("CurrentPopupTrigger")
                End If
            End Set
        End Property

        Public Property NigsOpacity As Double
            Get
                Return _nigsOpacity
            End Get
            Set(value As Double)
                ' Exact Double comparison, no clamping.
                If _nigsOpacity <> value Then
                    _nigsOpacity = value
                    OnPropertyChanged("NigsOpacity")
                End If
            End Set
        End Property

        Public Property NigsFollowOrigin As Boolean
            Get
                Return _nigsFollowOrigin
            End Get
            Set(value As Boolean)
                If _nigsFollowOrigin <> value Then
                    ' The old value is captured before assignment for NigsFollowOriginChanged.
                    Dim oldVal As Boolean = _nigsFollowOrigin
                    _nigsFollowOrigin = value
                    OnPropertyChanged("NigsFollowOrigin")
                    RaiseEvent NigsFollowOriginChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldVal, value))
                End If
            End Set
        End Property

        Public Property NigsLoadKills As Integer
            Get
                Return _nigsLoadKills
            End Get
            Set(value As Integer)
                ' No range check; zero or negative counts are stored as given.
                If _nigsLoadKills <> value Then
                    _nigsLoadKills = value
                    OnPropertyChanged("NigsLoadKills")
                End If
            End Set
        End Property

        Public Property NigsLoadLosses As Integer
            Get
                Return _nigsLoadLosses
            End Get
            Set(value As Integer)
                If _nigsLoadLosses <> value Then
                    _nigsLoadLosses = value
                    OnPropertyChanged("NigsLoadLosses")
                End If
            End Set
        End Property

        Public Property NigsKillMailsWithin As Integer
            Get
                Return _nigsKillMailsWithin
            End Get
            Set(value As Integer)
                ' Time window stored without validation.
                If _nigsKillMailsWithin <> value Then
                    _nigsKillMailsWithin = value
                    OnPropertyChanged("NigsKillMailsWithin")
                End If
            End Set
        End Property

        Public Property NigsKillsDetailsMaxHeight As Integer
            Get
                Return _nigsKillsDetailsMaxHeight
            End Get
            Set(value As Integer)
                ' Maximum heights stored without validation.
                If _nigsKillsDetailsMaxHeight <> value Then
                    _nigsKillsDetailsMaxHeight = value
                    OnPropertyChanged("NigsKillsDetailsMaxHeight")
                End If
            End Set
        End Property

        Public Property NigsLossesDetailsMaxHeight As Integer
            Get
                Return _nigsLossesDetailsMaxHeight
            End Get
            Set(value As Integer)
                If _nigsLossesDetailsMaxHeight <> value Then
                    _nigsLossesDetailsMaxHeight = value
                    OnPropertyChanged("NigsLossesDetailsMaxHeight")
                End If
            End Set
        End Property

        Public Property NigsAddNamesFromIntel As Boolean
            Get
                Return _nigsAddNamesFromIntel
            End Get
            Set(value As Boolean)
                If _nigsAddNamesFromIntel <> value Then
                    _nigsAddNamesFromIntel = value
                    OnPropertyChanged("NigsAddNamesFromIntel")
                End If
            End Set
        End Property

        Public Property NigsInitializeKnownNamesFromDb As Boolean
            Get
                Return _nigsInitializeKnownNamesFromDb
            End Get
            Set(value As Boolean)
                If _nigsInitializeKnownNamesFromDb <> value Then
                    _nigsInitializeKnownNamesFromDb = value
                    OnPropertyChanged("NigsInitializeKnownNamesFromDb")
                End If
            End Set
        End Property

        Public Property NigsKnownNamesExpiration As Integer
            Get
                Return _nigsKnownNamesExpiration
            End Get
            Set(value As Integer)
                ' Expiration values are stored as given; a change raises only OnPropertyChanged.
                If _nigsKnownNamesExpiration <> value Then
                    _nigsKnownNamesExpiration = value
                    OnPropertyChanged("NigsKnownNamesExpiration")
                End If
            End Set
        End Property

        Public Property NigsIntelExpiration As Integer
            Get
                Return _nigsIntelExpiration
            End Get
            Set(value As Integer)
                If _nigsIntelExpiration <> value Then
                    _nigsIntelExpiration = value
                    OnPropertyChanged("NigsIntelExpiration")
                End If
            End Set
        End Property

        Public Property NigsCharacterInfoExpiration As Integer
            Get
                Return _nigsCharacterInfoExpiration
            End Get
            Set(value As Integer)
                If _nigsCharacterInfoExpiration <> value Then
                    _nigsCharacterInfoExpiration = value
                    OnPropertyChanged("NigsCharacterInfoExpiration")
                End If
            End Set
        End Property

        <XmlIgnore>
        Public Property SystemIntelCollectionFilterTypes As ObservableCollection(Of String)
            Get
                Return _systemIntelCollectionFilterTypes
            End Get
            Set(value As ObservableCollection(Of String))
                ' Reference comparison; the label list is not saved.
                If _systemIntelCollectionFilterTypes IsNot value Then
                    _systemIntelCollectionFilterTypes = value
                    OnPropertyChanged("SystemIntelCollectionFilterTypes")
                End If
            End Set
        End Property

        Public Property CurrentSystemIntelCollectionFilterType As String
            Get
                Return _currentSystemIntelCollectionFilterType
            End Get
            Set(value As String)
                ' Nothing and "" compare equal. On a change, the typed event is raised first and
                ' RefreshSystemIntelCollection after it.
                If _currentSystemIntelCollectionFilterType <> value Then
                    Dim oldVal As String = _currentSystemIntelCollectionFilterType
                    _currentSystemIntelCollectionFilterType = value
                    OnPropertyChanged("CurrentSystemIntelCollectionFilterType")
                    RaiseEvent SystemIntelCollectionFilterTypeChanged(Me, _
                                                             New PropertyChangedExtEventArgs(Of String)(oldVal, _
                                                                                                        value))
                    RaiseEvent RefreshSystemIntelCollection(Me, Nothing)
                End If
            End Set
        End Property


        Public Property CurrentFilterStrCharacterName As String
            Get
                Return _currentFilterStrCharacterName
            End Get
            Set(value As String)
                If _currentFilterStrCharacterName <> value Then
                    _currentFilterStrCharacterName = value
                    OnPropertyChanged("CurrentFilterStrCharacterName")
                    ' Each change of a filter text raises RefreshSystemIntelCollection with no
                    ' data.
                    RaiseEvent RefreshSystemIntelCollection(Me, Nothing)
                End If
            End Set
        End Property

        Public Property CurrentFilterStrSystemName As String
            Get
                Return _currentFilterStrSystemName
            End Get
            Set(value As String)
                If _currentFilterStrSystemName <> value Then
                    _currentFilterStrSystemName = value
                    OnPropertyChanged("CurrentFilterStrSystemName")
                    ' Same refresh as the character name filter.
                    RaiseEvent RefreshSystemIntelCollection(Me, Nothing)
                End If
            End Set
        End Property

        Public Property CurrentFilterStrRegionName As String
            Get
                Return _currentFilterStrRegionName
            End Get
            Set(value As String)
                If _currentFilterStrRegionName <> value Then
                    _currentFilterStrRegionName = value
                    OnPropertyChanged("CurrentFilterStrRegionName")
                    ' Same refresh as the other filter texts.
                    RaiseEvent RefreshSystemIntelCollection(Me, Nothing)
                End If
            End Set
        End Property

        Public Property CurrentFilterStrLastActivity As String
            Get
                Return _currentFilterStrLastActivity
            End Get
            Set(value As String)
                ' Compared as text, so "60" and "060" count as different values and each change
                ' triggers a refresh.
                If _currentFilterStrLastActivity <> value Then
                    _currentFilterStrLastActivity = value
                    OnPropertyChanged("CurrentFilterStrLastActivity")
                    RaiseEvent RefreshSystemIntelCollection(Me, Nothing)
                End If
            End Set
        End Property

        Public Property SortOnActivity As Boolean
            Get
                Return _sortOnActivity
            End Get
            Set(value As Boolean)
                If _sortOnActivity <> value Then
                    _sortOnActivity = value

                    ' Keeps the two sort flags from both being True. The other flag is cleared
                    ' through its field, not its property, so only one
                    ' ResetSortSystemIntelCollection is raised, and its OnPropertyChanged is
                    ' raised by hand.
                    If _sortOnActivity AndAlso _sortOnLastActivity Then
                        _sortOnLastActivity = False
                        OnPropertyChanged("SortOnLastActivity")
                    End If

                    OnPropertyChanged("SortOnActivity")
                    ' Example: with SortOnLastActivity True, setting SortOnActivity True gives two
                    ' property notifications (last activity, then activity) and one reset event.
                    ' Both flags may be False at the same time.
                    RaiseEvent ResetSortSystemIntelCollection(Me, Nothing)
                End If
            End Set
        End Property


        Public Property SortOnLastActivity As Boolean
            Get
                Return _sortOnLastActivity
            End Get
            Set(value As Boolean)
                If _sortOnLastActivity <> value Then
                    _sortOnLastActivity = value

                    ' Mirror of SortOnActivity: turning last-activity sorting on clears activity
                    ' sorting through the field.
                    If _sortOnActivity AndAlso _sortOnLastActivity Then
                        _sortOnActivity = False
                        OnPropertyChanged("SortOnActivity")
                    End If

                    OnPropertyChanged("SortOnLastActivity")
                    RaiseEvent ResetSortSystemIntelCollection(Me, Nothing)
                End If
            End Set
        End Property

        Public Property NisShowSystemsOverview As Boolean
            Get
                Return _nisShowSystemsOverview
            End Get
            Set(value As Boolean)
                ' Nis panel visibility switches; guarded, with no typed events.
                If _nisShowSystemsOverview <> value Then
                    _nisShowSystemsOverview = value
                    OnPropertyChanged("NisShowSystemsOverview")
                End If
            End Set
        End Property

        Public Property NisShowSystemDetails As Boolean
            Get
                Return _nisShowSystemDetails
            End Get
            Set(value As Boolean)
                If _nisShowSystemDetails <> value Then
                    _nisShowSystemDetails = value
                    OnPropertyChanged("NisShowSystemDetails")
                End If
            End Set
        End Property

        Public Property NisShowNamesOverview As Boolean
            Get
                Return _nisShowNamesOverview
            End Get
            Set(value As Boolean)
                If _nisShowNamesOverview <> value Then
                    _nisShowNamesOverview = value
                    OnPropertyChanged("NisShowNamesOverview")
                End If
            End Set
        End Property

        Public Property NisShowHistoryOverview As Boolean
            Get
                Return _nisShowHistoryOverview
            End Get
            Set(value As Boolean)
                If _nisShowHistoryOverview <> value Then
                    _nisShowHistoryOverview = value
                    OnPropertyChanged("NisShowHistoryOverview")
                End If
            End Set
        End Property

        Public Property NisShowOnWindowSettings As Boolean
            Get
                Return _nisShowOnWindowSettings
            End Get
            Set(value As Boolean)
                If _nisShowOnWindowSettings <> value Then
                    _nisShowOnWindowSettings = value
                    OnPropertyChanged("NisShowOnWindowSettings")
                End If
            End Set
        End Property

        Public Property NisAutoLoadCharacter As Boolean
            Get
                Return _nisAutoLoadCharacter
            End Get
            Set(value As Boolean)
                If _nisAutoLoadCharacter <> value Then
                    _nisAutoLoadCharacter = value
                    OnPropertyChanged("NisAutoLoadCharacter")
                End If
            End Set
        End Property

        Public Property NisKeepAutoLoadingForSystem As Boolean
            Get
                Return _nisKeepAutoLoadingForSystem
            End Get
            Set(value As Boolean)
                If _nisKeepAutoLoadingForSystem <> value Then
                    _nisKeepAutoLoadingForSystem = value
                    OnPropertyChanged("NisKeepAutoLoadingForSystem")
                End If
            End Set
        End Property

        Public Property NisShowCharacterPath As Boolean
            Get
                Return _nisShowCharacterPath
            End Get
            Set(value As Boolean)
                If _nisShowCharacterPath <> value Then
                    _nisShowCharacterPath = value
                    OnPropertyChanged("NisShowCharacterPath")
                End If
            End Set
        End Property


        <XmlIgnore>
        Public Property NamesCollectionFilterTypes As ObservableCollection(Of String)
            Get
                Return _namesCollectionFilterTypes
            End Get
            Set(value As ObservableCollection(Of String))
                ' Reference comparison; not saved.
                If _namesCollectionFilterTypes IsNot value Then
                    _namesCollectionFilterTypes = value
                    OnPropertyChanged("NamesCollectionFilterTypes")
                End If
            End Set
        End Property

        Public Property CurrentNamesCollectionFilterType As String
            Get
                Return _currentNamesCollectionFilterType
            End Get
            Set(value As String)
                ' A change raises RefreshCharacterNamesCollection. Unlike the system intel filter
                ' type, there is no typed event and no check at initialization.
                If _currentNamesCollectionFilterType <> value Then
                    _currentNamesCollectionFilterType = value
                    OnPropertyChanged("CurrentNamesCollectionFilterType")
                    RaiseEvent RefreshCharacterNamesCollection(Me, Nothing)
                End If
            End Set
        End Property


        Public Property CurrentNamesFilterStrCharacterName As String
            Get
                Return _currentNamesFilterStrCharacterName
            End Get
            Set(value As String)
                ' Changes to the filter text trigger the same refresh event.
                If _currentNamesFilterStrCharacterName <> value Then
                    _currentNamesFilterStrCharacterName = value
                    OnPropertyChanged("CurrentNamesFilterStrCharacterName")
                    RaiseEvent RefreshCharacterNamesCollection(Me, Nothing)
                End If
            End Set
        End Property


        Public Property CurrentNamesFilterStrLastActivity As String
            Get
                Return _currentNamesFilterStrLastActivity
            End Get
            Set(value As String)
                ' Compared as text, like the intel last-activity filter.
                If _currentNamesFilterStrLastActivity <> value Then
                    _currentNamesFilterStrLastActivity = value
                    OnPropertyChanged("CurrentNamesFilterStrLastActivity")
                    RaiseEvent RefreshCharacterNamesCollection(Me, Nothing)
                End If
            End Set
        End Property

        <XmlIgnore>
        Public Property HistoryCollectionFilterTypes As ObservableCollection(Of String)
            Get
                Return _historyCollectionFilterTypes
            End Get
            Set(value As ObservableCollection(Of String))
                ' Reference comparison; not saved.
                If _historyCollectionFilterTypes IsNot value Then
                    _historyCollectionFilterTypes = value
                    OnPropertyChanged("HistoryCollectionFilterTypes")
                End If
            End Set
        End Property

        Public Property CurrentHistoryCollectionFilterType As String
            Get
                Return _currentHistoryCollectionFilterType
            End Get
            Set(value As String)
                ' History filter changes raise RefreshHistoryCollection with no data.
                If _currentHistoryCollectionFilterType <> value Then
                    _currentHistoryCollectionFilterType = value
                    OnPropertyChanged("CurrentHistoryCollectionFilterType")
                    RaiseEvent RefreshHistoryCollection(Me, Nothing)
                End If
            End Set
        End Property


        Public Property CurrentHistoryFilterStrLastActivity As String
            Get
                Return _currentHistoryFilterStrLastActivity
            End Get
            Set(value As String)
                If _currentHistoryFilterStrLastActivity <> value Then
                    _currentHistoryFilterStrLastActivity = value
                    OnPropertyChanged("CurrentHistoryFilterStrLastActivity")
                    ' Same history refresh for the last-activity text.
                    RaiseEvent RefreshHistoryCollection(Me, Nothing)
                End If
            End Set
        End Property

        Public Property NisShowOnGridZkbExclusion As Boolean
            Get
                Return _nisShowOnGridZkbExclusion
            End Get
            Set(value As Boolean)
                If _nisShowOnGridZkbExclusion <> value Then
                    _nisShowOnGridZkbExclusion = value
                    OnPropertyChanged("NisShowOnGridZkbExclusion")
                End If
            End Set
        End Property

        ''' <summary>
        '''     System name copy on left / right click
        ''' </summary>
        Public Property SystemNameCopyToClipBoard As Boolean
            Set(value As Boolean)
                ' Click behaviour switch set through SetProperty.
                SetProperty(_systemNameCopyToClipBoard, value)
            End Set
            Get
                Return _systemNameCopyToClipBoard
            End Get
        End Property

        ''' <summary>
        '''     Enable setting a Destination or copying the system name to clipboard using a singleclick
        ''' </summary>
        Public Property SystemSetDestinationOnRight As Boolean
            Set(value As Boolean)
                SetProperty(_systemSetDestinationOnRight, value)
            End Set
            Get
                Return _systemSetDestinationOnRight
            End Get
        End Property

        <XmlIgnore>
        Public Property FontSizes As List(Of Double)
            Set(value As List(Of Double))
                SetProperty(_fontSizes, value)
            End Set
            Get
                Return _fontSizes
            End Get
        End Property

        ''' <summary>
        '''     Change the fontsizes
        ''' </summary>
        Public Property FontSizeNis As Double
            Set(value As Double)
                ' Font sizes are accepted without checking FontSizes, so a value such as 7 is
                ' stored as given.
                SetProperty(_fontSizeNis, value)
            End Set
            Get
                Return _fontSizeNis
            End Get
        End Property

        ''' <summary>
        '''     Change the fontsizes
        ''' </summary>
        Public Property FontSizeSettings As Double
            Set(value As Double)
                SetProperty(_fontSizeSettings, value)
            End Set
            Get
                Return _fontSizeSettings
            End Get
        End Property

        ''' <summary>
        '''     Change the fontsizes
        ''' </summary>
        Public Property FontSizeTacticalMap As Double
            Set(value As Double)
                SetProperty(_fontSizeTacticalMap, value)
            End Set
            Get
                Return _fontSizeTacticalMap
            End Get
        End Property

        ''' <summary>
        '''     Change the fontsizes
        ''' </summary>
        Public Property FontSizeTrayPopup As Double
            Set(value As Double)
                SetProperty(_fontSizeTrayPopup, value)
            End Set
            Get
                Return _fontSizeTrayPopup
            End Get
        End Property

        ''' <summary>
        '''     Change the fontsizes
        ''' </summary>
        Public Property FontSizeRadar As Double
            Set(value As Double)
                SetProperty(_fontSizeRadar, value)
            End Set
            Get
                Return _fontSizeRadar
            End Get
        End Property


        ''' <summary>
        '''     Change the fontsizes
        ''' </summary>
        Public Property FontSizeTutorial As Double
            Set(value As Double)
                SetProperty(_fontSizeTutorial, value)
            End Set
            Get
                Return _fontSizeTutorial
            End Get
        End Property

        ''' <summary>
        '''     Change the fontsizes
        ''' </summary>
        Public Property FontSizeStructureInfoPopup As Double
            Set(value As Double)
                SetProperty(_fontSizeStructureInfoPopup, value)
            End Set
            Get
                Return _fontSizeStructureInfoPopup
            End Get
        End Property

        ''' <summary>
        '''     Change the fontsizes
        ''' </summary>
        Public Property FontSizeGateCampInfoPopup As Double
            Set(value As Double)
                SetProperty(_fontSizeGateCampInfoPopup, value)
            End Set
            Get
                Return _fontSizeGateCampInfoPopup
            End Get
        End Property


        ''' <summary>
        '''     Enable Tactical Map behaviours
        ''' </summary>
        Public Property TacticalMapBehavioursEnabled As Boolean
            Set(value As Boolean)
                ' Tactical map switches set through SetProperty, without typed events.
                SetProperty(_tacticalMapBehavioursEnabled, value)
            End Set
            Get
                Return _tacticalMapBehavioursEnabled
            End Get
        End Property

        ''' <summary>
        '''     Show intelpanel in mapview
        ''' </summary>
        Public Property ShowTacticalMapIntelPanel As Boolean
            Set(value As Boolean)
                SetProperty(_showTacticalMapIntelPanel, value)
            End Set
            Get
                Return _showTacticalMapIntelPanel
            End Get
        End Property

        ''' <summary>
        '''     Show intelpanel in mapview on click
        ''' </summary>
        Public Property ShowTacticalMapIntelPanelOnClick As Boolean
            Set(value As Boolean)
                SetProperty(_showTacticalMapIntelPanelOnClick, value)
            End Set
            Get
                Return _showTacticalMapIntelPanelOnClick
            End Get
        End Property

        Public Property StructureInfoPopupWidth As Integer
            Set(value As Integer)
                ' Popup sizes and delays stored as given.
                SetProperty(_structureInfoPopupWidth, value)
            End Set
            Get
                Return _structureInfoPopupWidth
            End Get
        End Property

        Public Property StructureInfoPopupHeight As Integer
            Set(value As Integer)
                SetProperty(_structureInfoPopupHeight, value)
            End Set
            Get
                Return _structureInfoPopupHeight
            End Get
        End Property

        Public Property AutomaticallyCloseStructureInfoPopup As Boolean
            Set(value As Boolean)
                SetProperty(_automaticallyCloseStructureInfoPopup, value)
            End Set
            Get
                Return _automaticallyCloseStructureInfoPopup
            End Get
        End Property

        Public Property CloseStructureInfoPopupDelay As Integer
            Set(value As Integer)
                SetProperty(_closeStructureInfoPopupDelay, value)
            End Set
            Get
                Return _closeStructureInfoPopupDelay
            End Get
        End Property

        ''' <summary>
        '''     Disable late updates aka pilot info after new intel etc
        ''' </summary>
        Public Property DisableAllLateUpdates As Boolean
            Set(value As Boolean)
                ' Does not change the three specific late update flags below; each is stored on
                ' its own.
                SetProperty(_disableAllLateUpdates, value)
            End Set
            Get
                Return _disableAllLateUpdates
            End Get
        End Property

        ''' <summary>
        '''     Disable counts to be updated after new intel etc
        ''' </summary>
        Public Property DisableLateUpdateCount As Boolean
            Set(value As Boolean)
                SetProperty(_disableLateUpdateCount, value)
            End Set
            Get
                Return _disableLateUpdateCount
            End Get
        End Property

        ''' <summary>
        '''     Disable ship type to be updated after new intel etc
        ''' </summary>
        Public Property DisableLateUpdateShip As Boolean
            Set(value As Boolean)
                SetProperty(_disableLateUpdateShip, value)
            End Set
            Get
                Return _disableLateUpdateShip
            End Get
        End Property

        ''' <summary>
        '''     Disable names to be updated after new intel etc
        ''' </summary>
        Public Property DisableLateUpdateCharacterName As Boolean
            Set(value As Boolean)
                SetProperty(_disableLateUpdateCharacterName, value)
            End Set
            Get
                Return _disableLateUpdateCharacterName
            End Get
        End Property


        ''' <summary>
        '''     Behavior for returning when following intel on the tacticalmap
        ''' </summary>
        <XmlIgnore>
        Public Property ReturnAfterFollowTacticalMapBehaviors As Dictionary(Of IntelligenceFollowReturnBehaviors, String)
            Set(value As Dictionary(Of IntelligenceFollowReturnBehaviors, String))
                SetProperty(_returnAfterFollowTacticalMapBehaviors, value)
            End Set
            Get
                Return _returnAfterFollowTacticalMapBehaviors
            End Get
        End Property

        ''' <summary>
        '''     The current activated returnafterfollow behavior
        ''' </summary>
        Public Property CurrentReturnAfterFollowTacticalMapBehavior As IntelligenceFollowReturnBehaviors
            Set(value As IntelligenceFollowReturnBehaviors)
                ' Saved enum choice; not checked against the behaviours dictionary.
                SetProperty(_currentReturnAfterFollowTacticalMapBehavior, value)
            End Set
            Get
                Return _currentReturnAfterFollowTacticalMapBehavior
            End Get
        End Property

        ''' <summary>
        '''     The delay between an intel following action
        ''' </summary>
        Public Property ReturnAfterFollowDelay As Integer
            Set(value As Integer)
                SetProperty(_returnAfterFollowDelay, value)
            End Set
            Get
                Return _returnAfterFollowDelay
            End Get
        End Property

        ''' <summary>
        '''     What happens after we load a new map (after a successfull scroll operation)
        ''' </summary>
        <XmlIgnore>
        Public Property ZoomLoadBehaviors As Dictionary(Of MapLoadBehaviors, String)
            Set(value As Dictionary(Of MapLoadBehaviors, String))
                SetProperty(_zoomLoadBehaviors, value)
            End Set
            Get
                Return _zoomLoadBehaviors
            End Get
        End Property

        ''' <summary>
        '''     The current activated loadZoom behavior
        ''' </summary>
        Public Property CurrentZoomLoadBehavior As MapLoadBehaviors
            Set(value As MapLoadBehaviors)
                ' Saved load behaviour; not checked against _zoomLoadBehaviors.
                SetProperty(_currentZoomLoadBehavior, value)
            End Set
            Get
                Return _currentZoomLoadBehavior
            End Get
        End Property


        ''' <summary>
        '''     How we follow new intel on the tacticalmap
        ''' </summary>
        <XmlIgnore>
        Public Property FollowIntelOnTacticalMapBehaviors As Dictionary(Of IntelligenceFollowBehaviors, String)
            Set(value As Dictionary(Of IntelligenceFollowBehaviors, String))
                SetProperty(_followIntelOnTacticalMapBehaviors, value)
            End Set
            Get
                Return _followIntelOnTacticalMapBehaviors
            End Get
        End Property

        ''' <summary>
        '''     The current activated follow intel behavior
        ''' </summary>
        Public Property CurrentFollowIntelOnTacticalMapBehavior As IntelligenceFollowBehaviors
            Set(value As IntelligenceFollowBehaviors)
                ' Saved follow behaviour for intel; not checked against its dictionary.
                SetProperty(_currentFollowIntelOnTacticalMapBehavior, value)
            End Set
            Get
                Return _currentFollowIntelOnTacticalMapBehavior
            End Get
        End Property

        ''' <summary>
        '''     How we follow the active listener on the tacticalmap
        ''' </summary>
        <XmlIgnore>
        Public Property FollowListenerOnTacticalMapBehaviors As Dictionary(Of ActiveListenerFollowBehaviors, String)
            Set(value As Dictionary(Of ActiveListenerFollowBehaviors, String))
                SetProperty(_followListenerOnTacticalMapBehaviors, value)
            End Set
            Get
                Return _followListenerOnTacticalMapBehaviors
            End Get
        End Property

        ''' <summary>
        '''     The current activated follow listener behavior
        ''' </summary>
        Public Property CurrentFollowListenerOnTacticalMapBehavior As ActiveListenerFollowBehaviors
            Set(value As ActiveListenerFollowBehaviors)
                ' Saved follow behaviour for the active listener; not checked against its
                ' dictionary.
                SetProperty(_currentFollowListenerOnTacticalMapBehavior, value)
            End Set
            Get
                Return _currentFollowListenerOnTacticalMapBehavior
            End Get
        End Property


        ''' <summary>
        ''' Map behaviour switch set through SetProperty.
        ''' </summary>
        Public Property DoNotFollowRecentActivityState As Boolean
            Set(value As Boolean)
                SetProperty(_doNotFollowRecentActivityState, value)
            End Set
            Get
                Return _doNotFollowRecentActivityState
            End Get
        End Property

        Public Property AfterMapLoadBehaviorTryListenerBehavior As Boolean
            Set(value As Boolean)
                SetProperty(_afterMapLoadBehaviorTryListenerBehavior, value)
            End Set
            Get
                Return _afterMapLoadBehaviorTryListenerBehavior
            End Get
        End Property

        ''' <summary>
        '''     Use scrolling animations
        ''' </summary>
        Public Property UseScrollingAnimations As Boolean
            Set(value As Boolean)
                SetProperty(_useScrollingAnimations, value)
            End Set
            Get
                Return _useScrollingAnimations
            End Get
        End Property

        ''' <summary>
        '''     Indicator if we're allowed to switch the maptype after the injected region changes
        ''' </summary>
        Public Property AutoSwitchRegionMaps As Boolean
            Set(value As Boolean)
                SetProperty(_autoSwitchRegionMaps, value)
            End Set
            Get
                Return _autoSwitchRegionMaps
            End Get
        End Property

        Public Property TacticalMapTopMost As Boolean
            Get
                Return _tacticalMapTopMost
            End Get
            Set(value As Boolean)
                ' Guarded; TacticalMapTopMostChanged carries old and new values.
                If _tacticalMapTopMost <> value Then
                    Dim oldVal As Boolean = _tacticalMapTopMost
                    _tacticalMapTopMost = value
                    OnPropertyChanged("TacticalMapTopMost")
                    RaiseEvent TacticalMapTopMostChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldVal, value))
                End If
            End Set
        End Property

        Public Property TacticalMapFullScreen As Boolean
            Get
                Return _tacticalMapFullScreen
            End Get
            Set(value As Boolean)
                ' Guarded; TacticalMapFullScreenChanged carries old and new values.
                If _tacticalMapFullScreen <> value Then
                    Dim oldVal As Boolean = _tacticalMapFullScreen
                    _tacticalMapFullScreen = value
                    OnPropertyChanged("TacticalMapFullScreen")
                    RaiseEvent TacticalMapFullScreenChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(oldVal, value))
                End If
            End Set
        End Property


        Public Property TacticalMapFollowsActiveListener As Boolean
            Set(value As Boolean)
                ' Map switch set through SetProperty, with no typed event.
                SetProperty(_tacticalMapFollowsActiveListener, value)
            End Set
            Get
                Return _tacticalMapFollowsActiveListener
            End Get
        End Property

        Public Property TacticalMapZoomToFitAfterLoad As Boolean
            Set(value As Boolean)
                SetProperty(_tacticalMapZoomToFitAfterLoad, value)
            End Set
            Get
                Return _tacticalMapZoomToFitAfterLoad
            End Get
        End Property

        ''' <summary>
        '''     Enable or disable extracting the example maps on app initialisation
        ''' </summary>
        Public Property ExtractExampleTacticalMaps As Boolean
            Set(value As Boolean)
                SetProperty(_extractExampleTacticalMaps, value)
            End Set
            Get
                Return _extractExampleTacticalMaps
            End Get
        End Property

        Public Property ShowOnGridTacticalMapSettings As Boolean
            Set(value As Boolean)
                SetProperty(_showOnGridTacticalMapSettings, value)
            End Set
            Get
                Return _showOnGridTacticalMapSettings
            End Get
        End Property

        Public Property ShowCharacterFinder As Boolean
            Set(value As Boolean)
                SetProperty(_showCharacterFinder, value)
            End Set
            Get
                Return _showCharacterFinder
            End Get
        End Property

        ''' <summary>
        '''     Control if the editpanel is visible
        ''' </summary>
        Public Property ShowTacticalMapEditPanel As Boolean
            Set(value As Boolean)
                SetProperty(_showTacticalMapEditPanel, value)
            End Set
            Get
                Return _showTacticalMapEditPanel
            End Get
        End Property

        ''' <summary>
        '''     Control if we can select stuff
        ''' </summary>
        Public Property ShowSelectionInTacticalMode As Boolean
            Set(value As Boolean)
                SetProperty(_showSelectionInTacticalMode, value)
            End Set
            Get
                Return _showSelectionInTacticalMode
            End Get
        End Property

        Public Property ShowScrollBarsInTacticalMode As Boolean
            Set(value As Boolean)
                SetProperty(_showScrollBarsInTacticalMode, value)
            End Set
            Get
                Return _showScrollBarsInTacticalMode
            End Get
        End Property

        Public Property AutoAlign As Boolean
            Set(value As Boolean)
                SetProperty(_autoAlign, value)
            End Set
            Get
                Return _autoAlign
            End Get
        End Property

        Public Property ShowGridLines As Boolean
            Set(value As Boolean)
                SetProperty(_showGridLines, value)
            End Set
            Get
                Return _showGridLines
            End Get
        End Property


        ''' <summary>
        '''     Gridlines markerline
        ''' </summary>
        Public Property ShowMarkerLines As Boolean
            Set(value As Boolean)
                SetProperty(_showMarkerLines, value)
            End Set
            Get
                Return _showMarkerLines
            End Get
        End Property

        ''' <summary>
        '''     Gridlines unit
        ''' </summary>
        Public Property ShowGridLinesUnit As Boolean
            Set(value As Boolean)
                ' The comparison before SetProperty means nothing is passed on when the value is
                ' unchanged.
                If _showGridLinesUnit <> value _
                Then SetProperty(_showGridLinesUnit, value)
            End Set
            Get
                Return _showGridLinesUnit
            End Get
        End Property

        ''' <summary>
        '''     Gridlines secundary
        ''' </summary>
        Public Property ShowGridLinesSecondary As Boolean
            Set(value As Boolean)
                If _showGridLinesSecondary <> value _
                Then SetProperty(_showGridLinesSecondary, value)
            End Set
            Get
                Return _showGridLinesSecondary
            End Get
        End Property

        ''' <summary>
        '''     Gridlines tertiary
        ''' </summary>
        Public Property ShowGridLinesTertiary As Boolean
            Set(value As Boolean)
                If _showGridLinesTertiary <> value _
                Then SetProperty(_showGridLinesTertiary, value)
            End Set
            Get
                Return _showGridLinesTertiary
            End Get
        End Property

        ''' <summary>
        '''     Enable editing of the tactical map
        ''' </summary>
        Public Property EnableTacticalMapEditing As Boolean
            Set(value As Boolean)
                ' The old value is captured first. TacticalMapEditModeChanged is raised after
                ' SetProperty and only when the value differs.
                If _enableTacticalMapEditing <> value _
                Then
                    Dim oldVal As Boolean = _enableTacticalMapEditing
                    SetProperty(_enableTacticalMapEditing, value)
                    RaiseEvent TacticalMapEditModeChanged(Me, _
                                                 New PropertyChangedExtEventArgs(Of Boolean)(oldVal, value))
                End If
            End Set
            Get
                Return _enableTacticalMapEditing
            End Get
        End Property

        Public Property CurrentTacticalSystemFilterType As String
            Get
                Return _currentTacticalSystemFilterType
            End Get
            Set(value As String)
                ' Nothing and "" compare equal; no refresh event is raised for the tactical
                ' filter.
                If _currentTacticalSystemFilterType <> value Then
                    _currentTacticalSystemFilterType = value
                    OnPropertyChanged("CurrentTacticalSystemFilterType")
                End If
            End Set
        End Property

        ''' <summary>
        '''     The current tacticalmap
        ''' </summary>
        Public Property CurrentTacticalMap As String
            Set(value As String)
                ' Set through SetProperty; Nothing means no map is selected.
                SetProperty(_currentTacticalMap, value)
            End Set
            Get
                Return _currentTacticalMap
            End Get
        End Property

        Public Property CurrentTacticalEntityToAdd As String
            Get
                Return _currentTacticalEntityToAdd
            End Get
            Set(value As String)
                ' Nothing and "" compare equal in this guard.
                If _currentTacticalEntityToAdd <> value Then
                    _currentTacticalEntityToAdd = value
                    OnPropertyChanged("CurrentTacticalEntityToAdd")
                End If
            End Set
        End Property


        ''' <summary>
        '''     Control if the notepanel is visible
        ''' </summary>
        Public Property ShowNotePanel As Boolean
            Set(value As Boolean)
                SetProperty(_showNotePanel, value)
            End Set
            Get
                Return _showNotePanel
            End Get
        End Property


        ''' <summary>
        '''     showNote on Click instead of onMouseEnter
        ''' </summary>
        Public Property ShowNotePanelOnClick As Boolean
            Set(value As Boolean)
                SetProperty(_showNotePanelOnClick, value)
            End Set
            Get
                Return _showNotePanelOnClick
            End Get
        End Property

        <XmlIgnore>
        Public Property TsStaticticTypesDictionary As Dictionary(Of TacticalSystemStatisticTypes, String)
            Set(value As Dictionary(Of TacticalSystemStatisticTypes, String))
                ' Not saved; set through SetProperty instead of a reference check.
                SetProperty(_tsStaticticTypesDictionary, value)
            End Set
            Get
                Return _tsStaticticTypesDictionary
            End Get
        End Property


        ''' <summary>
        '''     The current activated tacticalsystem statistic type
        ''' </summary>
        Public Property CurrentTsStatisticType As TacticalSystemStatisticTypes
            Get
                Return _currentTsStatisticType
            End Get
            Set(value As TacticalSystemStatisticTypes)
                ' Guarded; TacticalMapStatisticsChanged carries old and new statistic types.
                If _currentTsStatisticType <> value Then
                    Dim oldVal As TacticalSystemStatisticTypes = _currentTsStatisticType
                    _currentTsStatisticType = value
                    OnPropertyChanged("CurrentTsStatisticType")
                    RaiseEvent TacticalMapStatisticsChanged(Me, _
                                                     New PropertyChangedExtEventArgs(Of TacticalSystemStatisticTypes)(oldVal, _
                                                                                           value))
                End If
            End Set
        End Property

        ''' <summary>
        '''     Enable or disable the refresh of gridstatistics and downloading of sovereignty
        ''' </summary>
        Public Property IsMapStatisticsEnabled As Boolean
            Set(value As Boolean)
                SetProperty(_isMapStatisticsEnabled, value)
                ' Raised on every assignment, including unchanged values and the XML loader's
                ' assignment, with Not value reported as the old value.
                RaiseEvent TacticalMapEnableStatisticsChanged(Me, New PropertyChangedExtEventArgs(Of Boolean)(Not value, value))
            End Set
            Get
                Return _isMapStatisticsEnabled
            End Get
        End Property

        Public Property StatisticsRetention As Integer
            Set(value As Integer)
                ' Retention stored as given, with no range check.
                SetProperty(_statisticsRetention, value)
            End Set
            Get
                Return _statisticsRetention
            End Get
        End Property

        Public Property IsGateCampFeatureEnabled As Boolean
            Set(value As Boolean)
                SetProperty(_isGateCampFeatureEnabled, value)
                ' As with IsMapStatisticsEnabled, the event fires on every assignment and reports
                ' Not value as the old value.
                RaiseEvent TacticalMapGateCampFeatureEnabledChanged(Me, _
                                                           New PropertyChangedExtEventArgs(Of Boolean)(Not value, _
                                                                                                       value))
            End Set
            Get
                Return _isGateCampFeatureEnabled
            End Get
        End Property

        Public Property GateKillsMaxLoad As Integer
            Set(value As Integer)
                ' Gate camp limits stored as given.
                SetProperty(_gateKillsMaxLoad, value)
            End Set
            Get
                Return _gateKillsMaxLoad
            End Get
        End Property

        Public Property GateKillsWithinHours As Integer
            Set(value As Integer)
                SetProperty(_gateKillsWithinHours, value)
            End Set
            Get
                Return _gateKillsWithinHours
            End Get
        End Property

        Public Property UseKillMailFilterForGateCamp As Boolean
            Set(value As Boolean)
                SetProperty(_useKillMailFilterForGateCamp, value)
            End Set
            Get
                Return _useKillMailFilterForGateCamp
            End Get
        End Property

        ''' <summary>
        ''' Gate camp popup size and delay stored as given.
        ''' </summary>
        Public Property GateCampInfoPopupWidth As Integer
            Set(value As Integer)
                SetProperty(_gateCampInfoPopupWidth, value)
            End Set
            Get
                Return _gateCampInfoPopupWidth
            End Get
        End Property

        Public Property GateCampInfoPopupHeight As Integer
            Set(value As Integer)
                SetProperty(_gateCampInfoPopupHeight, value)
            End Set
            Get
                Return _gateCampInfoPopupHeight
            End Get
        End Property

        Public Property AutomaticallyCloseGateCampInfoPopup As Boolean
            Set(value As Boolean)
                SetProperty(_automaticallyCloseGateCampInfoPopup, value)
            End Set
            Get
                Return _automaticallyCloseGateCampInfoPopup
            End Get
        End Property

        Public Property CloseGateCampInfoPopupDelay As Integer
            Set(value As Integer)
                SetProperty(_closeGateCampInfoPopupDelay, value)
            End Set
            Get
                Return _closeGateCampInfoPopupDelay
            End Get
        End Property


        ''' <summary>
        '''     Xml ignore helper for internal uses
        ''' </summary>
        ''' <param name="propName">The propertyname that gets dropped.</param>
        Protected Sub InternalPropertyChanged(<CallerMemberName> Optional propName As String = Nothing)
        End Sub

#End Region


#Region "Events"

        ''' <summary>
        '''     Raised when the new instance has been initialized
        ''' </summary>
        <NonSerialized>
        Public Event InitializationComplete(sender As Object, e As EventArgs)

        ''' <summary>
        '''     Raised when the 'AllowMultipleInstances' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event AllowMultipleInstancesChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the 'DebugMode' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event DebugModeChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the 'SaveOnClose' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event SaveOnCloseChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the 'chatLogDirectory' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event ChatLogDirectoryChanged(sender As Object, e As PropertyChangedExtEventArgs(Of String))

        ''' <summary>
        '''     Raised when the 'gameLogDirectory' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event GameLogDirectoryChanged(sender As Object, e As PropertyChangedExtEventArgs(Of String))

        ''' <summary>
        '''     Raised when the 'IsLoggingEnabled' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event LoggingStateChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the 'HomeSystem' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event HomeSystemChanged(sender As Object, e As PropertyChangedExtEventArgs(Of IntelSolarSystem))

        ''' <summary>
        '''     Raised when the 'TravelMode' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event TravelModeChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the 'RadarTopMost' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event RadarTopMostChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the 'TacticalMapTopMost' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event TacticalMapTopMostChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the 'TacticalMapFullScreen' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event TacticalMapFullScreenChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the 'RadarResizeEnabled' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event RadarResizeEnabledChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the 'NigsTopMost' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event NigsTopMostChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the 'NigsResizeEnabled' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event NigsResizeEnabledChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the 'NigsFollowOrigin' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event NigsFollowOriginChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the 'RadarRepresentation' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event RadarRepresentationChanged(sender As Object,
                                                e As PropertyChangedExtEventArgs(Of RadarRepresentations))

        ''' <summary>
        '''     Raised when the 'RadarRenderMode' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event RadarRenderModeChanged(sender As Object, e As PropertyChangedExtEventArgs(Of RadarRenderModes))

        ''' <summary>
        '''     Raised when the 'RadarJumpRadius' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event RadarJumpRadiusChanged(sender As Object, e As RadarJumpRadiusChangedEventArgs)

        ''' <summary>
        '''     Raised when the 'ShowConnectedSystemLines' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event ShowConnectedSystemLinesChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the 'RadarNodeFixedSize' or 'RadarNodeSize' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event RadarFixedNodeChanged(sender As Object, e As Object)

        ''' <summary>
        '''     Raised when one of the on radar settings changes value
        ''' </summary>
        <NonSerialized>
        Public Event RadarOnRadarSettingsChanged(sender As Object, e As Object)

        ''' <summary>
        ''' NonSerialized on an event applies to its hidden delegate field, so subscribers are not
        ''' part of a serialized object graph. Raised by the CurrentLanguage setter after its
        ''' property notifications.
        ''' </summary>
        <NonSerialized>
        Public Event LanguageChanged(sender As Object, e As PropertyChangedExtEventArgs(Of String))

        ''' <summary>
        '''     Indicate that the filter type for our intel has modified
        ''' </summary>
        <NonSerialized>
        Public Event SystemIntelCollectionFilterTypeChanged(sender As Object, e As PropertyChangedExtEventArgs(Of String))

        ''' <summary>
        '''     Raised when the 'RadarAutoHideTime' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event RadarAutoHideTimeChanged(sender As Object, e As PropertyChangedExtEventArgs(Of ULong))


        ''' <summary>
        '''     Raised when the 'AudioVolume' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event AudioVolumeChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Double))

        ''' <summary>
        '''     Raised when the 'RunOnStartUp' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event RunOnStartUpChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the 'RunOnStartUpAll' setting changes value
        ''' </summary>
        <NonSerialized>
        Public Event RunOnStartUpAllChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the SystemIntel collection needs a refresh
        ''' </summary>
        <NonSerialized>
        Public Event RefreshSystemIntelCollection(sender As Object, e As Object)

        ''' <summary>
        '''     Raised when the SystemIntel collection needs to be resorted
        ''' </summary>
        <NonSerialized>
        Public Event ResetSortSystemIntelCollection(sender As Object, e As Object)

        ''' <summary>
        '''     Raised when the characternames collection needs a refresh
        ''' </summary>
        <NonSerialized>
        Public Event RefreshCharacterNamesCollection(sender As Object, e As Object)

        ''' <summary>
        ''' Raised by NisShowCompactKillAndLossMails with old and new values. NonSerialized keeps
        ''' its subscribers out of serialization.
        ''' </summary>
        <NonSerialized>
        Public Event CompactKillMailsChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the history collection needs a refresh
        ''' </summary>
        <NonSerialized>
        Public Event RefreshHistoryCollection(sender As Object, e As Object)

        ''' <summary>
        '''     Indicator for change in our editmode
        ''' </summary>
        <NonSerialized>
        Public Event TacticalMapEditModeChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the mapstatistic type changes
        ''' </summary>
        <NonSerialized>
        Public Event TacticalMapStatisticsChanged(sender As Object,
                                                  e As PropertyChangedExtEventArgs(Of TacticalSystemStatisticTypes))

        ''' <summary>
        '''     Raised when the mapstatistics has been toggled on or off
        ''' </summary>
        <NonSerialized>
        Public Event TacticalMapEnableStatisticsChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

        ''' <summary>
        '''     Raised when the gatecamp feature is de/activated
        ''' </summary>
        <NonSerialized>
        Public Event TacticalMapGateCampFeatureEnabledChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))

#End Region
    End Class
End Namespace
