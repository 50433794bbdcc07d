Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Media
Imports System.Speech.Synthesis
Imports System.Windows
Imports System.Windows.Media
Imports System.Xml.Serialization
Imports Essence.Core
Imports Near.Core.Entities
Imports Near.Core.Entities.AudioEntities
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.GameLogEntities
Imports Near.Core.Entities.IntelEntities
Imports Talmedor.Deployment
Imports Talmedor.Util.EventArguments

Namespace Core
<Serializable>
Partial Public Class AudioManager
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject

#Region "Fields"

    ''' <summary>
    ''' Every dependency is excluded from serialization. The constructor creates the synthesizer,
    ''' the player and the voice list, and Initialize supplies the rest, so the class must not be
    ''' used before Initialize has run.
    ''' </summary>
    <NonSerialized>
    Private WithEvents _logger As Logger
    <NonSerialized>
    Private _myCore As DataCore
    <NonSerialized>
    Private WithEvents _userSettings As UserSettings
    <NonSerialized>
    Private WithEvents _appSetttings As ApplicationSettings
    <NonSerialized>
    Private WithEvents _nearManager As NearManager
    <NonSerialized>
    Private ReadOnly _synth As SpeechSynthesizer
    <NonSerialized>
    Private ReadOnly _mediaPlayer As MediaPlayer
    <NonSerialized>
    Private _randomGenerator As Random
    <NonSerialized>
    Private WithEvents _voices As ObservableCollection(Of AudioVoice)

#End Region

#Region "Properties"

    ''' <summary>
    ''' Not persisted because Initialize rebuilds the list from the voices installed on the machine.
    ''' </summary>
    <XmlIgnore>
    Public Property Voices As ObservableCollection(Of AudioVoice)
        Get
            Return _voices
        End Get
        Set(value As ObservableCollection(Of AudioVoice))
            ' This is a reference comparison, so assigning the same collection again raises no
            ' change notification.
            If _voices IsNot value Then
                _voices = value
                MyBase.OnPropertyChanged("Voices")
            End If
        End Set
    End Property

#End Region

#Region "Constructors"


    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Sub New()
        _synth = New SpeechSynthesizer
        _mediaPlayer = New MediaPlayer
        _voices = New ObjectModel.ObservableCollection(Of AudioVoice)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Initializes the AudioManager instance with dependencies.
    ''' </summary>
    ''' <param name="core">Instance of the global DataCore</param>
    ''' <param name="settings">The UserSettings instance</param>
    ''' <param name="appSettings">The App's global settings</param>
    ''' <param name="logger">An instance of the Logger object in order to log all important information</param>
    Public Sub Initialize(core As DataCore,
                          settings As UserSettings,
                          appSettings As ApplicationSettings, nearMngr As NearManager,
                          Optional logger As Logger = Nothing)
        _myCore = core
        _userSettings = settings
        _appSetttings = appSettings
        _nearManager = nearMngr
        _logger = logger

        ' Populate list of all installed voices
        Try
            ' Check if there's even any voices installed
            If _synth.GetInstalledVoices().Count <> 0 Then
                ' This starts False and becomes True only when an installed voice matches the
                ' saved preview voice by name, ignoring case.
                Dim voiceFound As Boolean
                For Each voice As InstalledVoice In _synth.GetInstalledVoices()
                    ' Make a new AudioVoice entry for the installed voice
                    Dim newVoice As New AudioVoice(voice.VoiceInfo.Name, voice.VoiceInfo.Culture.IetfLanguageTag)
                    ' Add it to the Voices list
                    _voices.Add(newVoice)
                    ' Check if it's the AppSetting's PreviewVoice
                    If _appSetttings.PreviewVoice IsNot Nothing AndAlso
                       voice.VoiceInfo.Name.ToLowerInvariant = _appSetttings.PreviewVoice.Name.ToLowerInvariant Then
                        ' The saved entry is swapped for the instance in Voices so the UI can
                        ' match the selection by reference.
                        voiceFound = True
                        ' It's the same, change the object to this to match it in the UI!
                        _appSetttings.PreviewVoice = newVoice
                    End If
                Next
                ' If the user had selected a preview voice, but it's not installed anymore
                ' just wipe it!
                If _appSetttings.PreviewVoice IsNot Nothing AndAlso voiceFound = False Then
                    ' A preview voice that is no longer installed is cleared rather than kept.
                    _appSetttings.PreviewVoice = Nothing
                End If
            Else
                ' Disable all audio functionality
                _userSettings.DisableVoice()
            End If
            ' AudioVolume uses the 0 to 1 scale of MediaPlayer, and the synthesizer expects 0 to
            ' 100. For example, 0.75 becomes 75.
            _synth.Volume = CInt(_userSettings.AudioVolume * 100)
        Catch ex As Exception
            ' Any failure while enumerating voices turns voice output off. The media player below
            ' still gets its volume.
            _userSettings.DisableVoice()
        End Try

        _mediaPlayer.Volume = _userSettings.AudioVolume
        ' Millisecond gives only 1000 possible seeds, from 0 to 999.
        _randomGenerator = New Random(DateTime.Now.Millisecond)
    End Sub

    ''' <summary>
    ''' To gracefully terminate the AudioManager instance
    ''' </summary>
    Public Sub OnClosing()
        ' Playback is stopped before Close and pending speech is cancelled before Dispose. After
        ' this call the instance cannot play anything.
        _mediaPlayer.Stop()
        _mediaPlayer.Close()
        _synth.SpeakAsyncCancelAll()
        _synth.Dispose()
    End Sub

