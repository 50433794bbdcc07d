' Holds the shared state and the bindable surface of the Nigs partial class: task queue,
' known-name stores, character collections, events and status strings for the UI. Known names are
' kept in two places, a concurrent dictionary keyed by character name and an observable collection
' for binding, and the ignore command keeps both in step with the matching character. Character
' changes go onto the concurrent task queue as NigsTask items instead of being written directly.
' Every property setter here stores the new value and raises change notification only when it
' differs from the old one, so re-assigning an equal value causes no UI refresh.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Data.Entity
Imports System.Net.Http.Headers
Imports System.Reflection
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports Exceptionless.Wpf
Imports Near.Core.Entities
Imports Near.Core.Entities.Base
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.EVE
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.Entities.StatsEntities
Imports Near.ESI.Core
Imports Near.ESI.Core.Entities.ESI2.Affiliation
Imports Near.Models
Imports Near.Models.Enums
Imports Near.Models.TacticalMap
Imports Near.Util
Imports Essence.Core
Imports Near.Models.Activities
Imports Near.Models.Views
Imports Talmedor.Util.Commands
Imports Talmedor.Util
Imports Near.Core.Entities.Dtos
Imports Near.Messages
Imports Near.Models.Contexts
Imports Talmedor.Deployment
Imports Near.Models.Interfaces

Namespace Core
    Partial Public Class Nigs
        Inherits NotifyPropertyChangedExtObject

#Region "Member Variables"
#Region "Timers"


#End Region

#Region "User Settings"

        Private WithEvents _userSettings As UserSettings

#End Region

#Region "Renderer"

        Private WithEvents _renderer As RadarRenderer
        Private WithEvents _tacticalMap As Near.Models.TacticalMap.TacticalMap
        Private WithEvents _intelMngr As IntelManager

#End Region

#Region "Core"

        ''' <summary>
        ''' Read-only, so the core instance is fixed once the object is built and cannot be swapped
        ''' later.
        ''' </summary>
        Private ReadOnly _myCore As DataCore


        Private WithEvents _logger As Talmedor.Deployment.Logger

#End Region

#Region "Name Resolving"


        Private _nameResolver As INameResolver

        Private _killmailResolver As IKillboardResolver


#End Region

#Region "Components"


        Private ReadOnly _dbFile As Talmedor.MemoryManagement.CacheFileInformation
        Private ReadOnly _dbLogFile As Talmedor.MemoryManagement.CacheFileInformation

#End Region

        ''' <summary>
        ''' Work items such as UpdateCharacter are queued here. ConcurrentQueue lets any thread
        ''' enqueue without extra locking.
        ''' </summary>
        Private ReadOnly _taskQueue As New ConcurrentQueue(Of NigsTask)

#Region "Known Names"

        ''' <summary>
        ''' Keyed by character name. The ignore command only acts on names found here, so a name
        ''' that is only in the observable collection is never updated by it.
        ''' </summary>
        Private ReadOnly _concurrentKnownNames As New ConcurrentDictionary(Of String, KnownName)
        ''' <summary>
        ''' Clears expired known names and characters every hour.
        ''' </summary>
        Private WithEvents _clearExpiredNamesProcessTimer As DispatcherTimer = New DispatcherTimer() With {.Interval = New TimeSpan(1, 0, 0)}
        Private _nameValidationInProgress As Boolean
        Private _nameValidationClipboardInProgress As Boolean
#End Region
        Private _taskInProgress As Boolean
        Private _currentRetrievalTask As NigsTask
        Private _autoLoadForSystem As SystemIntel

#Region "Character Administration"

        Public Event AddKnownNameCompleted As AddKnownNameCompletedEventHandler

        Public Event SearchForCharacterCompleted As SearchForCharacterCompletedEventHandler

        Public Event LastActivityDbQueryCompleted As LastActivityDbQueryCompletedEventHandler

        Public Event NewSessionLocation As NewSessionLocationEventHandler

        Public Event ActiveCharacterChanged As ActiveCharacterChangedEventHandler

        Public Event ShowNis As ShowNisEventHandler

#End Region

#Region "Statistics Cleanup"

        ''' <summary>
        ''' A thread-safe observable collection, so items can be added from background threads while
        ''' the UI stays bound to it.
        ''' </summary>
        Private ReadOnly _systemStatistics As New Talmedor.Collections.ThreadSafeObservableCollection(Of TacticalSystemStatisticsFull)

#End Region

        Private Const _appName As String = "N.E.A.R. 2"

        ''' <summary>
        ''' Names of every DataFormat enum member, read once per type and shared by all instances.
        ''' </summary>
        Private Shared ReadOnly _formats As String() = [Enum].GetNames(GetType(Near.Models.Enums.DataFormat))

