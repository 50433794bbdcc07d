Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Threading
Imports Exceptionless
Imports Near.Activity.Core
Imports Near.Core.Logging.Interfaces
Imports Near.Core.Storage
Imports Near.Eve
Imports Near.Interfaces
Imports Near.Models
Imports Near.Services.Core
Imports Near.Views.Windows
Imports Newtonsoft.Json.Linq
Imports Talmedor.FileSystem

Namespace Core
    Partial Public Class NearManager
        Inherits Talmedor.Util.NotifyPropertyChangedExtObject

#Region "Update"

        ''' <summary>
        ''' Each event here is declared with a named delegate type, so that delegate sets the
        ''' handler signature. In VB, RaiseEvent with no subscribers does nothing. Handlers run one
        ''' after another on whichever thread raises the event.
        ''' </summary>
        Public Event UpdateAvailable As UpdateAvailableEventHandler
        Public Event UpdateDownloadStarted As UpdateDownloadStartedEventHandler
        Public Event UpdateDownloadFinished As UpdateDownloadFinishedEventHandler

#End Region

#Region "Overlays"

        ''' <summary>
        ''' These events report changes to overlay window settings, one event per setting. A view
        ''' that listens to only one of them will not see changes to the others.
        ''' </summary>
        Public Event RadarResizeEnabledChanged As RadarResizeEnabledChangedEventHandler
        Public Event RadarTopMostChanged As RadarTopMostChangedEventHandler
        Public Event TacticalMapTopMostChanged As TacticalMapTopMostChangedEventHandler
        Public Event TacticalMapFullScreenChanged As TacticalMapFullScreenChangedEventHandler

#End Region

#Region "Intel"

        ''' <summary>
        ''' Subscribers receive this through the class's public event, so any number of views can
        ''' listen to the same intel notice.
        ''' </summary>
        Public Event NewIntelRendered As NewIntelRenderedEventHandler

#End Region

#Region " View Information "

        ''' <summary>
        ''' These two are requests to show information views, not changes of state, so nothing here
        ''' stores what was last requested.
        ''' </summary>
        Public Event ShowExtendedInformation As ShowExtendedInformationEventHandler
        Public Event ShowNis As ShowNisEventHandler

#End Region

#Region " NearEvents "

        ''' <summary>
        ''' A handler for RadarAutoHideTimeChanged gets its data only through the delegate's
        ''' arguments, because no matching property is exposed in this part of the class.
        ''' </summary>
        Public Event RadarAutoHideTimeChanged As RadarAutoHideTimeChangedEventHandler
        Public Event UserBlocked As UserBlockedEventHandler

#End Region

#Region "Sound Events"

        ''' <summary>
        ''' One event carries all sound requests, so each handler must work out from its arguments
        ''' which sound applies.
        ''' </summary>
        Public Event HandleSound As HandleSoundEventHandler

#End Region

#Region "NIGS"

        Public Event NigsTopMostChanged As NigsTopMostChangedEventHandler
        Public Event NigsResizeEnabledChanged As NigsResizeEnabledChangedEventHandler

#End Region

#Region "NIS"

        ''' <summary>
        ''' These are completion events, so subscribers learn the outcome of the search or add only
        ''' through them, not from a return value.
        ''' </summary>
        Public Event NisAddKnownNameCompleted As NisAddKnownNameCompletedEventHandler
        Public Event NisSearchForCharacterCompleted As NisSearchForCharacterCompletedEventHandler

#End Region

#Region "ASN Events"

        Public Event LastActivityDbQueryCompleted As LastActivityDbQueryCompletedEventHandler

#End Region

#Region "Session"

        ''' <summary>
        ''' A handler that needs the current character or location must read it from the event's
        ''' arguments, because this part stores neither.
        ''' </summary>
        Public Event NewSessionLocation As NewSessionLocationEventHandler
        Public Event ActiveCharacterChanged As ActiveCharacterChangedEventHandler

#End Region

#Region "Versioning"

        ''' <summary>
        ''' Each version property below only returns its backing field and does no lookup of its
        ''' own, so it shows whatever the class last stored there.
        ''' </summary>
        Public ReadOnly Property ApplicationInfo As FileInformationExtended
            Get
                Return _applicationInfo
            End Get
        End Property

        Public ReadOnly Property TalmedorInfo As FileInformationExtended
            Get
                Return _talmedorInfo
            End Get
        End Property

        Public ReadOnly Property ExceptionlessInfo As FileInformationExtended
            Get
                Return _exceptionlessInfo
            End Get
        End Property

        Public ReadOnly Property EssenceInfo As FileInformationExtended
            Get
                Return _essenceInfo
            End Get
        End Property

        Public ReadOnly Property ServicesInfo As FileInformationExtended
            Get
                Return _servicesInfo
            End Get
        End Property

        ''' <summary>
        ''' This property has no "Info" suffix, unlike the others. Bindings and callers must use the
        ''' name exactly as written.
        ''' </summary>
        Public ReadOnly Property NewtonSoft As FileInformationExtended
            Get
                Return _newtonSoft
            End Get
        End Property

        Public ReadOnly Property YamlDotNetInfo As FileInformationExtended
            Get
                Return _yamlDotNetInfo
            End Get
        End Property

        Public ReadOnly Property EveStaticDataInfo As FileInformationExtended
            Get
                Return _eveStaticDataInfo
            End Get
        End Property

        Public ReadOnly Property ReleaseDate As String
            Get
                ' "d" is the short date pattern of the calling thread's culture, so the same
                ' release date reads differently per user locale. Never parse this string back
                ' with a fixed format.
                Return _releaseDate.ToString("d", Thread.CurrentThread.CurrentCulture)
            End Get
        End Property

#End Region

#Region "Webserver"

        ''' <summary>
        ''' The getter is public but the setter is private. Only code inside NearManager can replace
        ''' the status object, while views can still bind to it and read it.
        ''' </summary>
        Public Property Server As Near.Models.Status.ServerStatusInfo
            Get
                Return _serverStatus
            End Get
            Private Set(value As Near.Models.Status.ServerStatusInfo)
                ' This is a reference comparison. Assigning the same instance again raises
                ' nothing, and changes made inside the current instance do not raise "Server" here
                ' either.
                If _serverStatus IsNot value Then
                    _serverStatus = value
                    ' The name must match the property exactly, or bound views will not refresh.
                    OnPropertyChanged("Server")
                End If
            End Set
        End Property

#End Region

    End Class
End Namespace
