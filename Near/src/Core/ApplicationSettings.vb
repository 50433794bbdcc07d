Imports System.Runtime.CompilerServices
Imports Near.Core.Entities.AudioEntities
Imports Talmedor.Util

Namespace Core
    ''' <summary>
    ''' Holds per-user application state: placements for eight windows, two tab selections, the
    ''' tactical map scroll position, startup and EULA flags, a preview voice and a retrieval
    ''' timestamp. Every settable property checks whether the value changed, and only then stores it
    ''' and calls the inherited OnPropertyChanged. Listeners can therefore persist or react to
    ''' changes without being flooded by repeated identical assignments.
    ''' </summary>
    <Serializable>
    Public Class ApplicationSettings
        Inherits NotifyPropertyChangedExtObject

#Region " CustomAudioVolumeChangedEventArgs "

#End Region

#Region "Events"

        ''' <summary>
        ''' NonSerialized on an event applies to its backing delegate, so subscribers are left out
        ''' when the settings are serialized.
        ''' </summary>
        <NonSerialized>
        Public Event VoiceChanged(sender As Object, e As Talmedor.Util.EventArguments.PropertyChangedExtEventArgs(Of String))
        ''' <summary>
        ''' The payload is a PropertyChangedExtEventArgs(Of Double), so handlers receive a Double
        ''' value rather than the String that VoiceChanged carries.
        ''' </summary>
        <NonSerialized>
        Public Event CustomAudioVolumeChanged(sender As Object, e As Talmedor.Util.EventArguments.PropertyChangedExtEventArgs(Of Double))


#End Region


#Region "Constructors"

        ''' <summary>
        ''' All defaults come from the field initializers.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "Fields"

        ''' <summary>
        ''' Each window-state field starts as Nothing, so the matching property returns Nothing
        ''' until a WindowStateInfo is assigned, and code restoring a window must handle that case
        ''' on first run.
        ''' </summary>
        Private _settingsWindowState As Talmedor.Display.WindowStateInfo
        Private _mapBuilderWindowState As Talmedor.Display.WindowStateInfo
        Private _loggerWindowState As Talmedor.Display.WindowStateInfo
        Private _setupWindowState As Talmedor.Display.WindowStateInfo
        Private _radarWindowState As Talmedor.Display.WindowStateInfo
        Private _nigsWindowState As Talmedor.Display.WindowStateInfo
        Private _nisWindowState As Talmedor.Display.WindowStateInfo
        Private _tacticalMapWindowState As Talmedor.Display.WindowStateInfo
        ''' <summary>
        ''' Starts as Nothing like the window states. Only replacing the whole WsScrollInfo object
        ''' is reported as a change.
        ''' </summary>
        Private _tacticalMapScrollInfo As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WsScrollInfo
        ''' <summary>
        ''' Both tab indices start at 0, the Integer default. No range check is applied, so any
        ''' Integer, including a negative one, is stored as given.
        ''' </summary>
        Private _settingsWindowSelectedTabIndex As Integer
        Private _settingsWindowRadarSelectedTabIndex As Integer

        ''' <summary>
        ''' Update checks are on until the user turns them off.
        ''' </summary>
        Private _autoCheckUpdate As Boolean = True


        ''' <summary>
        ''' This is the folder of the executing assembly's path, cut at the last backslash with no
        ''' trailing separator. For example, "C:\Apps\Near\Near.Core.dll" gives "C:\Apps\Near". The
        ''' path must contain a backslash, because Substring throws when LastIndexOf returns -1.
        ''' </summary>
        Private ReadOnly _currentLocation As String =
                            Reflection.Assembly.GetExecutingAssembly().Location.Substring(0,
                                                                                          Reflection.Assembly.
                                                                                              GetExecutingAssembly().
                                                                                              Location.LastIndexOf(
                                                                                                  "\",
                                                                                                  StringComparison.
                                                                                                      CurrentCulture))
        ''' <summary>
        ''' A new instance starts with setup not done and the EULA not accepted, while the first-use
        ''' and first-close flags start True.
        ''' </summary>
        Private _firstTimeSetup As Boolean = False

        Private _firstTimeUse As Boolean = True

        Private _firstTimeClosed As Boolean = True

        Private _eulaAccepted As Boolean = False

        ''' <summary>
        ''' Starts False, and nothing here ties it to the other flags. It changes only through its
        ''' property setter, which notifies on each real change.
        ''' </summary>
        Private _imageBeingAccessed As Boolean = False

        ''' <summary>
        ''' Starts False and stays as last assigned. Because the field is not marked NonSerialized,
        ''' its value is kept when the settings are serialized.
        ''' </summary>
        Private _patchErrorShown As Boolean = False

        ''' <summary>
        ''' Starts as Nothing, so PreviewVoice returns Nothing until an AudioVoice is assigned.
        ''' Assigning Nothing over a stored voice later counts as a change and notifies.
        ''' </summary>
        Private _previewVoice As AudioVoice

        ''' <summary>
        ''' This field backs PublicStructuresRetrievalTime. Because the class is Serializable,
        ''' renaming the field changes the member name that binary serialization stores.
        ''' </summary>
        Private _oublicStructuresRetrievalTime As DateTime

