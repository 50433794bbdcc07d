' A pair of system ids treated as an undirected link. Equals matches the two ids in either order,
' so (1, 2) equals (2, 1).
Namespace Models.TacticalMap.GateCamp
Public Class ConnectedTacticalSystems
    Implements IEquatable(Of ConnectedTacticalSystems)

    Public Property SystemId1 As Long
    Public Property SystemId2 As Long

#Region "Implementation of IEquatable"

    Public Overloads Function Equals(ByVal other As ConnectedTacticalSystems) As Boolean Implements IEquatable(Of ConnectedTacticalSystems).Equals
        Return (Me.SystemId1 = other.SystemId1 AndAlso Me.SystemId2 = other.SystemId2) OrElse (Me.SystemId1 = other.SystemId2 AndAlso Me.SystemId2 = other.SystemId1)
    End Function

#End Region 'Implementation of IEquatable
End Class
End Namespace
