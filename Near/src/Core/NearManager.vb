' Declarations for a partial NearManager class: fixed folder paths, file names and default style,
' color-scheme and language names; read-only accessors over its core data object and current
' state; the events it exposes; and WithEvents references to its subsystems, such as settings,
' style managers, logging, patchers, intel, rendering, audio and name resolvers. Methods declared
' with Handles clauses on these fields receive their events, so the object each field holds
' decides which events reach the class.
Imports Essence.Core
Imports Near.Util.NearManagerExtensions
Imports Near.Models
Imports Near.ViewModels
Imports Near.Util
Imports Near.Views
Imports Talmedor.Deployment
Imports Talmedor.FileSystem
Imports Talmedor.MemoryManagement
Imports Talmedor.Util
Imports Talmedor.Styling
Imports Near.Models.Interfaces
Imports Near.Models.TacticalMap
Imports Near.Util.CollectionExtensions
Imports Near.ESI
Imports Near.ESI.Swagger.Api
Imports Near.ESI.Swagger.Client
Imports Near.ESI.Swagger.Model
Imports Near.Util.ListenerExtensions
Imports Essence.Util
Imports System.Text.RegularExpressions
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Essence.Util.ListenerExtensions
Imports Near.Resources.Languages
Imports Near.Util.StringExtensions
Imports Near.Util.FileExtensions
Imports Talmedor.Util.FileExtensions
Imports Talmedor.Util.DirectoryExtensions
Imports Talmedor.Util.CollectionExtensions

Namespace Core
Partial Public Class NearManager
    Inherits NotifyPropertyChangedExtObject

