' Lays out where the manager's files live and how they are catalogued. Every path starts from the
' folder that holds the running assembly. From that folder come the cache root, the update
' download folder, the list of deployed files, the patcher and executable locations, and the
' entries in the two cache tables. The tables are linked by number: each integer array in a cache
' entry lists ids from the group list, and each XML entry ends with a key of the known-types table
' (1 for UserSettings, 12 for the stargate list), while binary and external entries end with 0.
' Instance initializers in this file run in declaration order on construction, so any field read
' by an initializer must be declared above it.
Imports System.IO
Imports System.Reflection
Imports System.ServiceModel
Imports Essence.LogProvider
Imports Essence.Util.SerializableDictionary
Imports Near.Core.Base
Imports Near.Core.Entities.NIGS
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.Enums
Imports Near.Core.Enums.NIGS
Imports Near.Util
Imports Near.ViewModels
Imports Talmedor.Deployment
Imports Talmedor.FileSystem
Imports Talmedor.MemoryManagement
Imports Talmedor.MemoryManagement.Enums
Imports Talmedor.Util.Commands
Imports Near.Entities
Imports System.Windows.Threading
Imports System.Windows
Imports Near.Core.Windows
Imports System.Speech.Synthesis
Imports Near.Services.Core.Models.ESI.Universe
Imports Near.Core.Entities
Imports Near.Services.Core.Enums
Imports Near.Core.Entities.Glass
Imports Near.Core.Enums.GameLog
Imports Near.Services.Core.Models.ESI.Characters
Imports Near.Services.Core

Namespace Core

