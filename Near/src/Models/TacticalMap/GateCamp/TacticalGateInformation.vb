' Holds the data for gate links between two systems. TacticalGateInformation describes one link as
' two ends, each with a system id, a system name and a gate id. It compares equal to another link
' whether the ends are in the same order or swapped. TacticalSystemGateInformation groups the gate
' ids found in one system under that system's id and name.
Namespace Models.TacticalMap.GateCamp
    <Serializable> Public Class TacticalGateInformation
        Implements IEquatable(Of TacticalGateInformation)
        ''' <summary>
        ''' Matches either end to end or crosswise. For example, a link 1/"A"/10 to 2/"B"/20 equals
        ''' one stored as 2/"B"/20 to 1/"A"/10. In both cases all three fields of each end must
        ''' agree.
        ''' </summary>
        Public Overloads Function Equals(other As TacticalGateInformation) As Boolean Implements IEquatable(Of TacticalGateInformation).Equals
            Return (SystemId1 = other.SystemId1 AndAlso SystemId2 = other.SystemId2 AndAlso SystemName1 = other.SystemName1 AndAlso SystemName2 = other.SystemName2 AndAlso GateId1 = other.GateId1 AndAlso GateId2 = other.GateId2) OrElse (SystemId1 = other.SystemId2 AndAlso SystemId2 = other.SystemId1 AndAlso SystemName1 = other.SystemName2 AndAlso SystemName2 = other.SystemName1 AndAlso GateId1 = other.GateId2 AndAlso GateId2 = other.GateId1)
        End Function

        Public Property SystemId1 As Long
        Public Property SystemName1 As String
        Public Property GateId1 As Long
        Public Property SystemId2 As Long
        Public Property SystemName2 As String
        Public Property GateId2 As Long

        Public Overrides Function ToString() As String
            Return $"From {SystemName1} ({GateId1}) to {SystemName2} ({GateId2})"
        End Function
    End Class

    Public Class TacticalSystemGateInformation
        Public Property SystemId As Long
        Public Property SystemName As String
        Public Property GateIds As New List(Of Long)

        Public Sub New(id As Long, name As String, ids As IEnumerable(Of Long))
            SystemId = id
            SystemName = name
            ' A List(Of Long) argument is kept as the same instance, so later changes to it show
            ' up here. Any other sequence is copied into a new list.
            GateIds = If(TryCast(ids, List(Of Long)), New List(Of Long)(ids))
        End Sub

        Public Overrides Function ToString() As String
            Return $"{SystemName} - {GateIds.Count} gates"
        End Function
    End Class
End Namespace