#End Region

#Region "UI Logic"

        ''' <summary>
        ''' The property initializer wires the command to its handler when the object is built, so
        ''' bindings can use it at once with a KnownName parameter.
        ''' </summary>
        Public Property UpdateKnownNameIgnoreStatusCommand As RelayCommand(Of KnownName) = New RelayCommand(Of KnownName)(AddressOf UpdateKnownNameIgnoreStatusCommand_Execute)

        ''' <summary>
        ''' Updates the ignore flag in three places: the bound KnownNames entry, the concurrent
        ''' dictionary and the matching character. It does nothing unless the name is already a key
        ''' in the dictionary.
        ''' </summary>
        Private Sub UpdateKnownNameIgnoreStatusCommand_Execute(p As KnownName)
            If _concurrentKnownNames.ContainsKey(p.CharacterName) Then
                ' Linear search by name. FirstOrDefault gives Nothing when no entry matches, so
                ' the null check below skips the flip.
                Dim ci = _knownNames.FirstOrDefault(Function(pp) pp.CharacterName = p.CharacterName)
                If ci IsNot Nothing Then
                    ' If p is the same object held in _knownNames, this flips p.Ignore itself, and
                    ' the following lines copy the flipped value. Example: p.Ignore False becomes
                    ' True, then both the dictionary entry and the character get True.
                    ci.Ignore = Not p.Ignore
                End If
                _concurrentKnownNames(p.CharacterName).Ignore = p.Ignore
                ' Characters are matched on Name against the known name's CharacterName. With no
                ' match, no task is queued and only the name stores change.
                Dim c = _characters.FirstOrDefault(Function(pp) pp.Name = p.CharacterName)
                If c IsNot Nothing Then
                    c.Ignore = p.Ignore
                    ' The character is not saved here. An UpdateCharacter task carrying it is
                    ' queued, with Nothing as the third argument.
                    _taskQueue.Enqueue(New NigsTask(c, NigsTasks.UpdateCharacter, Nothing))
                End If
            End If
        End Sub

#Region "Status"

        Private _nigsStatus As String

        ''' <summary>
        ''' NIGS status message
        ''' </summary>
        Public Property NigsStatus As String
            Get
                Return _nigsStatus
            End Get
            Private Set(value As String)
                ' VB's string <> treats Nothing and "" as equal, so changing from Nothing to ""
                ' raises no notification.
                If _nigsStatus <> value Then
                    _nigsStatus = value
                    OnPropertyChanged("NigsStatus")
                End If
            End Set
        End Property

#End Region

#Region "Character Administration"

        Public Property KnownNames As ObservableCollection(Of KnownName)
            Set(value As ObservableCollection(Of KnownName))
                ' Unlike the Characters setter, this passes the value to SetProperty without a
                ' reference check of its own.
                SetProperty(_knownNames, value, "KnownNames", True)
            End Set
            Get
                Return _knownNames
            End Get
        End Property

        Private _knownNames As New ObservableCollection(Of KnownName)

        Public Property Characters As Talmedor.Collections.ThreadSafeObservableCollection(Of NigsCharacter)
            Set(value As Talmedor.Collections.ThreadSafeObservableCollection(Of NigsCharacter))
                ' Reference check: assigning the same collection instance again is skipped before
                ' SetProperty runs.
                If _characters IsNot value Then
                    SetProperty(_characters, value, "Characters", True)
                End If
            End Set
            Get
                Return _characters
            End Get
        End Property

        ''' <summary>
        ''' View over the characters for binding. It is not created here, so it stays Nothing until
        ''' assigned.
        ''' </summary>
        Public Property CharactersView As ListCollectionView
            Set(value As ListCollectionView)
                SetProperty(_charactersView, value, "CharactersView", True)
            End Set
            Get
                Return _charactersView
            End Get
        End Property

        ''' <summary>
        ''' Created with the object, so Characters is non-null until a caller replaces it.
        ''' </summary>
        Private _characters As New Talmedor.Collections.ThreadSafeObservableCollection(Of NigsCharacter)
        Private _charactersView As ListCollectionView

#End Region

#Region "Status Messages"
#Region "Search Char"

        Private _nisSearchStatus As String

        ''' <summary>
        ''' Public setter, unlike NigsStatus, so callers outside the class can report search
        ''' progress.
        ''' </summary>
        Public Property NisSearchStatus As String
            Get
                Return _nisSearchStatus
            End Get
            Set(value As String)
                If _nisSearchStatus <> value Then
                    _nisSearchStatus = value
                    OnPropertyChanged("NisSearchStatus")
                End If
            End Set
        End Property

        Private _nisSearchInProgress As Boolean

        ''' <summary>
        ''' Busy flag for the character search. It notifies only on an actual True/False change.
        ''' </summary>
        Public Property NisSearchInProgress As Boolean
            Get
                Return _nisSearchInProgress
            End Get
            Set(value As Boolean)
                If _nisSearchInProgress <> value Then
                    _nisSearchInProgress = value
                    OnPropertyChanged("NisSearchInProgress")
                End If
            End Set
        End Property

        Private _nigsSearchChar As String

        Public Property NigsSearchChar As String
            Get
                Return _nigsSearchChar
            End Get
            Set(value As String)
                If _nigsSearchChar <> value Then
                    _nigsSearchChar = value
                    OnPropertyChanged("NigsSearchChar")
                End If
            End Set
        End Property

