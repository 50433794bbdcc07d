' Holds one parsed intel report: the raw message, its source, the first located solar system,
' hostile characters, ships and kill mails, plus a classification. Hostiles sit in a sorted
' observable collection, and its collection and item events raise a HostileCount change so bound
' views refresh. The counts and joined name strings are recomputed on every read. Expiry takes two
' steps: StartToExpire stamps the current time and a lifetime in seconds, and HasExpired then
' checks against the clock; before that call the lifetime is zero. PreviousIntelMessage keeps a
' raw message and its listener with its creation time, and expires by seconds in the same way.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.NigsEntities
Imports Talmedor.Collections
Imports Talmedor.Util

Namespace Core.Entities.IntelEntities
Public Class Intel
    Inherits NotifyPropertyChangedExtObject
    Implements IComparable(Of Intel)

#Region "Parsed Data"
#Region "Original Message"
	''' <summary>
	''' 	Intel als String
	''' </summary>
    Public Property Message As String
#End Region

#Region "IntelProviderName"
	''' <summary>
	''' 	Der Name des <see cref="IntelProviders.IntelProvider" />, von welchem dieses Intel stammt.
	''' </summary>
    Public Property IntelProviderName As String

#End Region

#Region "IntelTimeStamp"
    ''' <summary>
    ''' Orders by IntelTimeStamp descending, so sorting puts the newest intel first; a report from
    ''' 12:05 compares as -1 against one from 12:00.
    ''' </summary>
    Public Function CompareTo(other As Intel) As Integer Implements IComparable(Of Intel).CompareTo
        If IntelTimeStamp > other.IntelTimeStamp Then
            Return -1
        Else
            If IntelTimeStamp < other.IntelTimeStamp Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function

	''' <summary>
	''' 	Der <see cref="DateTime" /> der Erstellung des Intels (Ankunft in Near), nicht zwangsweise mit dem gemeldeten Intelzeitpunkt identisch.
	''' </summary>
    Public Property IntelTimeStamp As DateTime


#End Region

#Region "Source"
	''' <summary>
	''' 	Der Name des Channels aus welchem das Intel stammt
	''' </summary>
    Public Property ChannelName As String

	''' <summary>
	''' 	Der Name eines Listeners, durch welchen das Intel stammt
	''' </summary>
    Public Property ChannelListener As String

#End Region

#Region "Request"
	''' <summary>
	''' 	Wurde laut Intel vom Listener höfliche Hilfe angefragt
	''' </summary>
    Public Property IsHelpRequested As Boolean

#End Region

#Region "Locations"
	''' <summary>
	''' 	Das erste <see cref="SolarSystem" /> welches als Location gefunden wurde
	''' </summary>
    Public Property System As IntelSolarSystem

	''' <summary>
	''' 	Der Name des <see cref="Essence.Tables.SolarSystem" /> an sich
	''' </summary>
    Public ReadOnly Property SystemName As String
        Get
            ' Without a located system the name is an empty string rather than Nothing, so
            ' bindings and concatenation need no null check.
            If System Is Nothing Then
                Return String.Empty
            End If

            Return System.Name
        End Get
    End Property
#End Region


