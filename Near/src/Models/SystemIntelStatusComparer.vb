' Orders SystemIntel items by Status: "Hostile" first, "Unknown" last, and every other status in
' between. Equal statuses, or two different statuses that are neither Hostile nor Unknown, fall
' back to case-insensitive system name order.
Imports System.Collections
Imports Near.Core.Entities.IntelEntities

Namespace Models
Public Class SystemIntelStatusComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
        Implements IComparer.Compare

        Dim si1 As SystemIntel = DirectCast(x, SystemIntel)
        Dim si2 As SystemIntel = DirectCast(y, SystemIntel)

        Dim result As Integer
        If si1.Status = si2.Status Then
            result = String.Compare(si1.SystemName, si2.SystemName, StringComparison.InvariantCultureIgnoreCase)
        ElseIf si1.Status = "Hostile" Then
            result = -1
        ElseIf si2.Status = "Hostile" Then
            result = 1
        ElseIf si1.Status = "Unknown" Then
            result = 1
        ElseIf si2.Status = "Unknown" Then
            result = -1
        Else
            result = String.Compare(si1.SystemName, si2.SystemName, StringComparison.InvariantCultureIgnoreCase)
        End If

        Return result
    End Function
End Class
End Namespace
