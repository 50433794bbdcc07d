Imports System.Windows
Imports Talmedor.Controls.Enums

Namespace Controls.ControlHelpers
    ''' <summary>
    ''' Where an adorner sits: the corner of the adorned element, the quadrant it extends into and an extra offset.
    ''' </summary>
    Public Class Position

#Region "Properties"
        Public Property Corner As CornerPosition

        Public Property Quadrant As QuadrantPosition

        Public Property OffSet As Point
#End Region

#Region "Operators"
        Public Shared Operator =(a As Position, b As Position) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Corner = b.Corner AndAlso a.Quadrant = b.Quadrant AndAlso a.OffSet = b.OffSet
        End Operator

        Public Shared Operator <>(a As Position, b As Position) As Boolean
            Return Not a = b
        End Operator
#End Region

    End Class
End Namespace
