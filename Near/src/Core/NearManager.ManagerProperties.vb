' Exposes the manager's settings, subsystem managers and resolvers as properties that raise change
' notifications, so that listeners learn when an instance is swapped. Each property reads a
' private backing field. Each setter compares the new value to the stored one by reference, stores
' it only when they differ, and then calls the inherited OnPropertyChanged with the property's own
' name. Setters marked Private let only NearManager code replace an instance, while the public
' setters let outside code assign a different one.
#Region "Imports"
Imports System.Diagnostics.CodeAnalysis
Imports System.Timers
Imports System.Windows
Imports System.Windows.Threading
Imports Near.Core.DTO
Imports Near.Models.Game_Log.Characters
Imports Near.Models.TacticalMap
Imports Talmedor.Deployment
Imports Talmedor.MemoryManagement
Imports Talmedor.Styling
Imports System.ServiceModel
Imports Near.EsiConnector
Imports Near.Models.Interfaces
Imports Near.Services.Core
Imports Talmedor.Util

#End Region

Namespace Core
Partial Public Class NearManager
    Inherits NotifyPropertyChangedExtObject

#Region "Fields"
#Region "Settings"
#End Region

#Region "Managers"

#End Region

#Region "Ui Managers"


#End Region

#End Region

#Region "Properties"
#Region "Settings"
    ''' <summary>
    ''' Returns whatever was last stored, which is Nothing until NearManager assigns it. The private
    ''' setter lets any caller read the UserSettings object, but only this class can replace it.
    ''' </summary>
    Public Property Settings() As UserSettings
        Get
            Return _userSettings
        End Get
        Private Set(value As UserSettings)
            ' IsNot is a reference comparison. Assigning the same instance again does nothing and
            ' raises no notification. A different instance always raises one, even if its contents
            ' are identical. Assigning Nothing over a stored instance also raises one.
            If _userSettings IsNot value Then
                _userSettings = value
                ' The string literal must match the property name exactly. If the property is
                ' renamed without this literal, listeners keep watching a name that is never
                ' raised.
                OnPropertyChanged("Settings")
            End If
        End Set
    End Property
#End Region