#End Region

#Region "Callbacks"

    Private Sub _userSettings_AudioVolumeChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Double)) Handles _userSettings.AudioVolumeChanged

        Try
            ' The same value drives both outputs. For example, 0.4 becomes 0.4 for the player and
            ' 40 for the synthesizer.
            _mediaPlayer.Volume = e.NewValue
            _synth.Volume = CInt(e.NewValue * 100)
        Catch ex As Exception
            MessageBox.Show("Couldn't change the volume!")
            Log(String.Format("Couldn't change the volume! -- {0}", ex.Message))
        End Try
    End Sub

    Private Sub _nearManager_HandleSound(sender As Object, e As HandleAudioEventArgs) Handles _nearManager.HandleSound
        HandleSoundNotification(e.Intelligence, e.StateChange, e.IsoLevel)
    End Sub

#End Region

#Region "Sound Notification Handlers"

    ''' <summary>
    ''' Plays the appropriate sound notification for the AudioRadius that matches the provided iso level (unless that type is disabled).
    ''' </summary>
    ''' <param name="intelligence">The base Intelligence entity</param>
    ''' <param name="state">Info about the type of intel</param>
    ''' <param name="isoLevel">The radius that determines which AudioRadius settings to use; And whether or not to play audio.</param>
    Private Sub HandleSoundNotification(intelligence As SystemIntel, state As SystemStates, isoLevel As UInteger)
        ' Silent mode or missing intel suppresses every sound and leaves LastAudioNotification
        ' unchanged.
        If Not _userSettings.SilentMode AndAlso intelligence IsNot Nothing Then

            ' Get the last received intel entry
            Dim lastIntel As Intel = intelligence.GetLastReceivedIntel()

            ' Check whether the intel is from the user or someone else
            ' For that check all listeners
            Dim selfDetected As Boolean

            ' Without a last intel entry, selfDetected stays False, so IgnoreSelfAudio cannot
            ' suppress this notification.
            If lastIntel IsNot Nothing Then
                For Each currentListener As Listener In _nearManager.Listeners.Listeners
                    ' The match is an exact, case-sensitive name comparison against every
                    ' listener.
                    If currentListener.CharacterName = lastIntel.IntelProviderName Then
                        selfDetected = True
                        Exit For
                    End If
                Next
            Else
                Log("LastIntel not available -- no self check for audio...")
            End If

            ' We should ignore self intel and did detect self intel
            If _userSettings.IgnoreSelfAudio AndAlso selfDetected Then
                Log("Ignoring self...")
                Exit Sub
            End If

            ' Search for the corresponding AudioRadius notification settings
            Dim ar As AudioRadius = Nothing
            ' With no radius settings, nothing plays and the delay timestamp is not touched.
            If _userSettings.AudioRadii IsNot Nothing Then
                For Each radiusEntry As AudioRadius In _userSettings.AudioRadii
                    ' If several entries share a radius, the first one wins.
                    If radiusEntry.Radius = isoLevel Then
                        ar = radiusEntry
                        Exit For
                    End If
                Next

                ' Can't find the right radius
                If ar Is Nothing Then
                    Log($"Couldn't find radius {isoLevel}")
                    Exit Sub
                End If

                ' Check if there's no delay active
                If intelligence.LastAudioNotification <> Date.MinValue _
                   AndAlso intelligence.LastAudioNotification + New TimeSpan(0, 0, 0, 0, CInt(_userSettings.DelayBetweenAudio)) > DateTime.Now _
                   AndAlso state <> SystemStates.Clear Then
                    ' The delay hasn't yet expired
                    Log("Audio delay not yet expired.")
                    ' This is reached only inside the delay window. Date.MinValue means no earlier
                    ' notification, and Clear always bypasses the delay. DelayBetweenAudio is in
                    ' milliseconds, so 5000 blocks repeats for 5 seconds after the last
                    ' notification.
                    Exit Sub
                End If

                ' We're not at delay; we're proceeding
                Select Case ar.CurrentSoundNotification
                    Case SoundNotificationTypes.None
                        ' Leaving here skips the timestamp update, so the delay window is not
                        ' restarted.
                        Exit Sub
                    Case SoundNotificationTypes.SystemPing
                        ' Pings and custom audio only fire for states other than SystemStatus and
                        ' Clear. Those two states exit without restarting the delay.
                        If state <> SystemStates.SystemStatus AndAlso state <> SystemStates.Clear Then
                            PlaySystemPing(ar)
                        Else
                            Exit Sub
                        End If
                    Case SoundNotificationTypes.CustomAudio
                        If state <> SystemStates.SystemStatus AndAlso state <> SystemStates.Clear Then
                            PlayCustomAudioFile(ar)
                        Else
                            Exit Sub
                        End If
                    Case SoundNotificationTypes.Voice
                        ' Every state reaches PlayVoiceIntel, which decides what, if anything, is
                        ' spoken.
                        PlayVoiceIntel(intelligence, state, ar)
                    Case SoundNotificationTypes.VoiceAndPing
                        ' The ping plays only for Hostile. Other states get the voice alone.
                        If state = SystemStates.Hostile Then
                            If state <> SystemStates.SystemStatus AndAlso state <> SystemStates.Clear Then
                                PlaySystemPing(ar)
                            Else
                                Exit Sub
                            End If
                        End If
                        PlayVoiceIntel(intelligence, state, ar)
                    Case SoundNotificationTypes.VoiceAndAudio
                        ' Custom audio plays only for Hostile. Other states get the voice alone.
                        If state = SystemStates.Hostile Then
                            If state <> SystemStates.SystemStatus AndAlso state <> SystemStates.Clear Then
                                PlayCustomAudioFile(ar)
                            Else
                                Exit Sub
                            End If
                        End If
                        PlayVoiceIntel(intelligence, state, ar)
                    Case Else
                        Exit Sub
                End Select

                ' This is set whenever a sound branch ran, even if PlayVoiceIntel spoke nothing
                ' because no voice was chosen or clear notifications are off.
                intelligence.LastAudioNotification = DateTime.Now
            End If
        End If
    End Sub

    ''' <summary>
    ''' Plays/Speaks the appropriate or corresponding notification based on the provided SoundNotificationType for Faction Spawn messages.
    ''' </summary>
    ''' <param name="gameLogInstance">The GameLog instance that was determined to be a faction spawn message</param>
    Public Sub PlayFactionSpawnSoundNotification(gameLogInstance As GameLog)
        ' Faction spawns need ratting mode and apply no delay, so each call can play.
        If Not _userSettings.SilentMode AndAlso _userSettings.RattingMode Then
            ' No delay check here (?)

            If _userSettings.GeneralAudioNotificationSettings Is Nothing Then
                Exit Sub
            End If

            ' Types without a Case here play nothing.
            Select Case _userSettings.GeneralAudioNotificationSettings.CurrentSoundNotification
                Case SoundNotificationTypes.None
                    Exit Sub
                Case SoundNotificationTypes.SystemPing
                    PlaySystemPing(_userSettings.GeneralAudioNotificationSettings)
                Case SoundNotificationTypes.CustomAudio
                    PlayCustomAudioFile(_userSettings.GeneralAudioNotificationSettings)
                Case SoundNotificationTypes.Voice
                    PlayVoiceFactionSpawn(gameLogInstance, _userSettings.GeneralAudioNotificationSettings)
                Case SoundNotificationTypes.VoiceAndAudio
                    PlayCustomAudioFile(_userSettings.GeneralAudioNotificationSettings)
                    PlayVoiceFactionSpawn(gameLogInstance, _userSettings.GeneralAudioNotificationSettings)
                Case SoundNotificationTypes.VoiceAndPing
                    PlaySystemPing(_userSettings.GeneralAudioNotificationSettings)
                    PlayVoiceFactionSpawn(gameLogInstance, _userSettings.GeneralAudioNotificationSettings)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Plays/Speaks the appropriate or corresponding notification based on the provided SoundNotificationType for Afk-Ratting messages.
    ''' </summary>
    ''' <param name="gameLogInstance">The GameLog instance that was determined to be a singular pilot log-on or log-off event</param>
    Public Sub PlayAfkRattingNotification(gameLogInstance As GameLog)
        ' This adds the AfkRattingCheck flag to the faction spawn conditions, and there is still
        ' no delay.
        If Not _userSettings.SilentMode AndAlso _userSettings.RattingMode AndAlso _userSettings.AfkRattingCheck Then
            ' No delay check here (?)

            If _userSettings.GeneralAudioNotificationSettings Is Nothing Then
                Exit Sub
            End If

            Select Case _userSettings.GeneralAudioNotificationSettings.CurrentSoundNotification
                Case SoundNotificationTypes.None
                    Exit Sub
                Case SoundNotificationTypes.SystemPing
                    PlaySystemPing(_userSettings.GeneralAudioNotificationSettings)
                Case SoundNotificationTypes.CustomAudio
                    PlayCustomAudioFile(_userSettings.GeneralAudioNotificationSettings)
                Case SoundNotificationTypes.Voice
                    PlayVoiceAfkRatting(gameLogInstance, _userSettings.GeneralAudioNotificationSettings)
                Case SoundNotificationTypes.VoiceAndAudio
                    PlayCustomAudioFile(_userSettings.GeneralAudioNotificationSettings)
                    PlayVoiceAfkRatting(gameLogInstance, _userSettings.GeneralAudioNotificationSettings)
                Case SoundNotificationTypes.VoiceAndPing
                    PlaySystemPing(_userSettings.GeneralAudioNotificationSettings)
                    PlayVoiceAfkRatting(gameLogInstance, _userSettings.GeneralAudioNotificationSettings)
            End Select
        End If
    End Sub

