' Orders SystemIntel items by LastReceivedIntel, smaller values first. Ties are broken by system
' name, ignoring case under the invariant culture. Both arguments are cast with DirectCast, so
' passing anything that is not a SystemIntel throws InvalidCastException.
Imports System.Collections
Imports Near.Core.Entities.IntelEntities

Namespace Models
Public Class SystemIntelLastActivityComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
        Implements IComparer.Compare
        Dim si1 As SystemIntel = DirectCast(x, SystemIntel)
        Dim si2 As SystemIntel = DirectCast(y, SystemIntel)

        Dim toReturn As Integer
        If si1.LastReceivedIntel = si2.LastReceivedIntel Then
            toReturn = String.Compare(si1.SystemName, si2.SystemName, StringComparison.InvariantCultureIgnoreCase)
        ElseIf si1.LastReceivedIntel < si2.LastReceivedIntel Then
            toReturn = -1
        ElseIf si1.LastReceivedIntel > si2.LastReceivedIntel Then
            toReturn = 1
        Else
            toReturn = String.Compare(si1.SystemName, si2.SystemName, StringComparison.InvariantCultureIgnoreCase)
        End If

        Return toReturn
    End Function
End Class
End Namespace
