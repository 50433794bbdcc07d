Imports Essence.Tables.Enums
Imports Essence.Core

Namespace Tables.StationsAndServices
    ''' <summary>
    ''' A station row. The Friend fields are set from inside this assembly and exposed read-only
    ''' through the properties.
    ''' </summary>
    Public Class Station
        Implements IDataTableEntry

#Region "base"
        ''' <summary>
        ''' Each flag pairs with one id field below: station type, solar system, constellation and
        ''' region. Booleans start False, so a new Station reports NotLinked until a flag is set.
        ''' </summary>
        Private _stationTypeLinked As Boolean
        Private _solarSystemLinked As Boolean
        Private _constellationLinked As Boolean
        Private _regionLinked As Boolean

        ''' <summary>
        ''' NotLinked with no flags set, FullyLinked only with all four, PartiallyLinked otherwise.
        ''' </summary>
        Public ReadOnly Property LinkState As LinkStates Implements IDataTableEntry.LinkState
            Get
                ' All-false is tested before all-true, so a mix such as only _regionLinked set
                ' falls through to PartiallyLinked. The four flags count equally, and no order is
                ' kept among them.
                If Not _stationTypeLinked AndAlso
                    Not _solarSystemLinked AndAlso
                    Not _constellationLinked AndAlso
                    Not _regionLinked Then
                    Return LinkStates.NotLinked
                ElseIf _stationTypeLinked AndAlso
                    _solarSystemLinked AndAlso
                    _constellationLinked AndAlso
                    _regionLinked Then
                    Return LinkStates.FullyLinked
                Else
                    Return LinkStates.PartiallyLinked
                End If
            End Get
        End Property
        ''' <summary>
        ''' Has the same IDataTableEntry signature as SolarSystemJump.Link, where dataCore.Browser
        ''' supplies the lookups. The FullyLinked guard matches that method, so a repeat call on a
        ''' fully linked entry returns at once.
        ''' </summary>
        Public Sub Link(ByRef dataCore As DataCore) Implements IDataTableEntry.Link
            If Me.LinkState = LinkStates.FullyLinked Then Exit Sub
        End Sub
#End Region

#Region "props"
        Friend _StationId As Integer
        ''' <summary>
        ''' Raw value. Unlike SolarSystem.SecurityStatus, no class is derived from it here.
        ''' </summary>
        Friend _Security As Double
        Friend _DockingCostPerVolume As Double
        Friend _MaxShipVolumeDockable As Double
        Friend _OfficeRentalCost As Double
        ''' <summary>
        ''' _OperationId and _CorporationId have no link flag, so their values never affect
        ''' LinkState.
        ''' </summary>
        Friend _OperationId As Integer
        Friend _StationTypeId As Integer
        Friend _CorporationId As Integer
        ''' <summary>
        ''' Ids are stored only. This class holds no linked objects for them.
        ''' </summary>
        Friend _SolarSystemId As Integer
        Friend _ConstellationId As Integer
        Friend _RegionId As Integer
        ''' <summary>
        ''' Can be Nothing. StationName passes that through as it is, while ToString turns it into
        ''' an empty string.
        ''' </summary>
        Friend _StationName As String
        ''' <summary>
        ''' _X, _Y and _Z are stored as given, and this class applies no unit conversion to them.
        ''' </summary>
        Friend _X As Double
        Friend _Y As Double
        Friend _Z As Double
        ''' <summary>
        ''' The three reprocessing values are held without range checks here, so callers get exactly
        ''' what was assigned.
        ''' </summary>
        Friend _ReprocessingEfficiency As Double
        Friend _ReprocessingStationsTake As Double
        Friend _ReprocessingHangarFlag As Integer


        ''' <summary>
        ''' Each property below returns its Friend field unchanged, so an assignment to the field
        ''' from inside the assembly shows through the property at once. Code outside the assembly
        ''' can only read them.
        ''' </summary>
        Public ReadOnly Property StationId As Integer
            Get
                Return _StationId
            End Get
        End Property
        Public ReadOnly Property Security As Double
            Get
                Return _Security
            End Get
        End Property
        Public ReadOnly Property DockingCostPerVolume As Double
            Get
                Return _DockingCostPerVolume
            End Get
        End Property
        Public ReadOnly Property MaxShipVolumeDockable As Double
            Get
                Return _MaxShipVolumeDockable
            End Get
        End Property
        Public ReadOnly Property OfficeRentalCost As Double
            Get
                Return _OfficeRentalCost
            End Get
        End Property
        Public ReadOnly Property OperationId As Integer
            Get
                Return _OperationId
            End Get
        End Property
        Public ReadOnly Property StationTypeId As Integer
            Get
                Return _StationTypeId
            End Get
        End Property
        Public ReadOnly Property CorporationId As Integer
            Get
                Return _CorporationId
            End Get
        End Property
        ''' <summary>
        ''' Returns the id alone. This class holds no SolarSystem object for it, so the jump
        ''' searches on SolarSystem need that object found elsewhere.
        ''' </summary>
        Public ReadOnly Property SolarSystemId As Integer
            Get
                Return _SolarSystemId
            End Get
        End Property
        Public ReadOnly Property ConstellationId As Integer
            Get
                Return _ConstellationId
            End Get
        End Property
        Public ReadOnly Property RegionId As Integer
            Get
                Return _RegionId
            End Get
        End Property
        Public ReadOnly Property StationName As String
            Get
                Return _StationName
            End Get
        End Property
        Public ReadOnly Property X As Double
            Get
                Return _X
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _Y
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return _Z
            End Get
        End Property
        Public ReadOnly Property ReprocessingEfficiency As Double
            Get
                Return _ReprocessingEfficiency
            End Get
        End Property
        Public ReadOnly Property ReprocessingStationsTake As Double
            Get
                Return _ReprocessingStationsTake
            End Get
        End Property
        ''' <summary>
        ''' Returned as the raw Integer, and this class applies no enum or flag meaning to it.
        ''' </summary>
        Public ReadOnly Property ReprocessingHangarFlag As Integer
            Get
                Return _ReprocessingHangarFlag
            End Get
        End Property
#End Region

#Region "to string"
        Public Overrides Function ToString() As String
            ' Interpolation turns a Nothing name into an empty string, so this never returns
            ' Nothing.
            Return $"{Me._StationName}"
        End Function
#End Region
    End Class
End Namespace