#End Region

#Region "Props"

        ''' <summary>
        ''' The eight window-state properties share one pattern: compare references, store the new
        ''' reference, then notify.
        ''' </summary>
        Public Property SettingsWindowState As Talmedor.Display.WindowStateInfo
            Get
                Return _settingsWindowState
            End Get
            Set(value As Talmedor.Display.WindowStateInfo)
                ' Is compares references. Assigning a different WindowStateInfo with identical
                ' contents still raises PropertyChanged, and changing the stored instance in place
                ' raises nothing. The other window-state setters behave the same way.
                If (_settingsWindowState Is value) = False Then
                    ' The field is assigned before OnPropertyChanged so that a handler reading
                    ' SettingsWindowState during the notification already sees the new value.
                    ' Swapping the two lines would hand listeners the old one.
                    _settingsWindowState = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property MapBuilderWindowState As Talmedor.Display.WindowStateInfo
            Get
                Return _mapBuilderWindowState
            End Get
            Set(value As Talmedor.Display.WindowStateInfo)
                ' Assigning Nothing while the field already holds Nothing does nothing, since
                ' Nothing Is Nothing is True. Assigning Nothing over a stored instance notifies.
                If (_mapBuilderWindowState Is value) = False Then
                    _mapBuilderWindowState = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property LoggerWindowState As Talmedor.Display.WindowStateInfo
            Get
                Return _loggerWindowState
            End Get
            Set(value As Talmedor.Display.WindowStateInfo)
                If (_loggerWindowState Is value) = False Then
                    _loggerWindowState = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property SetupWindowState As Talmedor.Display.WindowStateInfo
            Get
                Return _setupWindowState
            End Get
            Set(value As Talmedor.Display.WindowStateInfo)
                If (_setupWindowState Is value) = False Then
                    _setupWindowState = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property RadarWindowState As Talmedor.Display.WindowStateInfo
            Get
                Return _radarWindowState
            End Get
            Set(value As Talmedor.Display.WindowStateInfo)
                If (_radarWindowState Is value) = False Then
                    _radarWindowState = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property NigsWindowState As Talmedor.Display.WindowStateInfo
            Get
                Return _nigsWindowState
            End Get
            Set(value As Talmedor.Display.WindowStateInfo)
                If (_nigsWindowState Is value) = False Then
                    _nigsWindowState = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property NisWindowState As Talmedor.Display.WindowStateInfo
            Get
                Return _nisWindowState
            End Get
            Set(value As Talmedor.Display.WindowStateInfo)
                If (_nisWindowState Is value) = False Then
                    _nisWindowState = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property TacticalMapWindowState As Talmedor.Display.WindowStateInfo
            Get
                Return _tacticalMapWindowState
            End Get
            Set(value As Talmedor.Display.WindowStateInfo)
                If (_tacticalMapWindowState Is value) = False Then
                    _tacticalMapWindowState = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property TacticalMapScrollInfo As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WsScrollInfo
            Get
                Return _tacticalMapScrollInfo
            End Get
            Set(value As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WsScrollInfo)
                ' This uses the same reference check as the window states. Changing scroll values
                ' on the stored WsScrollInfo raises no notification.
                If (_tacticalMapScrollInfo Is value) = False Then
                    _tacticalMapScrollInfo = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' For example, assigning 2 when the index is 1 stores 2 and notifies once, while assigning
        ''' 2 again compares equal and leaves everything as it is.
        ''' </summary>
        Public Property SettingsWindowSelectedTabIndex As Integer
            Get
                Return _settingsWindowSelectedTabIndex
            End Get
            Set(value As Integer)
                ' This is a value comparison, so setting the current index again raises nothing.
                If _settingsWindowSelectedTabIndex <> value Then
                    _settingsWindowSelectedTabIndex = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' This selection is independent of SettingsWindowSelectedTabIndex, and changing one never
        ''' touches the other.
        ''' </summary>
        Public Property SettingsWindowRadarSelectedTabIndex As Integer
            Get
                Return _settingsWindowRadarSelectedTabIndex
            End Get
            Set(value As Integer)
                If _settingsWindowRadarSelectedTabIndex <> value Then
                    _settingsWindowRadarSelectedTabIndex = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property AutoCheckUpdate As Boolean
            Get
                Return _autoCheckUpdate
            End Get
            Set(value As Boolean)
                ' The early return on an unchanged value means repeated assignments raise no
                ' notification.
                If _autoCheckUpdate = value Then Return
                _autoCheckUpdate = value
                OnPropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' The value is computed once when the instance is built and never updated. Under runtime
        ''' serialization, constructors and field initializers do not run on restore, so a restored
        ''' instance keeps the path recorded when it was saved, which may differ from the folder the
        ''' assembly now runs from.
        ''' </summary>
        Public ReadOnly Property CurrentLocation As String
            Get
                Return _currentLocation
            End Get
        End Property

        ''' <summary>
        ''' The first-run and EULA flags use value comparison. For example, setting FirstTimeSetup
        ''' to False on a new instance, where it already is False, raises no notification.
        ''' </summary>
        Public Property FirstTimeSetup As Boolean
            Get
                Return _firstTimeSetup
            End Get
            Set(value As Boolean)
                If _firstTimeSetup <> value Then
                    _firstTimeSetup = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property FirstTimeUse As Boolean
            Get
                Return _firstTimeUse
            End Get
            Set(value As Boolean)
                If _firstTimeUse <> value Then
                    _firstTimeUse = value
                    OnPropertyChanged()
                End If
            End Set
        End Property


        Public Property FirstTimeClosed As Boolean
            Get
                Return _firstTimeClosed
            End Get
            Set(value As Boolean)
                If _firstTimeClosed <> value Then
                    _firstTimeClosed = value
                    OnPropertyChanged()
                End If
            End Set
        End Property


        ''' <summary>
        ''' Setting this flag changes nothing else, because FirstTimeSetup, FirstTimeUse,
        ''' FirstTimeClosed and EulaAccepted are each stored independently.
        ''' </summary>
        Public Property EulaAccepted As Boolean
            Get
                Return _eulaAccepted
            End Get
            Set(value As Boolean)
                If _eulaAccepted <> value Then
                    _eulaAccepted = value
                    OnPropertyChanged()
                End If
            End Set
        End Property


        Public Property ImageBeingAccessed As Boolean
            Get
                Return _imageBeingAccessed
            End Get
            Set(value As Boolean)
                If _imageBeingAccessed <> value Then
                    _imageBeingAccessed = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property PatchErrorShown As Boolean
            Get
                Return _patchErrorShown
            End Get
            Set(value As Boolean)
                If _patchErrorShown <> value Then
                    _patchErrorShown = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property PreviewVoice As AudioVoice
            Get
                Return _previewVoice
            End Get
            Set(value As AudioVoice)
                ' This is a reference comparison, so only assigning a different AudioVoice
                ' instance raises PropertyChanged.
                If _previewVoice IsNot value Then
                    _previewVoice = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Until a time is assigned, the getter returns DateTime.MinValue, since the backing field
        ''' is a structure with no initializer.
        ''' </summary>
        Public Property PublicStructuresRetrievalTime As DateTime
            Get
                Return _oublicStructuresRetrievalTime
            End Get
            Set(value As DateTime)
                ' DateTime equality compares ticks only. A value that differs only in Kind counts
                ' as unchanged and raises nothing.
                If _oublicStructuresRetrievalTime <> value Then
                    _oublicStructuresRetrievalTime = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' The body is empty, so calling this has no effect. With CallerMemberName, a call that
        ''' omits the argument receives the calling member's name as propName.
        ''' </summary>
        Protected Sub InternalPropertyChanged(<CallerMemberName> Optional propName As String = Nothing)
        End Sub

#End Region

    End Class
End Namespace
