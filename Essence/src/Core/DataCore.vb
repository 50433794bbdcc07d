Imports Essence.Core.Enums
Imports Essence.Tables.Character
Imports Essence.Tables.Dogma
Imports Essence.Tables.Inventory
Imports Essence.Tables.Map
Imports Essence.Tables.ResearchAndManufacturing
Imports Essence.Tables.StationsAndServices
Imports Essence.Tables.System

Namespace Core
    ''' <summary>
    ''' Holds the tables of the game's static data. Creating it starts loading and linking every
    ''' table in the background; ModifyDataCoreComplete is raised on the creating thread's context
    ''' when that is done, and DataTableRead and DataTableLink report the progress.
    ''' </summary>
    Public Class DataCore

#Region "Events"
        Public Event DataTableRead As DataCoreModifier.DataTableReadEventHandler
        Public Event DataTableLink As DataCoreModifier.DataTableLinkEventHandler
        Public Event ModifyDataCoreComplete As DataCoreModifier.ModifyDataCoreCompleteEventHandler

        ''' <summary>
        ''' The modifier does the reading and linking. It is declared WithEvents so that the three
        ''' Handles methods below can pass its events on.
        ''' </summary>
        Private WithEvents _modifier As DataCoreModifier

        ''' <summary>
        ''' The event is raised again with this DataCore as the sender, so subscribers never see the
        ''' modifier. The event args are passed on as they are.
        ''' </summary>
        Private Sub _modifier_DataTableRead(sender As Object, e As DataTableReadEventArgs) Handles _modifier.DataTableRead
            RaiseEvent DataTableRead(Me, e)
        End Sub

        Private Sub _modifier_DataTableLink(sender As Object, e As DataTableLinkEventArgs) Handles _modifier.DataTableLink
            RaiseEvent DataTableLink(Me, e)
        End Sub

        ''' <summary>
        ''' This relays the end-of-load event in the same way. Because the constructor only starts
        ''' the work, this event is the point after which the tables can be read.
        ''' </summary>
        Private Sub _modifier_ModifyDataCoreComplete(sender As Object, e As ModifyDataCoreCompleteEventArgs) Handles _modifier.ModifyDataCoreComplete
            RaiseEvent ModifyDataCoreComplete(Me, e)
        End Sub
#End Region

#Region "Tables"
        ''' <summary>
        ''' These are bit sets of DataTables flags. They are Friend, so other types of the assembly
        ''' can change them; the public getters below only read them.
        ''' </summary>
        Friend _ContainsTables As DataTables
        Friend _LinkedTables As DataTables
        ''' <summary>
        ''' This flag backs ModificationInProgress. Nothing in this class sets it.
        ''' </summary>
        Friend _ModificationInProgress As Boolean

        ''' <summary>
        ''' Each table maps an entry's integer id to the entry. ReadOnly fixes only the dictionary
        ''' reference; the contents are filled from outside this class.
        ''' </summary>
        Friend ReadOnly _UnitsTable As New Dictionary(Of Integer, Unit)
        Friend ReadOnly _AttributeTypesTable As New Dictionary(Of Integer, AttributeType)
        Friend ReadOnly _ProductTypeAttributesTable As New Dictionary(Of Integer, ProductTypeAttribute)
        Friend ReadOnly _ProductTypesTable As New Dictionary(Of Integer, ProductType)
        Friend ReadOnly _MarketGroupsTable As New Dictionary(Of Integer, MarketGroup)
        Friend ReadOnly _CategoriesTable As New Dictionary(Of Integer, Category)
        Friend ReadOnly _GroupsTable As New Dictionary(Of Integer, Group)
        Friend ReadOnly _RacesTable As New Dictionary(Of Integer, Race)
        Friend ReadOnly _FactionsTable As New Dictionary(Of Integer, Faction)
        ''' <summary>
        ''' Moons, planets, regions and constellations all hold Celestial entries. The kind of an
        ''' entry is given only by which of these four dictionaries it sits in, so an id is looked
        ''' up in the table of its kind.
        ''' </summary>
        Friend ReadOnly _MoonsTable As New Dictionary(Of Integer, Celestial)
        Friend ReadOnly _PlanetsTable As New Dictionary(Of Integer, Celestial)
        Friend ReadOnly _RegionsTable As New Dictionary(Of Integer, Celestial)
        Friend ReadOnly _ConstellationsTable As New Dictionary(Of Integer, Celestial)
        Friend ReadOnly _SolarSystemsTable As New Dictionary(Of Integer, SolarSystem)
        Friend ReadOnly _ProductTypeMaterialsTable As New Dictionary(Of Integer, ProductTypeMaterial)
        Friend ReadOnly _StationsTable As New Dictionary(Of Integer, Station)
        Friend ReadOnly _ActivitiesTable As New Dictionary(Of Integer, Activity)
        Friend ReadOnly _BlueprintsTable As New Dictionary(Of Integer, Blueprint)
        Friend ReadOnly _SolarSystemConnectionsTable As New Dictionary(Of Integer, SolarSystemJump)
#End Region

#Region "Properties"
        Public ReadOnly Property Browser As DataCoreBrowser

        ''' <summary>
        ''' The tables that hold data.
        ''' </summary>
        Public ReadOnly Property ContainsTables As DataTables
            Get
                Return _ContainsTables
            End Get
        End Property

        ''' <summary>
        ''' The tables whose entries have been linked.
        ''' </summary>
        Public ReadOnly Property LinkedTables As DataTables
            Get
                Return _LinkedTables
            End Get
        End Property

        ''' <summary>
        ''' True from the start of a load until its tables are read and linked.
        ''' </summary>
        Public ReadOnly Property ModificationInProgress As Boolean
            Get
                Return _ModificationInProgress
            End Get
        End Property

        ' Each list is a snapshot of its table's entries in the order they were added.
        Public ReadOnly Property ProductTypes As IReadOnlyList(Of ProductType)
            Get
                ' ToList builds a new list on every read, so a loop that reads this property
                ' copies the whole table each time. Holding one result in a local avoids that. The
                ' list does not follow later changes to the table.
                Return _ProductTypesTable.Values.ToList()
            End Get
        End Property
        Public ReadOnly Property ProductTypeAttributes As IReadOnlyList(Of ProductTypeAttribute)
            Get
                Return _ProductTypeAttributesTable.Values.ToList()
            End Get
        End Property
        Public ReadOnly Property AttributeTypes As IReadOnlyList(Of AttributeType)
            Get
                Return _AttributeTypesTable.Values.ToList()
            End Get
        End Property
        Public ReadOnly Property MarketGroups As IReadOnlyList(Of MarketGroup)
            Get
                Return _MarketGroupsTable.Values.ToList()
            End Get
        End Property
        Public ReadOnly Property Groups As IReadOnlyList(Of Group)
            Get
                Return _GroupsTable.Values.ToList()
            End Get
        End Property
        Public ReadOnly Property Blueprints As IReadOnlyList(Of Blueprint)
            Get
                Return _BlueprintsTable.Values.ToList()
            End Get
        End Property
        Public ReadOnly Property SolarSystems As IReadOnlyList(Of SolarSystem)
            Get
                Return _SolarSystemsTable.Values.ToList()
            End Get
        End Property
        Public ReadOnly Property Moons As IReadOnlyList(Of Celestial)
            Get
                Return _MoonsTable.Values.ToList()
            End Get
        End Property
        Public ReadOnly Property Planets As IReadOnlyList(Of Celestial)
            Get
                Return _PlanetsTable.Values.ToList()
            End Get
        End Property
        Public ReadOnly Property Regions As IReadOnlyList(Of Celestial)
            Get
                Return _RegionsTable.Values.ToList()
            End Get
        End Property
        Public ReadOnly Property Constellations As IReadOnlyList(Of Celestial)
            Get
                Return _ConstellationsTable.Values.ToList()
            End Get
        End Property
        Public ReadOnly Property SolarSystemConnections As IReadOnlyList(Of SolarSystemJump)
            Get
                Return _SolarSystemConnectionsTable.Values.ToList()
            End Get
        End Property
        Public ReadOnly Property ProductTypeMaterials As IReadOnlyList(Of ProductTypeMaterial)
            Get
                Return _ProductTypeMaterialsTable.Values.ToList()
            End Get
        End Property
        Public ReadOnly Property Stations As IReadOnlyList(Of Station)
            Get
                Return _StationsTable.Values.ToList()
            End Get
        End Property
        Public ReadOnly Property Activities As IReadOnlyList(Of Activity)
            Get
                Return _ActivitiesTable.Values.ToList()
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Starts reading and linking every table from <paramref name="dataSrcDir"/> (the folder of
        ''' Essence.dll when omitted), from the zip file or loose files there.
        ''' </summary>
        Public Sub New(Optional dataSrcDir As String = Nothing, Optional zipFileName As String = Nothing, Optional loadDesc As Boolean = False)
            ' Browser is assigned before the modifier receives this instance. Link methods reach
            ' other entries through dataCore.Browser.TryFind, so it must exist before any linking
            ' runs.
            _Browser = New DataCoreBrowser(Me)
            _modifier = New DataCoreModifier(Me, dataSrcDir, zipFileName, loadDesc)
            ' This call starts the work and returns before the tables are full, so the constructor
            ' also returns while the data is still loading. Wait for ModifyDataCoreComplete, or
            ' check ModificationInProgress, before reading the table lists.
            _modifier.ModifyAsync()
        End Sub
#End Region
    End Class
End Namespace
