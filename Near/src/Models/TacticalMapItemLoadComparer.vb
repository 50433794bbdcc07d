' Puts every item that is not TacticalSystemData before every TacticalSystemData item, so systems
' end up last. Two items in the same group compare as 0, so their relative order depends only on
' the sort algorithm.
Imports System.Collections.Generic
Imports Near.Models.TacticalMap

Namespace Models
Public Class TacticalMapItemLoadComparer
    Implements IComparer(Of TacticalMapItemDataBase)

    Public Function Compare(ByVal x As TacticalMapItemDataBase, ByVal y As TacticalMapItemDataBase) As Integer _
        Implements IComparer(Of TacticalMapItemDataBase).Compare
        Dim toReturn As Integer

        If TypeOf x Is TacticalSystemData AndAlso TypeOf y Is TacticalSystemData Then
            toReturn = 0
        ElseIf TypeOf x Is TacticalSystemData AndAlso Not TypeOf y Is TacticalSystemData Then
            toReturn = 1
        ElseIf Not TypeOf x Is TacticalSystemData AndAlso TypeOf y Is TacticalSystemData Then
            toReturn = -1
        Else
            toReturn = 0
        End If

        Return toReturn
    End Function
End Class
End Namespace
