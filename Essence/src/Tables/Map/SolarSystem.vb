' Map entries for solar systems and the jumps between them, linked after loading by resolving
' stored ids through dataCore.Browser.TryFind. A SolarSystemJump's Link adds its destination to
' the source SolarSystem's neighbour list, so jump entries must be linked before adjacency
' queries; IsAdjacent throws until at least one neighbour has been added. Range queries run a
' breadth-first walk over those neighbour lists. Each ring of systems at the same jump count is
' stored in a dictionary keyed by that count, with ring 0 holding the start system. Systems are
' told apart by ItemId during the walk and ordered by Name when sorted.
Imports Essence.Tables.Enums
Imports Essence.Core
Imports Essence.Core.Enums
Imports Essence.Tables.Inventory

Namespace Tables.Map
    ''' <summary>
    ''' Celestial entry with a neighbour list filled from jump entries; the ring walks compare
    ''' systems by ItemId, while CompareTo and IsAdjacent go by Name.
    ''' </summary>
    Public Class SolarSystem
        Inherits Celestial
        Implements IComparable(Of SolarSystem)

#Region "comparison"
        ''' <summary>
        ''' Orders by Name with VB string operators, which is what solarSystemList.Sort in
        ''' SystemsInJumpRangeList relies on; passing Nothing as other throws when its Name is read.
        ''' </summary>
        Public Function CompareTo(other As SolarSystem) As Integer Implements IComparable(Of SolarSystem).CompareTo
            If Me.Name = other.Name Then
                Return 0
            ElseIf Me.Name > other.Name Then
                Return 1
            ElseIf Me.Name < other.Name Then
                Return -1
            Else
                Throw New NotSupportedException
            End If
        End Function
#End Region

#Region "link"
        ''' <summary>
        ''' Only five flags count. The parent-system flag set in Link is not among them, and the
        ''' adjacency flag comes only from AddAdjacentSolarSystem, so a system that is never the
        ''' source of a linked jump stays PartiallyLinked after Link.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property LinkState As LinkStates
            Get
                If Not _productTypeLinked AndAlso
                    Not _groupLinked AndAlso
                    Not _constellationLinked AndAlso
                    Not _regionLinked AndAlso
                    Not _adjacentSolarSystemsLinked Then
                    Return LinkStates.NotLinked
                ElseIf _productTypeLinked AndAlso
                    _groupLinked AndAlso
                    _constellationLinked AndAlso
                    _regionLinked AndAlso
                    _adjacentSolarSystemsLinked Then
                    Return LinkStates.FullyLinked
                Else
                    Return LinkStates.PartiallyLinked
                End If
            End Get
        End Property
        Public Overloads Overrides Sub Link(ByRef dataCore As DataCore)
            ' Each step below is skipped once its flag is set, so a repeated call only retries
            ' lookups that failed before; an id of -1 means nothing to resolve and is marked
            ' linked at once.
            If Me.LinkState = LinkStates.FullyLinked Then Exit Sub

            'set group
            If Me._GroupId <> -1 AndAlso Not Me._groupLinked Then
                ' TryFind writes the found entry into _Group; on a miss the flag stays False and
                ' the next Link call tries again.
                If dataCore.Browser.TryFind(DataTables.Groups, Me._GroupId, Me._Group) Then Me._groupLinked = True
            Else
                Me._groupLinked = True
            End If

            'set type
            If Me._TypeId <> -1 AndAlso Not Me._productTypeLinked Then
                If dataCore.Browser.TryFind(DataTables.ProductTypes, Me._TypeId, Me._Type) Then Me._productTypeLinked = True
            Else
                Me._productTypeLinked = True
            End If

            'region
            If Me._RegionId <> -1 AndAlso Not Me._regionLinked Then
                If dataCore.Browser.TryFind(DataTables.Regions, Me._RegionId, Me._Region) Then Me._regionLinked = True
            Else
                Me._regionLinked = True
            End If

            'constellation
            If Me._ConstellationId <> -1 AndAlso Not Me._constellationLinked Then
                If dataCore.Browser.TryFind(DataTables.Constellations, Me._ConstellationId, Me._Constellation) Then Me._constellationLinked = True
            Else
                Me._constellationLinked = True
            End If

            'parent
            If Me._SolarSystemId <> -1 AndAlso Not Me._solarSystemLinked Then
                ' This flag does not feed LinkState, so an unresolved parent does not prevent the
                ' early exit above once the other five flags are set.
                If dataCore.Browser.TryFind(DataTables.SolarSystems, Me._SolarSystemId, Me._SolarSystem) Then Me._solarSystemLinked = True
            Else
                Me._solarSystemLinked = True
            End If
        End Sub