#End Region

#Region "Sound Notifications"

    Public Sub PlayPreview()
        If _appSetttings.PreviewVoice IsNot Nothing Then
            ' Pending speech is cancelled so repeated previews replace each other instead of
            ' queuing.
            _synth.SpeakAsyncCancelAll()

            ' Culture must be a valid culture name. This constructor sits outside the Try, so an
            ' invalid name throws out of the method.
            Dim prompt As New PromptBuilder(New CultureInfo(_appSetttings.PreviewVoice.Culture))

            prompt.StartVoice(_appSetttings.PreviewVoice.Name)

            Try
                ' Non-English voices, and any voice while the language is English, speak the
                ' resources. en-US and en-GB voices under another language fall through to the
                ' fixed English line.
                If (_appSetttings.PreviewVoice.Culture <> "en-US" AndAlso _appSetttings.PreviewVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                    ' FindResource throws when a key is missing, which lands in the Catch and uses
                    ' the English fallback.
                    prompt.AppendText(DirectCast(Application.Current.FindResource("A_0"), String))
                    prompt.AppendTextWithPronunciation(DirectCast(Application.Current.FindResource("A_Capsuleer"), String), DirectCast(Application.Current.FindResource("A_CapsuleerPronunciation"), String))
                    prompt.AppendText(DirectCast(Application.Current.FindResource("A_1"), String))
                Else
                    ' ClearContent also removes the StartVoice, so the voice is started again
                    ' before the culture is set.
                    prompt.ClearContent()
                    prompt.StartVoice(_appSetttings.PreviewVoice.Name)
                    prompt.Culture = New CultureInfo("en-US")
                    prompt.AppendText("Don't worry ")
                    prompt.AppendTextWithPronunciation("capsuleer", "ˈkæpsjuːˈlɪə")
                    prompt.AppendText(" I will keep you safe!")
                End If
            Catch ex As Exception
                ' This is the same English fallback, used when any resource lookup or cast fails.
                prompt.ClearContent()
                prompt.StartVoice(_appSetttings.PreviewVoice.Name)
                prompt.Culture = New CultureInfo("en-US")
                prompt.AppendText("Don't worry ")
                prompt.AppendTextWithPronunciation("capsuleer", "ˈkæpsjuːˈlɪə")
                prompt.AppendText(" I will keep you safe!")
            End Try

            ' This closes the StartVoice that was opened in whichever branch built the prompt.
            prompt.EndVoice()

            _synth.SpeakAsync(prompt)
        End If
    End Sub

    ''' <summary>
    ''' Plays the system ping that is selected as preview ping in the UserSettings
    ''' </summary>
    Public Sub PlaySystemPingPreview()
        ' Names must match these literals exactly, including case. Any other value plays nothing.
        If Not String.IsNullOrWhiteSpace(_userSettings.PreviewSystemPing) Then
            Select Case _userSettings.PreviewSystemPing
                Case "Asterisk"
                    SystemSounds.Asterisk.Play()
                Case "Beep"
                    SystemSounds.Beep.Play()
                Case "Exclamation"
                    SystemSounds.Exclamation.Play()
                Case "Hand"
                    SystemSounds.Hand.Play()
                Case "Question"
                    SystemSounds.Question.Play()
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Plays the system sound specified for the given AudioRadius entry
    ''' </summary>
    ''' <param name="radius">The NotificationRadius entity that corresponds to the audio notification</param>
    Private Sub PlaySystemPing(radius As AudioRadius)
        Select Case radius.CurrentSystemPing
            Case SystemPings.Asterisk
                SystemSounds.Asterisk.Play()
            Case SystemPings.Beep
                SystemSounds.Beep.Play()
            Case SystemPings.Exclamation
                SystemSounds.Exclamation.Play()
            Case SystemPings.Hand
                SystemSounds.Hand.Play()
            Case SystemPings.Question
                SystemSounds.Question.Play()
        End Select
    End Sub


    ''' <summary>
    ''' Checks if the specified Notification Radius entry in the UserSettings has a CustomAudioPath defined and if so, plays the wave file it points to.
    ''' </summary>
    ''' <param name="radius">The NotificationRadius entity that corresponds to the audio notification</param>
    Private Sub PlayCustomAudioFile(radius As AudioRadius)
        ' The file must exist, and CustomAudioFilePath must be an absolute path or the Uri
        ' constructor throws.
        If radius.CustomAudioFileInfo.Exists Then
            ' Opening a new source replaces any sound the shared player is still playing.
            _mediaPlayer.Open(New Uri(radius.CustomAudioFilePath, UriKind.Absolute))
            _mediaPlayer.Play()
        End If
    End Sub


    ''' <summary>
    ''' Plays a audio notification using the Microsoft Speech Platform SpeechSynthesizer based on the current system state, display format, and UserSettings.
    ''' </summary>
    ''' <param name="radius">The NotificationRadius entity that corresponds to the audio notification</param>
    Private Sub PlayVoiceIntel(intelligence As SystemIntel, state As SystemStates, radius As AudioRadius)
        ' With no voice chosen, nothing is spoken, yet the caller still restarts the delay.
        If radius.CurrentVoice IsNot Nothing Then
            Select Case state
                Case SystemStates.Clear
                    ' Clear is announced only when ClearNotification is on.
                    If _userSettings.ClearNotification = False Then
                        Exit Sub
                    End If
                    _synth.SpeakAsync(GenerateClearMessage(intelligence, radius))
                Case SystemStates.Hostile
                    Dim callsign As String = String.Empty
                    ' A help request takes precedence over the radar render mode.
                    If intelligence.IsHelpRequested = True Then
                        _synth.SpeakAsync(GenerateHostileHelpMessage(intelligence, radius, callsign))
                    Else
                        ' Unknown and unlisted modes use the status message. The fleet-size and
                        ' ship-type messages need their specific flag, and otherwise fall back to
                        ' the status message.
                        Select Case _userSettings.CurrentRadarRenderMode
                            Case RadarRenderModes.Unknown
                                _synth.SpeakAsync(GenerateHostileStatusMessage(intelligence, radius, callsign))
                            Case RadarRenderModes.Status
                                _synth.SpeakAsync(GenerateHostileStatusMessage(intelligence, radius, callsign))
                            Case RadarRenderModes.FleetSize
                                If _userSettings.FleetSizeSpecific = True Then
                                    _synth.SpeakAsync(GenerateHostileFleetSizeMessage(intelligence, radius, callsign))
                                Else
                                    _synth.SpeakAsync(GenerateHostileStatusMessage(intelligence, radius, callsign))
                                End If
                            Case RadarRenderModes.ShipType
                                If _userSettings.ShipTypeSpecific = True Then
                                    _synth.SpeakAsync(GenerateHostileShipTypeMessage(intelligence, radius, callsign))
                                Else
                                    _synth.SpeakAsync(GenerateHostileStatusMessage(intelligence, radius, callsign))
                                End If
                            Case Else
                                _synth.SpeakAsync(GenerateHostileStatusMessage(intelligence, radius, callsign))
                        End Select
                    End If
                Case SystemStates.SystemStatus
                    _synth.SpeakAsync(GenerateStatusMessage(intelligence, radius))
            End Select
        End If
    End Sub

#End Region

End Class
End Namespace
