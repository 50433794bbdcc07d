Imports Essence.Core
Imports Essence.Core.Enums
Imports Essence.Tables.Enums
Imports Essence.Tables.Inventory

Namespace Tables.Map
    ''' <summary>
    ''' An item of the map (region, constellation, solar system, planet or moon), read from the
    ''' mapDenormalize files. Linking resolves its type, group and the region, constellation and
    ''' solar system it lies in.
    ''' </summary>
    Public Class Celestial
        Implements IDataTableEntry

#Region "link"
        ''' <summary>
        ''' One flag per reference that Link resolves; LinkState is derived from these five flags
        ''' alone, and only Link sets them.
        ''' </summary>
        Friend _productTypeLinked As Boolean
        Friend _groupLinked As Boolean
        Friend _constellationLinked As Boolean
        Friend _regionLinked As Boolean
        Friend _solarSystemLinked As Boolean

        Public Overridable ReadOnly Property LinkState As LinkStates Implements IDataTableEntry.LinkState
            Get
                ' NotLinked needs all five flags False and FullyLinked needs all five True; any
                ' mix is PartiallyLinked. For example, if group and type were found but the region
                ' lookup failed, the result is PartiallyLinked.
                If Not _productTypeLinked AndAlso Not _groupLinked AndAlso Not _constellationLinked AndAlso
                    Not _regionLinked AndAlso Not _solarSystemLinked Then
                    Return LinkStates.NotLinked
                ElseIf _productTypeLinked AndAlso _groupLinked AndAlso _constellationLinked AndAlso
                    _regionLinked AndAlso _solarSystemLinked Then
                    Return LinkStates.FullyLinked
                Else
                    Return LinkStates.PartiallyLinked
                End If
            End Get
        End Property

        ''' <summary>
        ''' An id of -1 means none, so the flag is set without a lookup. A failed lookup leaves the
        ''' flag False, and a later call retries only that step.
        ''' </summary>
        Public Overridable Sub Link(ByRef dataCore As DataCore) Implements IDataTableEntry.Link
            ' With every flag already True there is nothing left to look up, so no Browser lookup
            ' is made.
            If LinkState = LinkStates.FullyLinked Then Exit Sub

            ' The Else branch also runs when the flag is already True, which just writes True
            ' again. Each step reads only its own id and writes only its own field and flag, so
            ' the five steps do not depend on one another's order.
            If _GroupId <> -1 AndAlso Not _groupLinked Then
                ' On success TryFind hands the entry back through _Group; the same pattern fills
                ' _Type, _Region, _Constellation and _SolarSystem below.
                If dataCore.Browser.TryFind(DataTables.Groups, _GroupId, _Group) Then _groupLinked = True
            Else
                _groupLinked = True
            End If

            If _TypeId <> -1 AndAlso Not _productTypeLinked Then
                If dataCore.Browser.TryFind(DataTables.ProductTypes, _TypeId, _Type) Then _productTypeLinked = True
            Else
                _productTypeLinked = True
            End If

            If _RegionId <> -1 AndAlso Not _regionLinked Then
                If dataCore.Browser.TryFind(DataTables.Regions, _RegionId, _Region) Then _regionLinked = True
            Else
                _regionLinked = True
            End If

            If _ConstellationId <> -1 AndAlso Not _constellationLinked Then
                If dataCore.Browser.TryFind(DataTables.Constellations, _ConstellationId, _Constellation) Then _constellationLinked = True
            Else
                _constellationLinked = True
            End If

            If _SolarSystemId <> -1 AndAlso Not _solarSystemLinked Then
                If dataCore.Browser.TryFind(DataTables.SolarSystems, _SolarSystemId, _SolarSystem) Then _solarSystemLinked = True
            Else
                _solarSystemLinked = True
            End If
        End Sub
#End Region

#Region "props"
        ''' <summary>
        ''' Filled only by Link. A FullyLinked entry can still hold Nothing here when the matching
        ''' id was -1.
        ''' </summary>
        Friend _Group As Group
        Friend _Type As ProductType
        ''' <summary>
        ''' Region, constellation and solar system are themselves Celestial entries, each taken from
        ''' its own table.
        ''' </summary>
        Friend _Region As Celestial
        Friend _Constellation As Celestial
        Friend _SolarSystem As Celestial

        ''' <summary>
        ''' -1 marks an absent id, and Link skips the lookup for it. _ItemId and _OrbitId are not
        ''' used by Link.
        ''' </summary>
        Friend _ItemId As Integer = -1
        Friend _TypeId As Integer = -1
        Friend _GroupId As Integer = -1
        Friend _SolarSystemId As Integer = -1
        Friend _ConstellationId As Integer = -1
        Friend _RegionId As Integer = -1
        Friend _OrbitId As Integer = -1
        Friend _X As Double
        Friend _Y As Double
        Friend _Z As Double
        Friend _Radius As Double
        Friend _ItemName As String
        Friend _Security As Double
        Friend _CelestialIndex As Integer
        Friend _OrbitIndex As Integer

        Public ReadOnly Property ItemId As Integer
            Get
                Return _ItemId
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _ItemName
            End Get
        End Property

        Public ReadOnly Property Security As Double
            Get
                Return _Security
            End Get
        End Property

        ''' <summary>
        ''' Nothing until Link has found the region, and stays Nothing when _RegionId is -1.
        ''' </summary>
        Public ReadOnly Property Region As Celestial
            Get
                Return _Region
            End Get
        End Property

        Public ReadOnly Property SolarSystem As Celestial
            Get
                Return _SolarSystem
            End Get
        End Property
#End Region

#Region "to string"
        Public Overrides Function ToString() As String
            ' Interpolation turns a Nothing name into an empty string rather than throwing.
            Return $"{_ItemName}"
        End Function
#End Region
    End Class
End Namespace