#End Region

#Region "Session Activity Query"
        Private _nisQueryStatus As String

        Public Property NisQueryStatus As String
            Get
                Return _nisQueryStatus
            End Get
            Set(value As String)
                If _nisQueryStatus <> value Then
                    _nisQueryStatus = value
                    OnPropertyChanged("NisQueryStatus")
                End If
            End Set
        End Property


        Private _nisQueryInProgress As Boolean

        ''' <summary>
        ''' Busy flag for the session activity query. Setting the same value again raises nothing.
        ''' </summary>
        Public Property NisQueryInProgress As Boolean
            Get
                Return _nisQueryInProgress
            End Get
            Set(value As Boolean)
                If _nisQueryInProgress <> value Then
                    _nisQueryInProgress = value
                    OnPropertyChanged("NisQueryInProgress")
                End If
            End Set
        End Property

        Private _lastIntervalQuery As Integer

        ''' <summary>
        ''' Backed by _lastIntervalQuery. The field name differs from the property name, and the
        ''' notification uses the property name.
        ''' </summary>
        Public Property NisLastIntervalQuery As Integer
            Get
                Return _lastIntervalQuery
            End Get
            Set(value As Integer)
                If _lastIntervalQuery <> value Then
                    _lastIntervalQuery = value
                    OnPropertyChanged("NisLastIntervalQuery")
                End If
            End Set
        End Property

#End Region

#Region "Add Known Name"
        Private _nigsAddKnownNameStatus As String

        Public Property NigsAddKnownNameStatus As String
            Get
                Return _nigsAddKnownNameStatus
            End Get
            Set(value As String)
                If _nigsAddKnownNameStatus <> value Then
                    _nigsAddKnownNameStatus = value
                    OnPropertyChanged("NigsAddKnownNameStatus")
                End If
            End Set
        End Property


        Private _nigsAddKnownNameInProgress As Boolean

        ''' <summary>
        ''' Busy flag for adding a known name, kept next to its status text and input value.
        ''' </summary>
        Public Property NigsAddKnownNameInProgress As Boolean
            Get
                Return _nigsAddKnownNameInProgress
            End Get
            Set(value As Boolean)
                If _nigsAddKnownNameInProgress <> value Then
                    _nigsAddKnownNameInProgress = value
                    OnPropertyChanged("NigsAddKnownNameInProgress")
                End If
            End Set
        End Property

        Private _nigsAddKnownName As String

        ''' <summary>
        ''' Holds the name typed for adding. It notifies only when the text differs, with the same
        ''' Nothing and "" rule as the other string setters.
        ''' </summary>
        Public Property NigsAddKnownName As String
            Get
                Return _nigsAddKnownName
            End Get
            Set(value As String)
                If _nigsAddKnownName <> value Then
                    _nigsAddKnownName = value
                    OnPropertyChanged("NigsAddKnownName")
                End If
            End Set
        End Property

#End Region

        Private _nigsEnemyDataLoadStatus As String

        ''' <summary>
        ''' Status text for the enemy data load. It follows the same notify-on-change pattern.
        ''' </summary>
        Public Property NigsEnemyDataLoadStatus As String
            Get
                Return _nigsEnemyDataLoadStatus
            End Get
            Set(value As String)
                If _nigsEnemyDataLoadStatus <> value Then
                    _nigsEnemyDataLoadStatus = value
                    OnPropertyChanged("NigsEnemyDataLoadStatus")
                End If
            End Set
        End Property

#End Region

        Private _statusImage As BitmapImage

        Public Property StatusImage As BitmapImage
            Get
                Return _statusImage
            End Get
            Private Set(value As BitmapImage)
                ' Compares references, not image content. Assigning a new BitmapImage of the same
                ' picture still raises StatusImage.
                If _statusImage IsNot value Then
                    _statusImage = value
                    OnPropertyChanged("StatusImage")
                End If
            End Set
        End Property

#End Region
    End Class
End Namespace
