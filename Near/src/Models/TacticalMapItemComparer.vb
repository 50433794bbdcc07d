' Orders tactical map items by the Euclidean distance of each item's point closest to the origin
' (0, 0), nearest first. For example, a point at (3, 4) is at distance 5 and sorts before (6, 0)
' at distance 6.
Imports System.Collections.Generic
Imports System.Windows
Imports Near.Models.TacticalMap

Namespace Models
Public Class TacticalMapItemComparer
    Implements IComparer(Of TacticalMapItemDataBase)

    Public Function Compare(ByVal x As TacticalMapItemDataBase, ByVal y As TacticalMapItemDataBase) As Integer _
        Implements IComparer(Of TacticalMapItemDataBase).Compare

        Return GetDistanceToOrigin(x.GetPointClosestToOrigin()).CompareTo(GetDistanceToOrigin(y.GetPointClosestToOrigin()))
    End Function

    Private Function GetDistanceToOrigin(ByVal p As Point) As Double
        Return Math.Sqrt(Math.Pow(p.X, 2) + Math.Pow(p.Y, 2))
    End Function
End Class
End Namespace
