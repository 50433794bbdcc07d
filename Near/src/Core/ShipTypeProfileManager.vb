' Keeps an ordered list of ship-type profile entries, each naming a ship, a market group or a
' custom label, and ranks intel ships by their position in that list. Init must run first: it
' stores the data core and user settings that ResolveIds and GetPriority depend on, builds the
' collection view, picks a default active profile and loads its entries. The bindable properties
' hold a pending entry, and AddEntity resolves its ids, appends it unless the name is already
' taken, then clears the inputs. GetPriority returns a list index that GetNameByPriority and
' GetPriorityClassification turn back into a name or a category.
Imports Essence.Util
Imports Near.Core.Entities.ProfileEntities
Imports System.Runtime.CompilerServices
Imports System.Windows.Data
Imports Essence.Core.Enums
Imports Talmedor.Util
Imports Talmedor.Profiling
Imports Essence.Core
Imports Essence.Tables.Inventory

Namespace Core
    <Serializable>
    Public Class ShipTypeProfileManager
        Inherits ProfileManager(Of ShipTypeProfileEntity)

#Region "Fields"

        ''' <summary>
        ''' This and the fields below are excluded from serialization, so after deserialization they
        ''' hold defaults until Init and the property setters fill them again.
        ''' </summary>
        <NonSerialized>
        Protected _MyCore As DataCore

        <NonSerialized>
        Private WithEvents _userSettings As UserSettings

        <NonSerialized>
        Private _name As String

        <NonSerialized>
        Private _shipName As String

        <NonSerialized>
        Private _shipId As Long

        <NonSerialized>
        Private _marketGroupName As String

        <NonSerialized>
        Private _marketGroupId As Long

        <NonSerialized>
        Private _priority As Long

#End Region