#Region "Managers"

    Public Property AppSettings() As ApplicationSettings
        Get
            Return _applicationSettings
        End Get
        Private Set(value As ApplicationSettings)
            If _applicationSettings IsNot value Then
                _applicationSettings = value
                OnPropertyChanged("AppSettings")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ApplicationStyleManager and RadarStyleManager share the GuiStyleManager type but keep
    ''' separate fields. Each can hold its own instance, and each setter raises only its own name.
    ''' </summary>
    Public Property ApplicationStyleManager() As GuiStyleManager
        Get
            Return _applicationStyleManager
        End Get
        Set(ByVal value As GuiStyleManager)
            If _applicationStyleManager IsNot value Then
                _applicationStyleManager = value
                OnPropertyChanged("ApplicationStyleManager")
            End If
        End Set
    End Property

    Public Property RadarStyleManager() As GuiStyleManager
        Get
            Return _radarStyleManager
        End Get
        Set(ByVal value As GuiStyleManager)
            If _radarStyleManager IsNot value Then
                _radarStyleManager = value
                OnPropertyChanged("RadarStyleManager")
            End If
        End Set
    End Property

    ''' <summary>
    ''' RadarStateResourceManager and LanguageResourceManager are both DynamicResourceLoader slots
    ''' with separate fields. Swapping one never notifies listeners of the other.
    ''' </summary>
    Public Property RadarStateResourceManager() As DynamicResourceLoader
        Get
            Return _radarStateResourceManager
        End Get
        Set(ByVal value As DynamicResourceLoader)
            If _radarStateResourceManager IsNot value Then
                _radarStateResourceManager = value
                OnPropertyChanged("RadarStateResourceManager")
            End If
        End Set
    End Property

    Public Property LanguageResourceManager() As DynamicResourceLoader
        Get
            Return _languageResourceManager
        End Get
        Set(ByVal value As DynamicResourceLoader)
            If _languageResourceManager IsNot value Then
                _languageResourceManager = value
                OnPropertyChanged("LanguageResourceManager")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The property name differs from its backing field (_cacheStore). The notification carries the
    ''' property name CacheManager, which is what listeners subscribe to.
    ''' </summary>
    Public Property CacheManager() As CacheStore
        Get
            Return _cacheStore
        End Get
        Set(ByVal value As CacheStore)
            If _cacheStore IsNot value Then
                _cacheStore = value
                OnPropertyChanged("CacheManager")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backed by _logger, but raised as LogManager. Replacing the logger here changes only this
    ''' reference and does nothing to the instance it replaces.
    ''' </summary>
    Public Property LogManager() As Logger
        Get
            Return _logger
        End Get
        Set(ByVal value As Logger)
            If _logger IsNot value Then
                _logger = value
                OnPropertyChanged("LogManager")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like GameLogsMngr and Listeners below, this setter is private, so only NearManager itself
    ''' can swap this instance.
    ''' </summary>
    Public Property ChatLogs() As ChatLogsManager
        Get
            Return _chatLogs
        End Get
        Private Set(ByVal value As ChatLogsManager)
            If _chatLogs IsNot value Then
                _chatLogs = value
                OnPropertyChanged("ChatLogs")
            End If
        End Set
    End Property

    Public Property GameLogsMngr() As GameLogManager
        Get
            Return _gameLogsMngr
        End Get
        Private Set(ByVal value As GameLogManager)
            If _gameLogsMngr IsNot value Then
                _gameLogsMngr = value
                OnPropertyChanged("GameLogsMngr")
            End If
        End Set
    End Property

    Public Property Listeners() As ListenerManager
        Get
            Return _listeners
        End Get
        Private Set(ByVal value As ListenerManager)
            If _listeners IsNot value Then
                _listeners = value
                OnPropertyChanged("Listeners")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Patcher and DevPatcher share the UpdateManager type but use separate fields. Assigning one
    ''' instance to both stores it twice and raises each name once.
    ''' </summary>
    Public Property Patcher() As UpdateManager
        Get
            Return _patcher
        End Get
        Set(ByVal value As UpdateManager)
            If _patcher IsNot value Then
                _patcher = value
                OnPropertyChanged("Patcher")
            End If
        End Set
    End Property

    Public Property DevPatcher() As UpdateManager
        Get
            Return _devPatcher
        End Get
        Set(ByVal value As UpdateManager)
            If _devPatcher IsNot value Then
                _devPatcher = value
                OnPropertyChanged("DevPatcher")
            End If
        End Set
    End Property

    Public Property IntelMngr() As IntelManager
        Get
            Return _intelMngr
        End Get
        Set(ByVal value As IntelManager)
            If _intelMngr IsNot value Then
                _intelMngr = value
                OnPropertyChanged("IntelMngr")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The private setter means the renderer can be replaced only from inside NearManager. External
    ''' code can read it but not reassign it.
    ''' </summary>
    Public Property Renderer() As RadarRenderer
        Get
            Return _renderer
        End Get
        Private Set(ByVal value As RadarRenderer)
            If _renderer IsNot value Then
                _renderer = value
                OnPropertyChanged("Renderer")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the _tacticalMap field under the name TacticalMapMngr. Notifications use
    ''' TacticalMapMngr, not the field or type name.
    ''' </summary>
    Public Property TacticalMapMngr() As TacticalMap
        Get
            Return _tacticalMap
        End Get
        Private Set(ByVal value As TacticalMap)
            If _tacticalMap IsNot value Then
                _tacticalMap = value
                OnPropertyChanged("TacticalMapMngr")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backed by _validation, and it has a public setter, so any caller holding the manager can
    ''' swap the RegistrationSystem instance.
    ''' </summary>
    Public Property ValidationAndRegistrationManager() As RegistrationSystem
        Get
            Return _validation
        End Get
        Set(ByVal value As RegistrationSystem)
            If _validation IsNot value Then
                _validation = value
                OnPropertyChanged("ValidationAndRegistrationManager")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Public setter over _stProfileMngr, following the same reference-comparison rule as the other
    ''' managers.
    ''' </summary>
    Public Property StProfileMngr() As ShipTypeProfileManager
        Get
            Return _stProfileMngr
        End Get
        Set(ByVal value As ShipTypeProfileManager)
            If _stProfileMngr IsNot value Then
                _stProfileMngr = value
                OnPropertyChanged("StProfileMngr")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backed by _audio and raised as AudioMngr. Setting the property to the instance it already
    ''' holds raises nothing.
    ''' </summary>
    Public Property AudioMngr() As AudioManager
        Get
            Return _audio
        End Get
        Set(ByVal value As AudioManager)
            If _audio IsNot value Then
                _audio = value
                OnPropertyChanged("AudioMngr")
            End If
        End Set
    End Property

#End Region
#Region "Nigs"

    ''' <summary>
    ''' Unlike the two resolvers below, this setter is public, so the Nigs instance can be assigned
    ''' from outside the class.
    ''' </summary>
    Public Property NigSystem() As Nigs
        Get
            Return _nigs
        End Get
        Set(value As Nigs)
            If _nigs IsNot value Then
                _nigs = value
                OnPropertyChanged("NigSystem")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Typed as an interface, so any INameResolver implementation can be stored. The IsNot check
    ''' compares the implementing objects by reference.
    ''' </summary>
    Public Property NameResolver() As INameResolver
        Get
            Return _nameResolver
        End Get
        Private Set(value As INameResolver)
            If _nameResolver IsNot value Then
                _nameResolver = value
                OnPropertyChanged("NameResolver")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Also interface-typed with a private setter. Only NearManager can choose which
    ''' IKillboardResolver implementation is in use, and a change is announced as KillmailResolver.
    ''' </summary>
    Public Property KillmailResolver() As IKillboardResolver
        Get
            Return _killmailResolver
        End Get
        Private Set(value As IKillboardResolver)
            If _killmailResolver IsNot value Then
                _killmailResolver = value
                OnPropertyChanged("KillmailResolver")
            End If
        End Set
    End Property
#End Region
#End Region

End Class
End Namespace