#Region "Hostiles"
    ''' <summary>
    ''' WithEvents lets the Handles clauses below subscribe, and VB moves those handlers to any new
    ''' collection assigned to the field.
    ''' </summary>
    Private WithEvents _enemies As New SortedItemChangedObservableCollection(Of NigsCharacter)

	''' <summary>
	''' 	Gibt eine <see cref="ObservableCollection" /> aus gefundenen <see cref="NigsEntities.NigsCharacter" /> zurück
	''' </summary>
    Public Property Enemies As SortedItemChangedObservableCollection(Of NigsCharacter)
        Get
            Return _enemies
        End Get
        Private Set(value As SortedItemChangedObservableCollection(Of NigsCharacter))
            ' Only a different instance raises a change notification; assigning the same
            ' collection again stays silent.
            If _enemies IsNot value Then
                _enemies = value
                OnPropertyChanged("Enemies")
            End If
        End Set
    End Property

	''' <summary>
	''' 	Listet alle <see cref="NigsEntities.NigsCharacter.Name" /> auf
	''' </summary>
    Public ReadOnly Property HostileNames As String
        Get
            ' Joins names with "; ". An empty or whitespace result means the next name starts the
            ' string, so enemies A and B give "A; B".
            Dim returnString As String = String.Empty
            For Each hostile As NigsCharacter In Enemies
                If String.IsNullOrWhiteSpace(returnString) Then
                    returnString = hostile.Name
                    Continue For
                End If
                returnString &= "; " & hostile.Name
            Next
            Return returnString
        End Get
    End Property

    ''' <summary>
    ''' Hostiles reported only as a number, without a character entry; they are added to both
    ''' HostileCount and UnValidatedHostileCount.
    ''' </summary>
    Public Property ExtraHostileCount As UInteger

	''' <summary>
	''' 	Die Gesamtanzahl an <see cref="NigsEntities.NigsCharacter" />
	''' </summary>
    Public ReadOnly Property HostileCount As UInteger
        Get
            ' Counts only Valid enemies plus the extras: 3 enemies, 2 of them valid, with
            ' ExtraHostileCount 4 gives 6.
            Dim validCount As UInteger = 0
            For Each hostile In Enemies
				If hostile.Valid Then
					validCount += 1
				End If
			Next
            Return ExtraHostileCount + validCount
        End Get
    End Property

    ''' <summary>
    ''' Counts every enemy regardless of validity; the same example gives 7.
    ''' </summary>
    Public ReadOnly Property UnValidatedHostileCount As UInteger
        Get
            Return ExtraHostileCount + Enemies.Count
        End Get
    End Property

    ''' <summary>
    ''' Only a change to Valid alters the counts, so only that property re-announces HostileCount.
    ''' </summary>
    Private Sub _enemies_ItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _enemies.ItemPropertyChanged
        If e.PropertyName = "Valid" Then
            OnPropertyChanged("HostileCount")
        End If
    End Sub

    ''' <summary>
    ''' Same count as HostileCount without ExtraHostileCount; the example above gives 2.
    ''' </summary>
    Public ReadOnly Property ValidHostileCount As UInteger
        Get
            Dim validCount As UInteger = 0
            For Each hostile In Enemies
                If hostile.Valid Then
                    validCount += 1
                End If
            Next
            Return validCount
        End Get
    End Property

    ''' <summary>
    ''' Any add, remove, move or reset changes the counts, so HostileCount is announced again.
    ''' </summary>
    Private Sub _enemies_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _enemies.CollectionChanged
        OnPropertyChanged("HostileCount")
    End Sub

#End Region
#Region "Ships"
    Public Property Ships As New List(Of IntelShip)

    Public ReadOnly Property ShipCount As UInteger
        Get
            ' Sums each entry's Count, so entries of 3 and 1 ships give 4, not 2.
            Dim totalShips As Integer = 0
            For Each shipNfo In Ships
                totalShips += shipNfo.Count
            Next
            Return totalShips
        End Get
    End Property

    Public ReadOnly Property ShipNameStr As String
        Get
            ' Joins ship names with ", ", the same way HostileNames starts with the first name.
            Dim nameRet As String = String.Empty
            For Each shipNfo In Ships
                If String.IsNullOrWhiteSpace(nameRet) Then
                    nameRet = shipNfo.Name
                Else
                    nameRet = nameRet & ", " & shipNfo.Name
                End If
            Next
            Return nameRet
        End Get
    End Property

#End Region

#Region "KillMails"
    Public Property KillMails As New List(Of IntelKillMail)
#End Region

#Region "Classification"

    Public Property Classification As IntelClassifications = IntelClassifications.Default
#End Region

#End Region

#Region "Internal Values"
#Region "Timers"
    ''' <summary>
    ''' Start of the expiry window. It is set at construction and reset by StartToExpire, and is
    ''' separate from IntelTimeStamp.
    ''' </summary>
    Public Property TimeStamp As DateTime = DateTime.Now
    ''' <summary>
    ''' A zero lifetime makes HasExpired true as soon as the clock passes TimeStamp.
    ''' </summary>
    Private _expirationTime As New TimeSpan(0, 0, 0)
#End Region
#End Region

    Public ReadOnly Property HasExpired As Boolean
        Get
            ' With TimeStamp 12:00:00 and a 90 second lifetime, this turns true after 12:01:30.
            Return DateTime.Now > TimeStamp + _expirationTime
        End Get
    End Property

    Public ReadOnly Property ElapsedTime As Double
        Get
            ' Fractional seconds since TimeStamp, not since IntelTimeStamp.
            Return (DateTime.Now - TimeStamp).TotalSeconds
        End Get
    End Property


    Public Sub AddKill(victim As String, ship As String)
        KillMails.Add(New IntelKillMail(victim, ship))
    End Sub

    ''' <summary>
    ''' Linear scan with invariant lowercasing on both sides, so "Foo" matches "foo" only as a whole
    ''' name.
    ''' </summary>
    Public Function ContainsName(enemyName As String) As Boolean
        For Each hostile As NigsCharacter In Enemies
            If enemyName.ToLowerInvariant = hostile.Name.ToLowerInvariant Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The argument is in seconds; TimeSpan normalises it, so 3600 becomes one hour.
    ''' </summary>
    Public Sub StartToExpire(expirationTime As UInteger)
        TimeStamp = DateTime.Now
        _expirationTime = New TimeSpan(0, 0, expirationTime)
    End Sub
End Class

''' <summary>
''' Snapshot of a raw message and its listener, stamped at construction and read-only afterwards.
''' </summary>
Public Class PreviousIntelMessage
    Private ReadOnly _intelMessage As String
    Private ReadOnly _timeStamp As Date
    Private ReadOnly _listenerName As String

    Public ReadOnly Property IntelMessage As String
        Get
            Return _intelMessage
        End Get
    End Property

    Public ReadOnly Property TimeStamp As DateTime
        Get
            Return _timeStamp
        End Get
    End Property

    Public ReadOnly Property ListenerName As String
        Get
            Return _listenerName
        End Get
    End Property

    Public Sub New(msg As String, listenerName As String)
        _intelMessage = msg
        _timeStamp = DateTime.Now
        _listenerName = listenerName
    End Sub

    ''' <summary>
    ''' Created at 12:00:00 with expirationTime 60, this returns true after 12:01:00.
    ''' </summary>
    Public Function HasExpired(expirationTime As UInteger) As Boolean
        Return DateTime.Now > _timeStamp + New TimeSpan(0, 0, expirationTime)
    End Function
End Class
End Namespace