#End Region

#Region "props + flags"
        Public ReadOnly Property SecurityStatus As SecurityStatuses
            Get
                ' -0.99 is matched exactly and checked first, since it would otherwise fall into
                ' NullSec. Examples: 0.45 gives LowSec, 0.5 and above HighSec, 0.0 or -0.3
                ' NullSec.
                If Me._Security = -0.99 Then
                    Return SecurityStatuses.Wormhole
                ElseIf Me._Security <= 0 Then
                    Return SecurityStatuses.NullSec
                ElseIf Me._Security > 0.0 AndAlso Me._Security < 0.5 Then
                    Return SecurityStatuses.LowSec
                Else
                    Return SecurityStatuses.HighSec
                End If
            End Get
        End Property

        Private _adjacentSolarSystemsLinked As Boolean
        ''' <summary>
        ''' Filled only by AddAdjacentSolarSystem, one entry per linked jump with this system as
        ''' source, with no duplicate check.
        ''' </summary>
        Friend _AdjacentSolarSystems As New List(Of SolarSystem)
#End Region

#Region "adjacent systems"
        Public ReadOnly Property AdjacentSolarSystems As IReadOnlyList(Of SolarSystem)
            Get
                ' Hands out the list itself rather than a copy, so callers see neighbours added
                ' later.
                Return _AdjacentSolarSystems
            End Get
        End Property
        Friend Sub AddAdjacentSolarSystem(ByRef adjSolarSystem As SolarSystem)
            _AdjacentSolarSystems.Add(adjSolarSystem)
            ' The first neighbour added is what makes IsAdjacent usable and counts toward
            ' LinkState.
            _adjacentSolarSystemsLinked = True
        End Sub
        Public Function IsAdjacent(ByRef targetSolarSystem As SolarSystem) As Boolean
            ' This is also the state of a system that no linked jump starts from, not only of one
            ' whose jumps are still unlinked.
            If Not _adjacentSolarSystemsLinked Then Throw New Exception("Adjacent solarsystems aren't set yet... Link the datacore first.")

            If targetSolarSystem Is Nothing Then Return False
            ' A system is never adjacent to itself, matched by ItemId.
            If targetSolarSystem.ItemId = Me.ItemId Then Return False

            For Each sys In _AdjacentSolarSystems
                ' Neighbours are matched by Name here, unlike the ItemId checks in the range
                ' walks.
                If sys.Name = targetSolarSystem.Name Then Return True
            Next

            Return False
        End Function
        ''' <summary>
        ''' Returns the jump count of the shortest path over neighbour lists. It returns 0 for the
        ''' system itself and -1 for Nothing. It returns -3 when the walk runs out of new systems
        ''' before meeting the target, and -2 when 100 rings pass without it. Example: with jumps
        ''' A→B and B→C, A.RangeTo(C) finds B on ring 1 and C on ring 2, returning 2.
        ''' </summary>
        Public Function RangeTo(ByRef targetSolarSystem As SolarSystem) As Integer
            'current system
            If targetSolarSystem Is Nothing Then Return -1
            If targetSolarSystem.ItemId = Me.ItemId Then Return 0

            'iterate over all adjacent systems recursively
            Dim systemsInJumpRangeDictionary As New Dictionary(Of UInteger, IReadOnlyList(Of SolarSystem)) From {
                {0UI, New List(Of SolarSystem) From {Me}}
            }

            ' Starts at ring 1 from the seeded ring 0; 100 caps both the search depth and the
            ' recursion depth.
            Return GetSystemsOnIsoCircle(1UI, 100UI, systemsInJumpRangeDictionary, targetSolarSystem)
        End Function
        ''' <summary>
        ''' Flattens every ring, including ring 0 with this system, into one list sorted by Name; a
        ''' range of 0 yields just this system.
        ''' </summary>
        Public Function SystemsInJumpRangeList(jumpRange As UInteger) As IReadOnlyList(Of SolarSystem)
            'current system
            Dim systemsInJumpRangeDictionary As IReadOnlyDictionary(Of UInteger, IReadOnlyList(Of SolarSystem))
            systemsInJumpRangeDictionary = SystemsInJumpRange(jumpRange)

            'iterate over all adjacent systems recursively
            Dim solarSystemList As New List(Of SolarSystem)

            For Each kvp In systemsInJumpRangeDictionary
                For Each sol In kvp.Value
                    solarSystemList.Add(sol)
                Next
            Next

            solarSystemList.Sort()

            'return
            Return solarSystemList
        End Function
        ''' <summary>
        ''' Keys are jump counts. The walk stops early when a ring would be empty, so there may be
        ''' fewer than jumpRange + 1 keys, and no stored ring is empty.
        ''' </summary>
        Public Function SystemsInJumpRange(jumpRange As UInteger) As IReadOnlyDictionary(Of UInteger, IReadOnlyList(Of SolarSystem))
            'current system
            Dim systemsInJumpRangeDictionary As New Dictionary(Of UInteger, IReadOnlyList(Of SolarSystem)) From {
                {0UI, New List(Of SolarSystem) From {Me}}
            }

            'iterate over all adjacent systems recursively
            If jumpRange > 0 Then GetSystemsOnIsoCircle(1UI, jumpRange, systemsInJumpRangeDictionary)

            'return
            Return systemsInJumpRangeDictionary
        End Function

        ''' <summary>
        ''' Builds ring isoCircle from the neighbours of ring isoCircle - 1, dropping systems
        ''' already seen on this or an earlier ring, then recurses until toIsoCircle. Key isoCircle
        ''' - 1 always exists because callers seed key 0 and recursion follows only an Add. Example:
        ''' ring 0 {A}, A's neighbours {B, C}, B's {A, C, D}, C's {A}: ring 1 is {B, C}, ring 2 is
        ''' {D}.
        ''' </summary>
        Private Sub GetSystemsOnIsoCircle(isoCircle As UInteger, toIsoCircle As UInteger, ByRef systemsInJumpRangeDictionary As Dictionary(Of UInteger, IReadOnlyList(Of SolarSystem)))
            Dim systemsOnIsoCircle As New List(Of SolarSystem)

            For Each previousSystem In systemsInJumpRangeDictionary(isoCircle - 1)
                For Each adjSystem In previousSystem.AdjacentSolarSystems
                    If Not IsSystemAlreadyOnIsoCircle(adjSystem, systemsOnIsoCircle, systemsInJumpRangeDictionary) Then
                        systemsOnIsoCircle.Add(adjSystem)
                    End If
                Next
            Next

            ' An empty ring means every reachable system is already recorded; no key is added and
            ' the recursion ends here.
            If systemsOnIsoCircle.Count = 0 Then Exit Sub

            systemsInJumpRangeDictionary.Add(isoCircle, systemsOnIsoCircle)

            If isoCircle <> toIsoCircle Then
                GetSystemsOnIsoCircle(isoCircle + 1, toIsoCircle, systemsInJumpRangeDictionary)
            End If
        End Sub
        ''' <summary>
        ''' Same ring walk, but each newly seen system is checked against the target by ItemId. The
        ''' ring number is returned on the first match, before that ring is stored.
        ''' </summary>
        Private Function GetSystemsOnIsoCircle(isoCircle As UInteger, toIsoCircle As UInteger, ByRef systemsInJumpRangeDictionary As Dictionary(Of UInteger, IReadOnlyList(Of SolarSystem)), ByRef targetSolarSystem As SolarSystem) As Integer
            Dim systemsOnIsoCircle As New List(Of SolarSystem)

            'iterate over all solar systems of the previous iso circle to access all their adjacent systems
            For Each previousSystem In systemsInJumpRangeDictionary(isoCircle - 1)
                'iterate over all adjacent systems of the previous systems
                For Each adjSystem In previousSystem.AdjacentSolarSystems
                    If Not IsSystemAlreadyOnIsoCircle(adjSystem, systemsOnIsoCircle, systemsInJumpRangeDictionary) Then
                        ' Only systems not seen on any earlier ring reach this check, so the first
                        ' match lies on the lowest ring, giving the shortest jump count.
                        If adjSystem.ItemId = targetSolarSystem.ItemId Then Return CInt(isoCircle)
                        systemsOnIsoCircle.Add(adjSystem)
                    End If
                Next
            Next

            'target not reachable
            If systemsOnIsoCircle.Count = 0 Then Return -3

            'add list to the dic
            systemsInJumpRangeDictionary.Add(isoCircle, systemsOnIsoCircle)

            'at target iso circle...
            If isoCircle = toIsoCircle Then Return -2

            'not found yet... continue search
            Return GetSystemsOnIsoCircle(isoCircle + 1, toIsoCircle, systemsInJumpRangeDictionary, targetSolarSystem)
        End Function
        ''' <summary>
        ''' Linear scan by ItemId of the ring being built and every stored ring, so each check costs
        ''' as many comparisons as systems seen so far.
        ''' </summary>
        Private Function IsSystemAlreadyOnIsoCircle(ByRef sol As SolarSystem, ByRef systemsOnCurrentIsoCircle As List(Of SolarSystem), ByRef systemsOnPreviousIsoCircles As Dictionary(Of UInteger, IReadOnlyList(Of SolarSystem))) As Boolean
            'check if it is on the current list
            For Each otherSystem In systemsOnCurrentIsoCircle
                If sol.ItemId = otherSystem.ItemId Then Return True
            Next

            'check if it is on previous lists
            For Each listKvp In systemsOnPreviousIsoCircles
                For Each otherSystem In listKvp.Value
                    If sol.ItemId = otherSystem.ItemId Then Return True
                Next
            Next

            Return False
        End Function
#End Region

    End Class

    ''' <summary>
    ''' One directed jump between two systems, holding ids for both ends and for their regions and
    ''' constellations, which Link resolves into objects.
    ''' </summary>
    Public Class SolarSystemJump
        Implements IDataTableEntry

        Private _fromSolarSystemLinked As Boolean
        Private _fromRegionLinked As Boolean
        Private _fromConstellationLinked As Boolean
        Private _toSolarSystemLinked As Boolean
        Private _toRegionLinked As Boolean
        Private _toConstellationLinked As Boolean

        ''' <summary>
        ''' One flag per resolved end field; all six must be set for FullyLinked.
        ''' </summary>
        Public ReadOnly Property LinkState As LinkStates Implements IDataTableEntry.LinkState
            Get
                If Not _fromSolarSystemLinked AndAlso
                    Not _fromRegionLinked AndAlso
                    Not _fromConstellationLinked AndAlso
                    Not _toSolarSystemLinked AndAlso
                    Not _toRegionLinked AndAlso
                    Not _toConstellationLinked Then
                    Return LinkStates.NotLinked
                ElseIf _fromSolarSystemLinked AndAlso
                    _fromRegionLinked AndAlso
                    _fromConstellationLinked AndAlso
                    _toSolarSystemLinked AndAlso
                    _toRegionLinked AndAlso
                    _toConstellationLinked Then
                    Return LinkStates.FullyLinked
                Else
                    Return LinkStates.PartiallyLinked
                End If
            End Get
        End Property

        Public Sub Link(ByRef dataCore As DataCore) Implements IDataTableEntry.Link
            ' A lookup that fails leaves its flag False, so a later call retries only that step.
            If LinkState = LinkStates.FullyLinked Then Exit Sub

            'from solarsystem
            If _FromSolarSystemId <> -1 AndAlso Not _fromSolarSystemLinked Then
                If dataCore.Browser.TryFind(DataTables.SolarSystems, _FromSolarSystemId, _FromSolarSystem) Then _fromSolarSystemLinked = True
            Else
                _fromSolarSystemLinked = True
            End If

            'to solarsystem
            If _ToSolarSystemId <> -1 AndAlso Not _toSolarSystemLinked Then
                ' Must stay after the from step: it adds the destination to _FromSolarSystem's
                ' neighbours, when the from system was found. The flag is set in the same branch,
                ' so repeated calls add the neighbour once. Only the from side gets a neighbour;
                ' the reverse direction needs its own jump entry.
                If dataCore.Browser.TryFind(DataTables.SolarSystems, _ToSolarSystemId, _ToSolarSystem) Then
                    _FromSolarSystem?.AddAdjacentSolarSystem(_ToSolarSystem)
                    _toSolarSystemLinked = True
                End If
            Else
                _toSolarSystemLinked = True
            End If

            'from region
            If _FromRegionId <> -1 AndAlso Not _fromRegionLinked Then
                If dataCore.Browser.TryFind(DataTables.Regions, _FromRegionId, _FromRegion) Then _fromRegionLinked = True
            Else
                _fromRegionLinked = True
            End If

            'to region
            If _ToRegionId <> -1 AndAlso Not _toRegionLinked Then
                If dataCore.Browser.TryFind(DataTables.Regions, _ToRegionId, _ToRegion) Then _toRegionLinked = True
            Else
                _toRegionLinked = True
            End If

            'from constellation
            If _FromConstellationId <> -1 AndAlso Not _fromConstellationLinked Then
                If dataCore.Browser.TryFind(DataTables.Constellations, _FromConstellationId, _FromConstellation) Then _fromConstellationLinked = True
            Else
                _fromConstellationLinked = True
            End If

            'to constellation
            If _ToConstellationId <> -1 AndAlso Not _toConstellationLinked Then
                If dataCore.Browser.TryFind(DataTables.Constellations, _ToConstellationId, _ToConstellation) Then _toConstellationLinked = True
            Else
                _toConstellationLinked = True
            End If
        End Sub

        Friend _FromSolarSystem As SolarSystem
        Friend _FromRegion As Celestial
        Friend _FromConstellation As Celestial
        Friend _ToSolarSystem As SolarSystem
        Friend _ToRegion As Celestial
        Friend _ToConstellation As Celestial

        ''' <summary>
        ''' An id of -1 means no reference; Link then marks that end linked without a lookup.
        ''' </summary>
        Friend _FromRegionId As Integer
        Friend _FromConstellationId As Integer
        Friend _FromSolarSystemId As Integer
        Friend _ToRegionId As Integer
        Friend _ToConstellationId As Integer
        Friend _ToSolarSystemId As Integer

        ''' <summary>
        ''' Typed as Celestial although the backing field is a SolarSystem.
        ''' </summary>
        Public ReadOnly Property FromSolarSystem As Celestial
            Get
                Return _FromSolarSystem
            End Get
        End Property
        Public ReadOnly Property FromRegion As Celestial
            Get
                Return _FromRegion
            End Get
        End Property
        Public ReadOnly Property FromConstellation As Celestial
            Get
                Return _FromConstellation
            End Get
        End Property

        Public ReadOnly Property ToSolarSystem As Celestial
            Get
                Return _ToSolarSystem
            End Get
        End Property
        Public ReadOnly Property ToRegion As Celestial
            Get
                Return _ToRegion
            End Get
        End Property
        Public ReadOnly Property ToConstellation As Celestial
            Get
                Return _ToConstellation
            End Get
        End Property

        Public ReadOnly Property FromRegionId As Integer
            Get
                Return _FromRegionId
            End Get
        End Property
        Public ReadOnly Property FromConstellationId As Integer
            Get
                Return _FromConstellationId
            End Get
        End Property
        Public ReadOnly Property FromSolarSystemId As Integer
            Get
                Return _FromSolarSystemId
            End Get
        End Property

        Public ReadOnly Property ToRegionId As Integer
            Get
                Return _ToRegionId
            End Get
        End Property
        Public ReadOnly Property ToConstellationId As Integer
            Get
                Return _ToConstellationId
            End Get
        End Property
        Public ReadOnly Property ToSolarSystemId As Integer
            Get
                Return _ToSolarSystemId
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Falls back to the raw ids until Link has resolved both systems.
            If _FromSolarSystem IsNot Nothing AndAlso _ToSolarSystem IsNot Nothing Then
                Return $"From {_FromSolarSystem.Name} to {_ToSolarSystem.Name}"
            Else
                Return $"From {_FromSolarSystemId} to {_ToSolarSystemId}"
            End If
        End Function
    End Class
End Namespace
