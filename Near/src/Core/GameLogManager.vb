' Turns incoming game log entries into sound alerts, tracked per listener name in lower case.
' ProcessGameLog sends faction spawn messages to a cooldown-gated spawn alert, and records both
' spawn and combat messages as the listener's latest activity. A one-second timer, started only by
' Initialize, scans that activity table. It plays an AFK alert for any listener silent longer than
' the configured seconds, then drops the listener so it alerts once until new activity arrives.
' Both dictionaries are returned by reference, so callers see and can change the live state.
Imports Essence.Core
Imports System.Collections.Concurrent
Imports System.Windows.Threading
Imports Talmedor.Deployment
Imports Near.Core.Entities
Imports Near.Core.Entities.Enums

Namespace Core
Public Class GameLogManager
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject

    Private WithEvents _userSettings As UserSettings
    Private ReadOnly _myCore As DataCore
    Private WithEvents _audio As AudioManager
    Private WithEvents _logger As Logger

    Private WithEvents _combatTimer As DispatcherTimer = New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 1)}
    ''' <summary>
    ''' Holds, per listener, the spawn message that last played a sound; its timestamp starts the
    ''' cooldown window.
    ''' </summary>
    Private ReadOnly _factionSpawnCooldowns As ConcurrentDictionary(Of String, Entities.GameLogEntities.GameLog) = New ConcurrentDictionary(Of String, Entities.GameLogEntities.GameLog)
    ''' <summary>
    ''' Holds, per listener, the latest spawn or combat message; the timer tick removes an entry
    ''' once its AFK alert has played.
    ''' </summary>
    Private ReadOnly _combatCooldowns As ConcurrentDictionary(Of String, Entities.GameLogEntities.GameLog) = New ConcurrentDictionary(Of String, Entities.GameLogEntities.GameLog)

    Public ReadOnly Property FactionSpawnCooldowns As ConcurrentDictionary(Of String, Entities.GameLogEntities.GameLog)
        Get
            Return _factionSpawnCooldowns
        End Get
    End Property

    Public ReadOnly Property CombatCooldowns As ConcurrentDictionary(Of String, Entities.GameLogEntities.GameLog)
        Get
            Return _combatCooldowns
        End Get
    End Property

    Public Sub New(core As DataCore, settings As UserSettings, audio As AudioManager, Optional logger As Logger = Nothing)
        _userSettings = settings
        _myCore = core
        _audio = audio
        _logger = logger
    End Sub

    ''' <summary>
    ''' The timer does not tick until this runs, and the audio manager given here replaces the one
    ''' from the constructor.
    ''' </summary>
    Public Sub Initialize(audio As AudioManager)
        _audio = audio
        _combatTimer.Start()
    End Sub

    Public Sub ProcessGameLog(gamelogInstance As Entities.GameLogEntities.GameLog)
        If gamelogInstance.IsFactionSpawnMsg Then
            HandleFactionSpawns(gamelogInstance)
            HandleAfkRatting(gamelogInstance)
        Else
            If gamelogInstance.Classification = GameLogMessageType.Combat Then HandleAfkRatting(gamelogInstance)
        End If
    End Sub


    Private Sub HandleFactionSpawns(gamelogInstance As Entities.GameLogEntities.GameLog)
        ' With a 60-second cooldown and the last alert at 10:00:00, a spawn at 10:00:45 is
        ' suppressed with 15 seconds left. A spawn at exactly 10:01:00 is still suppressed because
        ' the check uses <=. Suppressed spawns do not move the window's start.
        If _factionSpawnCooldowns.ContainsKey(gamelogInstance.GameLogListener.ToLowerInvariant) _
            AndAlso gamelogInstance.TimeStamp <= _factionSpawnCooldowns(gamelogInstance.GameLogListener.ToLowerInvariant).TimeStamp + New TimeSpan(0, 0, _userSettings.RattingNotificationCd) Then
            Dim timeLeft As TimeSpan = _factionSpawnCooldowns(gamelogInstance.GameLogListener.ToLowerInvariant).TimeStamp + New TimeSpan(0, 0, _userSettings.RattingNotificationCd) - gamelogInstance.TimeStamp
            Log($"Faction spawn notification cooldown for '{gamelogInstance.GameLogListener}' not yet expired: {timeLeft.TotalSeconds} seconds left...")
        Else
            ' Only a spawn that plays a sound becomes the new cooldown start.
            _audio.PlayFactionSpawnSoundNotification(gamelogInstance)
            If _factionSpawnCooldowns.ContainsKey(gamelogInstance.GameLogListener.ToLowerInvariant) Then
                _factionSpawnCooldowns(gamelogInstance.GameLogListener.ToLowerInvariant) = gamelogInstance
            Else
                _factionSpawnCooldowns.TryAdd(gamelogInstance.GameLogListener.ToLowerInvariant, gamelogInstance)
            End If
        End If
    End Sub

    Private Sub HandleAfkRatting(gamelogInstance As Entities.GameLogEntities.GameLog)
        ' Overwriting with the newest message restarts that listener's AFK countdown from its
        ' timestamp.
        If _combatCooldowns.ContainsKey(gamelogInstance.GameLogListener.ToLowerInvariant) Then
            _combatCooldowns(gamelogInstance.GameLogListener.ToLowerInvariant) = gamelogInstance
        Else
            _combatCooldowns.TryAdd(gamelogInstance.GameLogListener.ToLowerInvariant, gamelogInstance)
        End If
    End Sub

    Private Sub _combatTimer_Tick(sender As Object, e As EventArgs) Handles _combatTimer.Tick
        Dim toRemove As List(Of String) = New List(Of String)

        For Each lastLog As KeyValuePair(Of String, Entities.GameLogEntities.GameLog) In _combatCooldowns
            ' The timestamp is compared with local Date.Now. With a 120-second setting and last
            ' activity at 10:00:00, the alert plays on the first tick after 10:02:00.
            If lastLog.Value.TimeStamp + New TimeSpan(0, 0, _userSettings.RattingAfkNotification) < Date.Now Then
                _audio.PlayAfkRattingNotification(lastLog.Value)
                Log($"Played AFK notification for '{lastLog.Value.GameLogListener}'.")
                toRemove.Add(lastLog.Key)
            End If
        Next

        ' Keys are collected during the scan and removed afterwards, so each listener gets one
        ' alert per silence.
        For Each remove As String In toRemove
            If _combatCooldowns.ContainsKey(remove) Then
                Dim removed As Entities.GameLogEntities.GameLog = Nothing

                If _combatCooldowns.TryRemove(remove, removed) Then
                    Log($"Reset AFK notification for '{removed.GameLogListener}'.")
                Else
                    Log($"Could not reset AFK notification for '{removed.GameLogListener}'...")
                End If
            End If
        Next
    End Sub

    Private Sub Log(msg As String)
        ' The logger is optional; without one, messages are discarded.
        If _logger IsNot Nothing Then _logger.Log(msg, 25, 3)
    End Sub
End Class
End Namespace
