' Holds one blueprint read from a YAML mapping: its type id, production limit and activities,
' where each activity is built by BlueprintActivity with the same data core. Linking has two
' parts, the activities' combined state and a product-type lookup through dataCore.Browser, and
' LinkState reports them together. DetermineBlueprintRank and ToString use the linked results when
' they exist and fall back to defaults otherwise.
Imports YamlDotNet.RepresentationModel
Imports Essence.Core
Imports Essence.Tables.Enums
Imports Essence.Tables.Inventory.BlueprintSubClasses
Imports Essence.Core.Enums

Namespace Tables.Inventory
    Public Class Blueprint
        Implements IDataTableEntry

#Region "Link"
        ''' <summary>
        ''' Becomes True once the product type is found, or at once when _TypeId is -1 and there is
        ''' nothing to look up.
        ''' </summary>
        Private _blueprintProductTypeLinked As Boolean
        ''' <summary>
        ''' Set by the constructor and refreshed by Link from the activities' link states.
        ''' </summary>
        Private _activitiesLinked As Boolean

        ''' <summary>
        ''' States whether this instance has been linked
        ''' </summary>
        Public ReadOnly Property LinkState As LinkStates _
            Implements IDataTableEntry.LinkState
            Get
                'If all Linked vars are set to True,
                'then it is fully linked.
                'Else, if any one or more is set to False,
                'it is partially linked
                If _blueprintProductTypeLinked = False And
                   _activitiesLinked = False Then
                    Return LinkStates.NotLinked
                ElseIf _blueprintProductTypeLinked = True And
                       _activitiesLinked = True Then
                    Return LinkStates.FullyLinked
                Else
                    Return LinkStates.PartiallyLinked
                End If
            End Get
        End Property
        Public Sub Link(ByRef dataCore As DataCore) _
            Implements IDataTableEntry.Link

            ' A partly linked blueprint recomputes its activity state on every call. Because
            ' TrueForAll holds on an empty list, a blueprint with no activities counts as
            ' activity-linked here.
            If LinkState = LinkStates.FullyLinked Then Return

            '_activitiesLinked
            _activitiesLinked = _Activies.TrueForAll(Function(a) a.LinkState = LinkStates.FullyLinked)

            '_blueprintProductTypeLinked
            If Not _TypeId = -1 Then
                If Not _blueprintProductTypeLinked Then
                    ' A failed lookup leaves the flag False and exits, so a later Link call tries
                    ' again, while keeping the activity flag set above.
                    If Not dataCore.Browser.TryFind(DataTables.ProductTypes, _TypeId, _BlueprintProductType) Then Exit Sub
                    _blueprintProductTypeLinked = True
                End If
            Else
                _blueprintProductTypeLinked = True
            End If

        End Sub

#End Region
#Region "Member Properties"
        Friend _BlueprintProductType As ProductType
        ''' <summary>
        ''' A value of -1 means no blueprintTypeID was read. Link treats it as linked without a
        ''' lookup, and ToString prints -1.
        ''' </summary>
        Friend _TypeId As Integer
        Friend _MaxProductionLimit As Integer
        Friend _Activies As List(Of BlueprintActivity)

#End Region
#Region "Public Properties (Getters)"

        Public ReadOnly Property BlueprintProductType As ProductType
            Get
                Return _BlueprintProductType
            End Get
        End Property
        Public ReadOnly Property TypeId As Integer
            Get
                Return _TypeId
            End Get
        End Property
        Public ReadOnly Property MaxProductionLimit As Integer
            Get
                Return _MaxProductionLimit
            End Get
        End Property
        Public ReadOnly Property Activies As IReadOnlyList(Of BlueprintActivity)
            Get
                Return _Activies
            End Get
        End Property

#End Region
#Region "Misc"
        ''' <summary>
        ''' This table is shared by all instances and can be changed. Its keys run from 1 to 10, and
        ''' only key 1 (105) is read, by DetermineBlueprintRank.
        ''' </summary>
        Public Shared ResearchTimes As New Dictionary(Of UInt32, UInt32) From
            {
                {1, 105},
                {2, 250},
                {3, 595},
                {4, 1414},
                {5, 3360},
                {6, 8000},
                {7, 19000},
                {8, 45255},
                {9, 107700},
                {10, 256000}
            }
#End Region
#Region "Constructors"
        Sub New()
            _TypeId = -1
            _MaxProductionLimit = 0
            _Activies = New List(Of BlueprintActivity)
        End Sub
        Sub New(node As KeyValuePair(Of YamlNode, YamlNode), ByRef dataCore As DataCore)
            _TypeId = -1
            _MaxProductionLimit = 0
            _Activies = New List(Of BlueprintActivity)

            Dim v As New YamlScalarNode
            With CType(node.Value, YamlMappingNode).Children
                If .TryGetValue(New YamlScalarNode("blueprintTypeID"), v) Then
                    _TypeId = CInt(CStr(v))
                End If
                If .TryGetValue(New YamlScalarNode("maxProductionLimit"), v) Then
                    _MaxProductionLimit = CInt(CStr(v))
                End If
                Dim maps As New YamlMappingNode
                If .TryGetValue(New YamlScalarNode("activities"), maps) Then
                    For Each item In maps.Children
                        ' Adds one activity for each child of the activities mapping, in the
                        ' mapping's order.
                        _Activies.Add(New BlueprintActivity(item, dataCore))
                    Next
                End If
            End With

            'Activity link state
            For Each ActivityLink In _Activies
                ' The loop stops at the first activity that is not fully linked, leaving the flag
                ' False. With no activities it never runs, so the flag stays False until Link
                ' recomputes it.
                If Not ActivityLink.LinkState = LinkStates.FullyLinked Then
                    _activitiesLinked = False
                    Exit Sub
                Else
                    _activitiesLinked = True
                End If
            Next
        End Sub
#End Region
#Region "Methods"

        Function DetermineBlueprintRank() As UInt32
            ' ActivityType is read only after the activities are linked; an unlinked blueprint
            ' gets rank 1.
            If _activitiesLinked = True Then
                For Each item In _Activies
                    If item.ActivityType.ActivityName = "Researching Material Efficiency" _
                        OrElse item.ActivityType.ActivityName = "Researching Time Efficiency" Then
                        ' Divides the Time of the first matching research activity by
                        ' ResearchTimes(1), which is 105. For example, a Time of 525 gives 5, and
                        ' 262 / 105 ≈ 2.495 is rounded to 2 when it is converted to UInt32.
                        Return item.Time / ResearchTimes(1)
                    End If
                Next
            End If
            Return 1
        End Function


        Public Overrides Function ToString() As String
            ' Before the product type is linked, this prints the numeric type id instead.
            If _BlueprintProductType IsNot Nothing Then
                Return $"{_BlueprintProductType.Name}"
            Else
                Return $"{_TypeId}"
            End If
        End Function
#End Region
    End Class
End Namespace