#Region "Properties"


        ''' <summary>
        ''' Each setter raises a change notification only when the value really changes; VB string
        ''' equality treats Nothing and an empty string as equal, so switching between those two
        ''' raises nothing.
        ''' </summary>
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If (_name = value) = False Then
                    _name = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property ShipName As String
            Get
                Return _shipName
            End Get
            Set(value As String)
                If (_shipName = value) = False Then
                    _shipName = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property ShipId As Long
            Get
                Return _shipId
            End Get
            Set(value As Long)
                If _shipId <> value Then
                    _shipId = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property MarketGroupName As String
            Get
                Return _marketGroupName
            End Get
            Set(value As String)
                If (_marketGroupName = value) = False Then
                    _marketGroupName = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property MarketGroupId As Long
            Get
                Return _marketGroupId
            End Get
            Set(value As Long)
                If _marketGroupId <> value Then
                    _marketGroupId = value
                    OnPropertyChanged()
                End If
            End Set
        End Property


        Public Property Priority As Long
            Get
                Return _priority
            End Get
            Set(value As Long)
                If _priority <> value Then
                    _priority = value
                    OnPropertyChanged()
                End If
            End Set
        End Property


#End Region

#Region "Constructors"

        Public Sub New(path As String, extension As String, profileType As String)
            MyBase.New(path, extension, profileType)
        End Sub
#End Region

#Region "Methods"

        ''' <summary>
        ''' Stores the core and settings before building the view and loading, because ResolveIds
        ''' and GetPriority dereference both fields and fail if Init has not run.
        ''' </summary>
        Public Sub Init(core As DataCore, usrSettings As UserSettings, Optional comparer As IComparer(Of ShipTypeProfileEntity) = Nothing)
            Me.Initialize(comparer, False)
            _MyCore = core

            _userSettings = usrSettings
            SetProfileEntitiesView()
            ' With no profiles at all ActiveProfile stays Nothing and is passed that way to
            ' LoadProfile.
            If ActiveProfile Is Nothing AndAlso Profiles.Count > 0 Then
                ActiveProfile = Profiles(0)
            End If

            LoadProfile(_ProfileEntities, ActiveProfile)
        End Sub

        Public Overrides Function UpdateProfileEntityCollection(profileEntity As ShipTypeProfileEntity) As Boolean
            ' Names are compared case-insensitively, so adding "rifter" when "Rifter" exists is
            ' rejected and returns False.
            Dim existing = _ProfileEntities.FirstOrDefault(
                        Function(x) x.Name.ToLowerInvariant() = profileEntity.Name.ToLowerInvariant())

            If existing Is Nothing Then
                _ProfileEntities.Add(profileEntity)
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Sub SetProfileEntitiesView()
            ProfileEntitiesView = New ListCollectionView(_ProfileEntities)
        End Sub

        ''' <summary>
        ''' Overridden with an empty body, so this class adds no handling to the hook.
        ''' </summary>
        Protected Overrides Sub InternalPropertyChanged(<CallerMemberName> Optional propName As String = Nothing)
        End Sub

        Public Function ResolveIds() As Boolean
            ' A blank pending name cannot be resolved, so no id fields are touched.
            If String.IsNullOrWhiteSpace(_name) Then Return False

            'first, try to find matches in user settings with the informed name
            For Each s As Entities.IntelEntities.IntelShip In _userSettings.Ships
                If s.Name.ToLowerInvariant() = _name.ToLowerInvariant() Then
                    ShipName = s.Name
                    ShipId = s.TypeId
                    MarketGroupId = s.MarketGroupId
                    MarketGroupName = s.MarketGroupName
                    Return True
                End If
            Next

            ' Fallback path sets only the market group fields; ShipName and ShipId keep whatever
            ' they already held.
            Dim mg As MarketGroup = Nothing
            If _MyCore.Browser.TryFindMarketGroupByName(_name, mg, False) Then
                MarketGroupId = mg.MarketGroupId
                MarketGroupName = mg.Name
                Return True
            Else
                Return False
            End If
        End Function

        Public Function AddEntity() As Boolean
            ' The entry is built whether or not resolution succeeded, so an unresolved name keeps
            ' zero ids and later classifies as Custom.
            ResolveIds()

            ' CInt throws OverflowException if the pending priority exceeds the Int32 range.
            Dim added = UpdateProfileEntityCollection(New ShipTypeProfileEntity(_name.ToProper(), _shipName.ToProper(), _shipId, _marketGroupName.ToProper(), _marketGroupId, CInt(_priority)))

            If added Then
                Name = String.Empty
                ShipName = String.Empty
                ' Nothing assigned to a Long is 0, which the priority and classification logic
                ' reads as "no id".
                ShipId = Nothing
                MarketGroupName = String.Empty
                MarketGroupId = Nothing
                Priority = Nothing
            End If

            Return added
        End Function

        Public Function RemoveEntities(entities As IEnumerable(Of ShipTypeProfileEntity)) As Boolean
            ' ToList copies the input first, so removal still works when the caller passes a
            ' sequence drawn from this same collection.
            For Each profileEntity In entities.ToList()
                _ProfileEntities.Remove(profileEntity)
            Next
            Return True
        End Function

        Public Function GetPriority(s As Entities.IntelEntities.IntelShip) As Integer
            ' The result is the entry's position in the list, not its Priority value; earlier
            ' entries win, e.g. a name match at index 0 returns 0 before any later group match is
            ' checked.
            Dim index = 0
            For Each sh In _ProfileEntities
                If sh.Name.ToLowerInvariant = s.Name.ToLowerInvariant Then
                    Return index
                ElseIf sh.ShipId = Nothing AndAlso sh.MarketGroupId <> Nothing AndAlso s.TypeId <> Nothing AndAlso
                    _MyCore.Browser.ProductTypeBelongsToMarketGroup(CInt(s.TypeId), CInt(sh.MarketGroupId),
                                                                       MarketGroupItemsFilter.None) Then
                    Return index
                End If
                index = index + 1
            Next
            ' -1 means no entry matched; the lookup methods below map it to an empty name or
            ' Unknown.
            Return -1
        End Function

        Public Function GetNameByPriority(p As Integer) As String
            ' Out-of-range indexes, including the -1 from GetPriority, give an empty string
            ' instead of throwing.
            If p < 0 OrElse p >= _ProfileEntities.Count Then
                Return String.Empty
            End If
            Return _ProfileEntities(p).Name
        End Function

        Public Function GetPriorityClassification(p As Integer) As Entities.Enums.PriorityClassifications
            If p < 0 OrElse p >= _ProfileEntities.Count Then
                Return Entities.Enums.PriorityClassifications.Unknown
            End If
            Dim pEntity = _ProfileEntities(p)
            ' Both ids 0 gives Custom, ShipId 0 with MarketGroupId 42 gives MarketGroup, and any
            ' non-zero ShipId gives Ship.
            If pEntity.MarketGroupId = Nothing AndAlso pEntity.ShipId = Nothing Then
                Return Entities.Enums.PriorityClassifications.Custom
            ElseIf pEntity.ShipId = Nothing AndAlso pEntity.MarketGroupId <> Nothing Then
                Return Entities.Enums.PriorityClassifications.MarketGroup
            Else
                Return Entities.Enums.PriorityClassifications.Ship
            End If
        End Function
#End Region

    End Class

End Namespace
