' Declares the public events through which NearManager, a partial class deriving from
' NotifyPropertyChangedExtObject, reports log searches and analysis, log messages, name
' validation, listener information, update checks and downloads.
Imports Talmedor.Util

Namespace Core
Partial Public Class NearManager
    Inherits NotifyPropertyChangedExtObject

    ''' <summary>
    ''' Each event is typed by its own delegate, so a handler must match that delegate's signature,
    ''' and raising an event with no subscribers does nothing.
    ''' </summary>
    Public Event LogSearchComplete As LogSearchCompleteEventHandler
    Public Event LogSearchStart As LogSearchStartEventHandler
    Public Event LogSearchCancelled As LogSearchCancelledEventHandler
    Public Event LogAnalysisInitialization As LogAnalysisInitializationEventHandler
    Public Event LogAnalysisStart As LogAnalysisStartEventHandler
    Public Event LogAnalyzed As LogAnalyzedEventHandler
    Public Event LogAnalysisComplete As LogAnalysisCompleteEventHandler

    Public Event NewLogMessage As NewLogMessageEventHandler

    Public Event NameValidationStarted As NameValidationStartedEventHandler
    Public Event NameValidationEnded As NameValidationEndedEventHandler
    Public Event DuplicateListener As DuplicateListenerEventHandler

    ''' <summary>
    ''' Subscribers attach with AddHandler or a WithEvents field with Handles, and handlers run
    ''' synchronously on whichever thread raises the event.
    ''' </summary>
    Public Event RetrieveListenerInfoStarted As RetrieveListenerInfoStartedEventHandler
    Public Event ListenerInfoRetrieved As ListenerInfoRetrievedEventHandler
    Public Event RetrieveListenerInfoEnded As RetrieveListenerInfoEndedEventHandler

    Public Event UpdateActiveListenerInfoStarted As UpdateActiveListenerInfoStartedEventHandler
    Public Event UpdateActiveListenerInfoEnded As UpdateActiveListenerInfoEndedEventHandler

    Public Event CheckForUpdatesStarted As CheckForUpdatesStartedEventHandler
    Public Event CheckForUpdatesEnded As CheckForUpdatesEndedEventHandler
    Public Event UpdateErrorOccurred As UpdateErrorOccurredEventHandler

    ''' <summary>
    ''' Visual Basic lets only NearManager itself raise these events through RaiseEvent, so every
    ''' partial file of the class can raise them but outside code cannot.
    ''' </summary>
    Public Event DownloadedNrOfBytesText As DownloadedNrOfBytesTextEventHandler
    Public Event DownloadedNrOfBytes As DownloadedNrOfBytesEventHandler
    Public Event DownloadCancelled As DownloadCancelledEventHandler

End Class
End Namespace