#Region "Private Fields"
    Private _logout As Boolean
    Private Const _stylesRoot As String = "\Styles"
    ''' <summary>
    ''' Both color-scheme folders sit beneath _stylesRoot, one under the Radar style folder and one
    ''' under the Default style folder.
    ''' </summary>
    Private Const _intelStatesRoot As String = "\Styles\Radar\ColorSchemes"
    Private Const _appThemeRoot As String = "\Styles\Default\ColorSchemes"
    Private Const _languagesRoot As String = "\Languages"
    Private Const _tacticalMapsRoot As String = "\TacticalMaps"
    ''' <summary>
    ''' Unlike the other roots, this path ends with a backslash, so a file name can follow directly:
    ''' _dbLocation &amp; _dbName gives \Cache\Core\NearRecords.mdf. It names the same folder as
    ''' _coreCacheRoot, which lacks the trailing backslash.
    ''' </summary>
    Private Const _dbLocation As String = "\Cache\Core\"
    Private Const _dbName As String = "NearRecords.mdf"
    Private Const _dbLogName As String = "NearRecords_log.ldf"
    Private Const _stpRoot As String = "\Stp"
    Private Const _stpExt As String = ".stp"
    Private Const _stpType As String = "ShipType Priority"
    Private Const _coreCacheRoot As String = "\Cache\Core"
    Private Const _applicationName As String = "NEAR 2"
    Private Const _appName As String = "N.E.A.R. 2"
    Private Const _baseValidationUrl As String = "http://validation.example/near/ApplicationServices/validateUsr.php"
    Private Const _defaultGuiStyleName As String = "Default"
    Private Const _defaultColorSchemeName As String = "DarkSky"
    ''' <summary>
    ''' The radar style and scheme defaults are kept apart from the application defaults above; the
    ''' scheme name puts a Radar prefix before the base scheme name DarkSky.
    ''' </summary>
    Private Const _defaultRadarGuiStyleName As String = "Radar"
    Private Const _defaultRadarColorSchemeName As String = "Radar - DarkSky"
    Private Const _defaultLanguage As String = "en-US"

    Public ReadOnly Property CurrentLocation As String
        Get
            Return _currentLocation
        End Get
    End Property

#End Region

#Region "Core Properties"
    ''' <summary>
    ''' Declared WithEvents, so assigning a new DataCore here moves any Handles-bound handlers to
    ''' it, and Nothing leaves them unattached; Core hands out this same reference, read-only to
    ''' callers.
    ''' </summary>
    Private WithEvents _myCore As DataCore
    Public ReadOnly Property Core As DataCore
        Get
            Return _myCore
        End Get
    End Property


    ''' <summary>
    ''' Auto-property that stays Nothing until a caller assigns the canvas.
    ''' </summary>
    Public Property RadarCanvas As Canvas
    Private _patchedFrom As Version

    Private WithEvents _clipBoardMonitor As ClipboardMonitor

#End Region

#Region "File updater & Patcher properties"

    Private Const _remoteUpdateInfoFileName As String = "Near UpdateInfo.txt"
    Private Const _remoteUpdateInstructionsFileName As String = "Near UpdateInstructions.txt"

    Private Const _listDirectoryScriptName As String = "listDirectory.php"
    Private Const _fileDownloadScriptName As String = "fileDownload.php"
    ''' <summary>
    ''' Dev counterparts of the two script names above, kept as a separate pair alongside the
    ''' _devPatcher field.
    ''' </summary>
    Private Const _listDirectoryScriptNameDev As String = "listDirectoryDev.php"
    Private Const _fileDownloadScriptNameDev As String = "fileDownloadDev.php"

    Friend ReadOnly Property ApplicationFileInformation As FileInformationExtended
        Get
            Return _fileToRun
        End Get
    End Property



    ''' <summary>
    ''' Plain auto-property: setting it raises no property-change notification of its own, even
    ''' though the base class is a notifying object.
    ''' </summary>
    Public Property UpdateMessage() As String


    ''' <summary>
    ''' Each event uses a delegate type nested in NearManager, so handlers that subscribe must match
    ''' that delegate's signature.
    ''' </summary>
    Public Event ModifyDataCoreComplete As Near.Core.NearManager.ModifyDataCoreCompleteEventHandler
    Public Event DataTableRead As Near.Core.NearManager.DataTableReadEventHandler
    Public Event DataTableLink As Near.Core.NearManager.DataTableLinkEventHandler
    Public Event UserSettingsLoaded As Near.Core.NearManager.UserSettingsLoadedEventHandler
    Public Event TacticalMapLoaded As Near.Core.NearManager.TacticalMapLoadedEventHandler
    Public Event AllowMultipleInstancesChanged As Near.Core.NearManager.AllowMultipleInstancesChangedEventHandler
    Public Event DebugModeChanged As Near.Core.NearManager.DebugModeChangedEventHandler
    Public Event SubSystemsSaved As Near.Core.NearManager.SubSystemsSavedEventHandler
#End Region

#Region "File References"
#End Region

    Private WithEvents _serverStatus As Status.ServerStatusInfo

    Private WithEvents _userSettings As UserSettings
    Private WithEvents _applicationSettings As ApplicationSettings
    Private WithEvents _applicationStyleManager As GuiStyleManager
    Private WithEvents _radarStyleManager As GuiStyleManager
    Private WithEvents _radarStateResourceManager As DynamicResourceLoader
    Private WithEvents _languageResourceManager As DynamicResourceLoader

    Private WithEvents _cacheStore As CacheStore
    Private WithEvents _logger As Talmedor.Deployment.Logger
    Private WithEvents _chatLogs As ChatLogsManager
    Private WithEvents _gameLogsMngr As GameLogManager
    Private WithEvents _listeners As ListenerManager
    Private WithEvents _patcher As UpdateManager
    Private WithEvents _devPatcher As UpdateManager

    Private WithEvents _intelMngr As IntelManager
    Private WithEvents _renderer As RadarRenderer

    Private WithEvents _tacticalMap As Near.Models.TacticalMap.TacticalMap
    Private WithEvents _validation As RegistrationSystem
    Private WithEvents _stProfileMngr As ShipTypeProfileManager

    Private WithEvents _audio As AudioManager

    Private WithEvents _nigs As Nigs

    ''' <summary>
    ''' Typed by interface, so handlers bound with Handles go to whichever implementation is
    ''' assigned, and only events the interface declares can be handled through this field.
    ''' </summary>
    Private WithEvents _nameResolver As INameResolver
    Private WithEvents _killmailResolver As IKillboardResolver

#Region "Global Listener UI mirror"
    Private _silentCheck As Boolean
    Private _silentCheckAll As Boolean
#End Region

End Class
End Namespace
