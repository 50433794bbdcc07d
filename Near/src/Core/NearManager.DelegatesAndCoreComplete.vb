' Responds once the data core reports that it has finished loading, and declares the delegate
' types behind the manager's events. On completion, the handler first waits briefly for the
' language resource manager and the audio object to exist. It then initializes user settings with
' them, publishes the core through ApplicationConstants and initializes the chat logs. Next it
' forwards the completion event to its own subscribers and awaits client registration and
' validation, raising UserBlocked if that returns False. Finally it starts the large object heap
' compaction timer.
Imports Essence.Core
Imports Near.Core.Entities
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.NigsEntities
Imports Near.Util
Imports System.ServiceModel
Imports System.Threading
Imports System.Windows.Interop
Imports Essence.Core.Util.Helpers
Imports Exceptionless
Imports Near.Core.Audio
Imports Talmedor.Deployment.EventArguments
Imports Talmedor.Util.EventArguments

Namespace Core
Partial Public Class NearManager
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject

#Region "Delegates"

    ''' <summary>
    ''' Each delegate fixes the signature of one manager event; those taking
    ''' PropertyChangedExtEventArgs(Of T) carry the changed value typed as T, here a character,
    ''' Boolean or ULong.
    ''' </summary>
    Public Delegate Sub ActiveCharacterChangedEventHandler(sender As Object, e As PropertyChangedExtEventArgs(Of NigsCharacter))
    Public Delegate Sub AllowMultipleInstancesChangedEventHandler(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))
    Public Delegate Sub CheckForUpdatesEndedEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub CheckForUpdatesStartedEventHandler(sender As Object, e As EventArgs)
    ''' <summary>
    ''' DataTableLinkDelegate and DataTableLinkEventHandler share an identical signature, as do the
    ''' other Delegate and EventHandler pairs below, so a method matching one also matches its
    ''' partner.
    ''' </summary>
    Public Delegate Sub DataTableLinkDelegate(sender As Object, e As DataTableLinkEventArgs)
    Public Delegate Sub DataTableLinkEventHandler(sender As Object, e As DataTableLinkEventArgs)
    Public Delegate Sub DataTableReadDelegate(sender As Object, e As DataTableReadEventArgs)
    Public Delegate Sub DataTableReadEventHandler(sender As Object, e As DataTableReadEventArgs)
    Public Delegate Sub DebugModeChangedEventHandler(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))
    Public Delegate Sub DownloadCancelledEventHandler(sender As Object, e As DownloadEventArgs)
    Public Delegate Sub DownloadedNrOfBytesEventHandler(sender As Object, e As DownloadEventArgs)
    Public Delegate Sub DownloadedNrOfBytesTextEventHandler(sender As Object, e As DownloadEventArgs)
    ''' <summary>
    ''' Unlike most handlers here, the second argument is the Listener object itself rather than an
    ''' EventArgs type.
    ''' </summary>
    Public Delegate Sub DuplicateListenerEventHandler(sender As Object, e As Listener)
    Public Delegate Sub HandleSoundEventHandler(sender As Object, e As HandleAudioEventArgs)
    Public Delegate Sub LastActivityDbQueryCompletedEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub ListenerInfoRetrievedEventHandler(sender As Object, e As GetListenerInfoEventArgs)
    Public Delegate Sub ListenerInfoDelegate(sender As Object, e As GetListenerInfoEventArgs)
    Public Delegate Sub LogAnalysisCompleteEventHandler(sender As Object, e As LogAnalysisEventArgs)
    Public Delegate Sub LogAnalysisDelegate(sender As Object, e As LogAnalysisEventArgs)
    Public Delegate Sub LogAnalysisInitializationEventHandler(sender As Object, e As LogAnalysisEventArgs)
    Public Delegate Sub LogAnalysisStartEventHandler(sender As Object, e As LogAnalysisEventArgs)
    Public Delegate Sub LogAnalyzedEventHandler(sender As Object, e As LogAnalysisEventArgs)
    Public Delegate Sub LogSearchCancelledEventHandler(sender As Object, e As LogSearchEventArgs)
    Public Delegate Sub LogSearchCompleteEventHandler(sender As Object, e As LogSearchEventArgs)
    Public Delegate Sub LogSearchDelegate(sender As Object, e As LogSearchEventArgs)
    Public Delegate Sub LogSearchStartEventHandler(sender As Object, e As LogSearchEventArgs)
    Public Delegate Sub ModifyDataCoreCompleteEventHandler(sender As Object, e As ModifyDataCoreCompleteEventArgs)
    Public Delegate Sub NameValidationDelegate(sender As Object, e As NameValidationEventArgs)
    Public Delegate Sub NameValidationEndedEventHandler(sender As Object, e As NameValidationEventArgs)
    Public Delegate Sub NameValidationStartedEventHandler(sender As Object, e As NameValidationEventArgs)
    Public Delegate Sub NewIntelRenderedEventHandler(sender As Object, e As NewIntelRenderedEventArgs)
    Public Delegate Sub NewLogMessageDelegate(sender As Object, e As LogMessageEventArgs)
    Public Delegate Sub NewLogMessageEventHandler(sender As Object, e As LogMessageEventArgs)
    Public Delegate Sub NewSessionLocationEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub NigsResizeEnabledChangedEventHandler(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))
    Public Delegate Sub NigsTopMostChangedEventHandler(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))
    Public Delegate Sub NisAddKnownNameCompletedEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub NisSearchForCharacterCompletedEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub RadarAutoHideTimeChangedEventHandler(sender As Object, e As PropertyChangedExtEventArgs(Of ULong))
    Public Delegate Sub RadarResizeEnabledChangedEventHandler(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))
    Public Delegate Sub RadarTopMostChangedEventHandler(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))
    Public Delegate Sub RetrieveListenerInfoEndedEventHandler(sender As Object, e As GetListenerInfoEventArgs)
    Public Delegate Sub RetrieveListenerInfoStartedEventHandler(sender As Object, e As GetListenerInfoEventArgs)
    Public Delegate Sub ShowExtendedInformationEventHandler(sender As Object, e As Near.EventArguments.ShowExtendedInfoEventArgs)
    Public Delegate Sub ShowNisEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub SubSystemsSavedEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub TacticalMapFullScreenChangedEventHandler(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))
    ''' <summary>
    ''' Passes the loaded TacticalMap model directly instead of wrapping it in event arguments.
    ''' </summary>
    Public Delegate Sub TacticalMapLoadedEventHandler(sender As Object, tm As Near.Models.TacticalMap.TacticalMap)
    Public Delegate Sub TacticalMapTopMostChangedEventHandler(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean))
    Public Delegate Sub UpdateActiveListenerInfoEndedEventHandler(sender As Object, e As GetListenerInfoEventArgs)
    Public Delegate Sub UpdateActiveListenerInfoStartedEventHandler(sender As Object, e As GetListenerInfoEventArgs)
    Public Delegate Sub UpdateAvailableEventHandler(sender As Object, e As UpdateAvailableEventArgs)
    Public Delegate Sub UpdateDownloadFinishedEventHandler(sender As Object, e As UpdateDownloadStartedEventArgs)
    Public Delegate Sub UpdateDownloadStartedEventHandler(sender As Object, e As UpdateDownloadStartedEventArgs)
    Public Delegate Sub UpdateErrorOccurredEventHandler(sender As Object, e As MessageEventArgs)
    Public Delegate Sub UserBlockedEventHandler(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Passes the loaded UserSettings instance directly as the second argument.
    ''' </summary>
    Public Delegate Sub UserSettingsLoadedEventHandler(sender As Object, u As UserSettings)