Partial Public Class NearManager
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject

    ''' <summary>
    ''' When this constructor runs, the field and property initializers of this file run before its
    ''' empty body. So creating the manager already computes every path, builds both cache tables,
    ''' creates the timer and wires the relay command. No argument is needed because all locations
    ''' come from the running assembly rather than from the caller.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Holds the folder of the running assembly with no trailing separator, found by cutting the
    ''' full path before its last backslash. For C:\Apps\X\Near.exe the last backslash sits at index
    ''' 9, so Substring(0, 9) gives C:\Apps\X. If the location contained no backslash, LastIndexOf
    ''' would return -1 and Substring would throw ArgumentOutOfRangeException during construction.
    ''' Every later path appends a segment that starts with its own backslash. Because initializers
    ''' run in declaration order, this field must stay above all of them.
    ''' </summary>
    Private ReadOnly _currentLocation As String = Assembly.GetExecutingAssembly().Location.Substring(0, Assembly.
            GetExecutingAssembly().Location.LastIndexOf("\", System.StringComparison.CurrentCulture))

    ''' <summary>
    ''' Root of the managed cache: the assembly folder followed by _coreCacheRoot. The folder has no
    ''' trailing separator, so the appended root has to supply the leading backslash. The cache
    ''' directory list and all XML and binary cache entries take their paths from this value.
    ''' External entries, such as the database files and example themes, build from the assembly
    ''' folder directly, so changing this root does not move them. The database entries spell out
    ''' \Cache\Core on their own.
    ''' </summary>
    Private ReadOnly _cacheCore As String = _currentLocation + _coreCacheRoot

    ''' <summary>
    ''' Timer with a one-hour interval, declared WithEvents so a Handles clause can receive its
    ''' Tick. A new DispatcherTimer binds to the dispatcher of the thread that creates it and starts
    ''' disabled. Its ticks therefore arrive on the thread that constructed the manager, and only
    ''' after something starts the timer. Changing Interval adjusts how often the handler runs and
    ''' nothing else here.
    ''' </summary>
    Private WithEvents _lohCompactionTimer As New DispatcherTimer With {.Interval = TimeSpan.FromHours(1)}

    ''' <summary>
    ''' Folder for downloaded update files, directly under the assembly folder: with C:\Apps\X as
    ''' that folder it becomes C:\Apps\X\Updates. The field is not ReadOnly, so later code may point
    ''' downloads elsewhere; anything that caches the path should read it again after such a change.
    ''' </summary>
    Private _downloadLocation As String = _currentLocation + "\Updates"

    ''' <summary>
    ''' Deployed files that sit next to the executable, each wrapped in a FileInformationExtended
    ''' built from the assembly folder: the executable and its config, the class libraries, their
    ''' .pdb symbol files and the static data archive. Several of these paths are also held in the
    ''' separate fields of the Files region, but as distinct instances created by their own New
    ''' calls. A new file shipped beside the executable that belongs in this set needs an entry
    ''' added here by hand.
    ''' </summary>
    Private _filesToMonitor As New List(Of FileInformationExtended) From {
        New FileInformationExtended($"{_currentLocation}\Near.exe"),
        New FileInformationExtended($"{_currentLocation}\Talmedor.dll"),
        New FileInformationExtended($"{_currentLocation}\Essence.dll"),
        New FileInformationExtended($"{_currentLocation}\Services.dll"),
        New FileInformationExtended($"{_currentLocation}\Newtonsoft.Json.dll"),
        New FileInformationExtended($"{_currentLocation}\Hardcodet.Wpf.TaskbarNotification.dll"),
        New FileInformationExtended($"{_currentLocation}\eveStaticData.zip"),
        New FileInformationExtended($"{_currentLocation}\EntityFramework.dll"),
        New FileInformationExtended($"{_currentLocation}\EntityFramework.SqlServer.dll"),
        New FileInformationExtended($"{_currentLocation}\Exceptionless.Extras.dll"),
        New FileInformationExtended($"{_currentLocation}\Exceptionless.Portable.dll"),
        New FileInformationExtended($"{_currentLocation}\Exceptionless.dll"),
        New FileInformationExtended($"{_currentLocation}\Exceptionless.Wpf.dll"),
        New FileInformationExtended($"{_currentLocation}\Near.pdb"),
        New FileInformationExtended($"{_currentLocation}\Talmedor.pdb"),
        New FileInformationExtended($"{_currentLocation}\Essence.pdb"),
        New FileInformationExtended($"{_currentLocation}\Services.pdb"),
        New FileInformationExtended($"{_currentLocation}\Near.ESI.dll"),
        New FileInformationExtended($"{_currentLocation}\Near.ESI.pdb"),
        New FileInformationExtended($"{_currentLocation}\Near.Services.Core.dll"),
        New FileInformationExtended($"{_currentLocation}\Near.Services.Core.pdb"),
        New FileInformationExtended($"{_currentLocation}\RestSharp.dll"),
        New FileInformationExtended($"{_currentLocation}\Near.exe.config"),
        New FileInformationExtended($"{_currentLocation}\YamlDotNet.dll")
    }

    ''' <summary>
    ''' Server description built from one fixed service address string. It is created with the
    ''' manager and is not ReadOnly, so code that needs another endpoint can replace the whole
    ''' object rather than edit the string here.
    ''' </summary>
    Private _serverInfo As New ServerInformation("http://deployment.example/near/ApplicationServices")

    ''' <summary>
    ''' Patcher path built from the assembly's simple name plus Patcher.exe in the assembly folder.
    ''' An assembly named Near in C:\Apps\X yields C:\Apps\X\NearPatcher.exe, which matches the
    ''' fixed path of the NearPatcher cache entry. If the assembly is renamed, this field follows
    ''' the new name but that entry does not, and the two paths no longer agree.
    ''' </summary>
    Private _patcherInfo As New FileInformationExtended(_currentLocation + "\" + Assembly.GetExecutingAssembly().GetName().Name + "Patcher.exe")

    ''' <summary>
    ''' Executable path built the same way from the assembly's simple name plus .exe. It equals the
    ''' path in _applicationInfo and the first entry of _filesToMonitor only while the assembly is
    ''' named Near. Those two use a literal file name, so a rename leaves them pointing at the old
    ''' file.
    ''' </summary>
    Private _fileToRun As New FileInformationExtended(_currentLocation + "\" + Assembly.GetExecutingAssembly().GetName().Name + ".exe")

    ''' <summary>
    ''' Unlike every other file field here, this path has no folder prefix. It is the bare name
    ''' near2.ico, so where it points depends on how FileInformationExtended treats a relative path,
    ''' not on the assembly folder.
    ''' </summary>
    Private _iconInfo As New FileInformationExtended("near2.ico")

#Region " Cache "

#Region " Directories "

    ''' <summary>
    ''' Application wide cache directories.
    ''' </summary>
    Private ReadOnly _cacheDirectories As New List(Of CacheDirectory) From {
        New CacheDirectory(_cacheCore, CacheDirectoryTypes.FullyManaged)
    }

#End Region

    ''' <summary>
    ''' Application wide known types.
    ''' </summary>
    Private ReadOnly _knownTypes As Dictionary(Of Integer, Type) = New Dictionary(Of Integer, Type) From {
        {1, GetType(UserSettings)},
        {2, GetType(Listener)},
        {3, GetType(UpdateInstruction)},
        {4, GetType(Instruction)},
        {5, GetType(KnownName)},
        {6, GetType(KnownNamesList)},
        {7, GetType(UpdateVersion)},
        {8, GetType(StructureInfo)},
        {9, GetType(StructureInfosList)},
        {10, GetType(Vector3)},
        {11, GetType(Models.TacticalMap.GateCamp.TacticalGateInformation)},
        {12, GetType(Models.TacticalMap.GateCamp.StargateInformationList)}
    }

    ''' <summary>
    ''' Application groups.
    ''' </summary>
    Private ReadOnly _knownGroups As New List(Of Talmedor.Util.Group) _
        From {New Talmedor.Util.Group("Application", 1),
            New Talmedor.Util.Group(_appName, 200, 1),
            New Talmedor.Util.Group("Critical", 2),
            New Talmedor.Util.Group("Non-Critical", 3),
            New Talmedor.Util.Group("CacheStore", 4, 200),
            New Talmedor.Util.Group("UserSettings", 5, 200),
            New Talmedor.Util.Group("ApplicationSettings", 6, 200),
            New Talmedor.Util.Group("ApplicationStyleManager", 7, 200),
            New Talmedor.Util.Group("NearManager", 8, 200),
            New Talmedor.Util.Group("ChatLogs", 9, 200),
            New Talmedor.Util.Group("IntelManager", 10, 200),
            New Talmedor.Util.Group("ApiManager", 11, 200),
            New Talmedor.Util.Group("ListenerManager", 12, 200),
            New Talmedor.Util.Group("UpdateManager", 13, 200),
            New Talmedor.Util.Group("Patcher", 14, 1),
            New Talmedor.Util.Group("IntelManager", 15, 200),
            New Talmedor.Util.Group("RadarStyleManager", 16, 200),
            New Talmedor.Util.Group("RadarStateResourceManager", 17, 200),
            New Talmedor.Util.Group("LanguageResourceManager", 18, 200),
            New Talmedor.Util.Group("ShipTypeProfileManager", 19, 200),
            New Talmedor.Util.Group("Profiles", 20, 1),
            New Talmedor.Util.Group("Examples", 21, 1),
            New Talmedor.Util.Group("AudioManager", 22, 1),
            New Talmedor.Util.Group("NigSystem", 23, 1),
            New Talmedor.Util.Group("Database", 24, 1),
            New Talmedor.Util.Group("GameLogManager", 25, 1),
            New Talmedor.Util.Group("RadarRenderer", 26, 1),
            New Talmedor.Util.Group("TacticalMap", 27, 200),
            New Talmedor.Util.Group("NameResolver", 28, 1)
        }

#Region " KnownINformations "

    ''' <summary>
    ''' Gets the known cache file informations.
    ''' </summary>
    ''' <value>Application wide cache file informations.</value>
    Public ReadOnly Property KnownCfis As New Dictionary(Of String, CacheFileInformation) From {
        {
            "UserSettings",
            New CacheFileInformation(_cacheCore + "\UserSettings.cfxml",
                                     New Integer() {3, 5},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Xml, 1)
        },
        {
            "KnownNames",
            New CacheFileInformation(_cacheCore + "\KnownNames.cfxml",
                                     New Integer() {3, 5},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Xml, 6)
        },
        {
            "PublicStructures",
            New CacheFileInformation(_cacheCore + "\PublicStructures.cfxml",
                                     New Integer() {3, 5},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Xml, 9)
        },
        {
            "PrivateStructures",
            New CacheFileInformation(_cacheCore + "\PrivateStructures.cfxml",
                                     New Integer() {3, 5},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Xml, 9)
        },
        {
            "StarGateInformations",
            New CacheFileInformation(_cacheCore + "\StarGateInformations.cfxml",
                                     New Integer() {3, 5},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Xml, 12)
        },
        {
            "ApplicationSettings",
            New CacheFileInformation(_cacheCore + "\ApplicationSettings.cfdat",
                                     New Integer() {3, 6},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Binary, 0)
        },
        {
            "ApiData",
            New CacheFileInformation(_cacheCore + "\ApiData.cfdat",
                                     New Integer() {11, 6},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Binary, 0)
        },
        {
            "ListenerData",
            New CacheFileInformation(_cacheCore + "\ListenerData.cfdat",
                                     New Integer() {12, 6},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Binary, 0)
        },
        {
            "UpdateInstructions",
            New CacheFileInformation(_cacheCore + "\Updates.cfdat",
                                     New Integer() {13, 6},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Binary, 0)
        },
        {
            "UpdateVersion",
            New CacheFileInformation(_cacheCore + "\UpdatesVersion.cfxml",
                                     New Integer() {13, 6},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Xml, 7)
        },
        {
            "NearPatcher",
            New CacheFileInformation(_currentLocation + "\NearPatcher.exe",
                                     New Integer() {14},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.External, 0)
        },
        {
            "ApplicationStyleManager",
            New CacheFileInformation(_cacheCore + "\ApplicationStyle.cfdat",
                                     New Integer() {3, 6, 7},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Binary, 0)
        },
        {
            "RadarStyleManager",
            New CacheFileInformation(_cacheCore + "\RadarStyle.cfdat",
                                     New Integer() {3, 6, 16},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Binary, 0)
        },
        {
            "RadarStateResourceManager",
            New CacheFileInformation(_cacheCore + "\RadarState.cfdat",
                                     New Integer() {3, 6, 17},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Binary, 0)
        },
        {
            "LanguageResourceManager",
            New CacheFileInformation(_cacheCore + "\Languages.cfdat",
                                     New Integer() {3, 6, 18},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Binary, 0)
        },
        {
            "ShipTypeProfileManager",
            New CacheFileInformation(_cacheCore + "\Stpm.cfdat",
                                     New Integer() {3, 6, 19},
                                     CacheExpirationTypes.None,
                                     CacheTypes.Binary, 0)
        },
        {
            "DefaultStp",
            New CacheFileInformation(_currentLocation + "\Stp\Default.stp",
                                     New Integer() {20},
                                     CacheExpirationTypes.None,
                                     CacheTypes.External, 0)
        },
        {
            "ExampleLanguage",
            New CacheFileInformation(_currentLocation + "\Languages\en-US example.xaml",
                                     New Integer() {21},
                                     CacheExpirationTypes.None,
                                     CacheTypes.External, 0)
        },
        {
            "ExampleRadarTheme",
            New CacheFileInformation(_currentLocation + "\Styles\Radar\ColorSchemes\Radar - Example.xaml",
                                     New Integer() {21},
                                     CacheExpirationTypes.None,
                                     CacheTypes.External, 0)
        },
        {
            "ExampleApplicationTheme",
            New CacheFileInformation(
                _currentLocation + "\Styles\Default\ColorSchemes\Application - Example.xaml",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Database",
            New CacheFileInformation(
                _currentLocation + "\Cache\Core\NearRecords.mdf",
                New Integer() {24},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "DatabaseLog",
            New CacheFileInformation(
                _currentLocation + "\Cache\Core\NearRecords_log.ldf",
                New Integer() {24},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "AudioManager",
            New CacheFileInformation(_cacheCore + "\Audio.cfdat",
                                     New Integer() {3, 6, 22},
                                     CacheExpirationTypes.None,
                                     Talmedor.MemoryManagement.Enums.CacheTypes.Binary, 0)
        }
    }

    ''' <summary>
    ''' Gets the known cache file informations for the tactical maps.
    ''' </summary>
    ''' <value>Application wide cache file informations.</value>
    Public ReadOnly Property TacticalMapCfis As New Dictionary(Of String, CacheFileInformation) From {
        {
            "Branch",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Branch.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Cache",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Cache.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Catch",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Catch.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Cloud Ring",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Cloud Ring.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Cobalt Edge",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Cobalt Edge.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Curse",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Curse.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Deklein",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Deklein.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Delrious",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Delrious (Delve + Querious).ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Delve",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Delve.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Detorid",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Detorid.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Esoteria",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Esoteria.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Etherium Reach",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Etherium Reach.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Fade",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Fade.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Feythabolis",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Feythabolis.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Fountain",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Fountain.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Geminate",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Geminate.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Immensea",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Immensea.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Impass",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Impass.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Insmother",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Insmother.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Malpais",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Malpais.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "North",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\North (Brach + Deklein + Pure Blind + Tribute + Venal).ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Oasa",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Oasa.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Omist",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Omist.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Outer Passage",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Outer Passage.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Outer Ring",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Outer Ring.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Paragon Soul",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Paragon Soul.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Period Basis",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Period Basis.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Perrigen Falls",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Perrigen Falls.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Providence",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Providence.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Pure Blind",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Pure Blind.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Querious",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Querious.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Scalding Pass",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Scalding Pass.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Stain",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Stain.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Tenal",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Tenal.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Tenerifis",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Tenerifis.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "The Kalevala Expanse",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\The Kalevala Expanse.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "The Spire",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\The Spire.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Tribute",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Tribute.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Vale of the Silent",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Vale of the Silent.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Venal",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Venal.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        },
        {
            "Wicked Creek",
            New CacheFileInformation(
                _currentLocation + "\TacticalMaps\Wicked Creek.ntm",
                New Integer() {21},
                CacheExpirationTypes.None,
                CacheTypes.External, 0)
        }
    }

#End Region

#End Region

#Region " Files "

    ''' <summary>
    ''' Information about our main application.
    ''' </summary>
    Private ReadOnly _applicationInfo As New FileInformationExtended(_currentLocation + "\Near.exe")

    ''' <summary>
    ''' Information about our requirement Talmedor.dll
    ''' </summary>
    Private ReadOnly _talmedorInfo As New FileInformationExtended(_currentLocation + "\Talmedor.dll")

    ''' <summary>
    ''' Information about our requirement Exceptionless.Wpf.dll
    ''' </summary>
    Private ReadOnly _exceptionlessInfo As New FileInformationExtended(_currentLocation + "\Exceptionless.Wpf.dll")

    ''' <summary>
    ''' Information about our requirement Essence.dll
    ''' </summary>
    Private ReadOnly _essenceInfo As New FileInformationExtended(_currentLocation + "\Essence.dll")

    ''' <summary>
    ''' Information about our requirement Services.dll
    ''' </summary>
    Private ReadOnly _servicesInfo As New FileInformationExtended(_currentLocation + "\Services.dll")

    ''' <summary>
    ''' Information about Newtonsoft.Json.dll
    ''' </summary>
    Private ReadOnly _newtonSoft As New FileInformationExtended(_currentLocation + "\Newtonsoft.Json.dll")

    ''' <summary>
    ''' Path of the YAML library in the assembly folder. It follows the pattern of the sibling
    ''' requirement fields, and the same path appears as the last entry of _filesToMonitor as a
    ''' separate instance.
    ''' </summary>
    Private ReadOnly _yamlDotNetInfo As New FileInformationExtended(_currentLocation + "\YamlDotNet.dll")

    ''' <summary>
    ''' Information about eveStaticData.zip
    ''' </summary>
    Private ReadOnly _eveStaticDataInfo As New FileInformationExtended(_currentLocation + "\eveStaticData.zip")

#End Region

    ''' <summary>
    ''' Release date of our current application version.
    ''' </summary>
    Private ReadOnly _releaseDate As New DateTime(2018, 12, 28)

    ''' <summary>
    ''' Command that pairs this class's ChangeForAllListenersCommand_Execute with
    ''' ChangeForAllListenersCommand_CanExecute, created once when the manager is constructed. The
    ''' property is auto-implemented, so assigning a new command raises no property-change
    ''' notification. Bindings that already read the old instance would keep using it.
    ''' </summary>
    Public Property ChangeForAllListenersCommand As VoidRelayCommand =
        New VoidRelayCommand(AddressOf ChangeForAllListenersCommand_Execute, AddressOf ChangeForAllListenersCommand_CanExecute)

    ''' <summary>
    ''' Starts as String.Empty rather than Nothing, so code that reads or compares it before any
    ''' assignment gets an empty string and needs no null check.
    ''' </summary>
    Private _listenerName As String = String.Empty

    ''' <summary>
    ''' Starts as String.Empty for the same reason: reads before the first assignment give an empty
    ''' string instead of Nothing, so length checks and concatenation work without guarding.
    ''' </summary>
    Private _newLocalName As String = String.Empty
End Class

End Namespace
