' Holds the shared state of a chat-log manager: collaborating services and two directory watchers
' bound with WithEvents, three name-keyed tables of compiled regular expressions, flags and a lock
' for log searching, and two observable progress flags. Search and analysis each report their
' lifecycle through events, and the progress properties raise PropertyChanged so bound views can
' follow them.
Imports Talmedor.Util
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Windows.Threading
Imports Near.Core.Entities.IntelEntities
Imports Essence.Core.Enums
Imports Essence.Core.Constants
Imports Talmedor.FileSystem
Imports Talmedor.Deployment
Imports Near.Services.Core


Namespace Core

Partial Public Class ChatLogsManager
    Inherits NotifyPropertyChangedExtObject

#Region " Members & Properties "

    ''' <summary>
    ''' WithEvents lets Handles clauses in this class subscribe to these objects' events, and
    ''' assigning a new object moves the subscription to it.
    ''' </summary>
    Dim WithEvents _userSettings As UserSettings
    Dim WithEvents _listeners As ListenerManager
    Dim WithEvents _logger As Logger
    Dim ReadOnly _myCore As Essence.Core.DataCore
    Dim WithEvents _intelMngr As IntelManager
    Dim WithEvents _gameLogsMngr As GameLogManager
    Dim WithEvents _nis As Nigs
    Dim WithEvents _chatLogDirectoryWatcher As FileSysWatcher
    Dim WithEvents _gameLogDirectoryWatcher As FileSysWatcher

    ''' <summary>
    ''' ReadOnly fixes only the dictionary reference; its entries can still be added or replaced.
    ''' </summary>
    Private ReadOnly _patternsTable As Dictionary(Of String, System.Text.RegularExpressions.Regex)
    Private ReadOnly _intelPatternsTable As Dictionary(Of String, System.Text.RegularExpressions.Regex)
    Private ReadOnly _gameLogPatternsTable As Dictionary(Of String, System.Text.RegularExpressions.Regex)

    Private _cancelLogSearch As Boolean
    Private _disableLogSearch As Boolean
    ''' <summary>
    ''' Held for writing while the log files are searched.
    ''' </summary>
    Private ReadOnly _threadLock As New System.Threading.ReaderWriterLockSlim()

    Private _logSearchInProgress As Boolean
    Public Property LogSearchInProgress() As Boolean
        Get
            Return Me._logSearchInProgress
        End Get
        Set(ByVal value As Boolean)
            ' The comparison makes PropertyChanged fire only on a real change, so setting True
            ' twice notifies listeners once.
            If Me._logSearchInProgress <> value Then
                Me._logSearchInProgress = value
                Me.OnPropertyChanged("LogSearchInProgress")
            End If
        End Set
    End Property

    Event LogSearchComplete As LogSearchCompleteEventHandler
    Event LogSearchCancelled As LogSearchCancelledEventHandler
    Event LogSearchStart As LogSearchStartEventHandler

    Private _logAnalysisInProgress As Boolean
    Public Property LogAnalysisInProgress() As Boolean
        Get
            Return Me._logAnalysisInProgress
        End Get
        Set(ByVal value As Boolean)
            If Me._logAnalysisInProgress <> value Then
                Me._logAnalysisInProgress = value
                Me.OnPropertyChanged("LogAnalysisInProgress")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Analysis declares no cancellation event, unlike search.
    ''' </summary>
    Event LogAnalysisInitialization As LogAnalysisInitializationEventHandler
    Event LogAnalysisStart As LogAnalysisStartEventHandler
    Event LogAnalyzed As LogAnalyzedEventHandler
    Event LogAnalysisComplete As LogAnalysisCompleteEventHandler


#End Region


End Class

End Namespace