#End Region

#Region "Core"

#Region "CoreComplete"

    ''' <summary>
    '''     Occurs when the Core is fully initialized
    ''' </summary>
    Private Async Sub _myCore_ModifyDataCoreComplete(sender As Object, e As ModifyDataCoreCompleteEventArgs) Handles _myCore.ModifyDataCoreComplete

        ' Counts polling attempts so the wait below stays bounded.
        Dim count = 0

        ' Polls every 250 ms until both the language resource manager and the audio object are
        ' set, since settings initialization below needs both.
        While _languageResourceManager Is Nothing OrElse _audio Is Nothing
            Await Task.Delay(250)
            count += 1

            ' After the fifth delay, about 1.25 seconds in total, the loop exits and
            ' initialization continues even if either object is still Nothing.
            If count = 5 Then Exit While
        End While

        ' Runs before the global assignment and before the event is forwarded, so subscribers find
        ' user settings already bound to this core, language resources and audio.
        _userSettings.InitializeUserSettings(_myCore, _languageResourceManager, _audio)
        ' Makes the core reachable process-wide; this happens only after the core has reported
        ' completion.
        ApplicationConstants.DataCore = _myCore

        ' Chat logs are initialized before subscribers are notified, so handlers of the forwarded
        ' event can use them.
        _chatLogs.Initialize()
        ' Re-raises with the core's original sender and arguments rather than Me, so subscribers
        ' see the same event data the core produced.
        RaiseEvent ModifyDataCoreComplete(sender, e)

        ' The null-conditional call means a missing validation object gives Nothing instead of a
        ' task.
        Dim result As Task(Of Boolean) = _validation?.RegisterAndValidateClient()

        ' UserBlocked fires only when validation completes with False; it passes Nothing as its
        ' event arguments.
        If Not Await result Then RaiseEvent UserBlocked(Me, Nothing)

        'Start the Compaction Timer
        _lohCompactionTimer.Start()
    End Sub

#End Region

#End Region

End Class
End Namespace
