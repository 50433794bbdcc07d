' Serializable settings record with change notification that describes how one audio notice plays:
' the radius it applies to, the sound type, the system ping, the TTS voice and an optional custom
' audio file. Radius, notification and ping are written as XML attributes. Each setter raises
' PropertyChanged only when the stored value actually differs. AudioManager reads CurrentVoice
' when it builds spoken help messages.
Imports Near.Core.Entities.Enums
Imports System.Xml.Serialization
Imports Talmedor.FileSystem
Imports Talmedor.Util

Namespace Core.Entities.AudioEntities

#Region "Audio Radius"

    ''' <summary>
    ''' An entity that holds information on how to play an audio notice.
    ''' </summary>
    <Serializable>
    Public Class AudioRadius
        Inherits NotifyPropertyChangedExtObject

        Private _radius As UInteger
        Private _currentSoundNotification As SoundNotificationTypes
        Private _currentSystemPing As Enums.SystemPings
        Private _currentVoice As AudioVoice
        Private _customAudioFilePath As String

        ''' <summary>
        ''' 	Radius in which to play this audio in conjunction with its partners in the list
        ''' </summary>
        <XmlAttribute()>
        Public Property Radius As UInteger
            Get
                Return _radius
            End Get

            Set(value As UInteger)
                If _radius <> value Then
                    _radius = value
                    OnPropertyChanged("Radius")
                End If
            End Set
        End Property

        <XmlAttribute(AttributeName:="Notification")>
        Public Property CurrentSoundNotification As SoundNotificationTypes
            Get
                Return _currentSoundNotification
            End Get
            Set(value As SoundNotificationTypes)
                If _currentSoundNotification <> value Then
                    _currentSoundNotification = value
                    OnPropertyChanged("CurrentSoundNotification")
                End If
            End Set
        End Property

        <XmlAttribute(AttributeName:="SystemPing")>
        Public Property CurrentSystemPing As SystemPings
            Get
                Return _currentSystemPing
            End Get
            Set(value As SystemPings)
                If _currentSystemPing <> value Then
                    _currentSystemPing = value
                    OnPropertyChanged("CurrentSystemPing")
                End If
            End Set
        End Property

        Public Property CurrentVoice As AudioVoice
            Get
                Return _currentVoice
            End Get
            Set(value As AudioVoice)
                ' Compares references with IsNot, not AudioVoice's overloaded equality. Assigning
                ' a distinct but equal voice object therefore still replaces the stored one and
                ' raises a notification.
                If _currentVoice IsNot value Then
                    _currentVoice = value
                    OnPropertyChanged("CurrentVoice")
                End If
            End Set
        End Property


        Public Property CustomAudioFilePath As String
            Get
                Return _customAudioFilePath
            End Get
            Set(value As String)
                ' VB string comparison treats Nothing and an empty string as equal, so switching
                ' between the two raises no notification.
                If _customAudioFilePath <> value Then
                    _customAudioFilePath = value
                    OnPropertyChanged("CustomAudioFilePath")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A new FileInformation is built from the current path on every read; nothing is cached.
        ''' </summary>
        Public ReadOnly Property CustomAudioFileInfo As FileInformation
            Get
                Dim f = New FileInformation(_customAudioFilePath)
                Return f
            End Get
        End Property

        ''' <summary>
        ''' Defaults are no notification, the Hand ping and radius 0, and CurrentVoice stays Nothing
        ''' until it is assigned.
        ''' </summary>
        Public Sub New()
            _currentSoundNotification = SoundNotificationTypes.None
            _currentSystemPing = Enums.SystemPings.Hand

        End Sub

        Public Sub New(r As UInteger)
            _currentSoundNotification = SoundNotificationTypes.None
            _currentSystemPing = Enums.SystemPings.Hand
            _radius = r
        End Sub

        ''' <summary>
        ''' For example, radius 5 with notification None gives "Radius 5: None".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("Radius {0}: {1}", _radius, _currentSoundNotification.ToString())
        End Function
    End Class

#End Region
End Namespace
