' Computes a negative margin on the side named by a dock string, sized by a shadow depth plus
' blur. Values arrive as the dock name, the depth and the blur. Unset bindings, a NaN or zero
' depth, and an unknown dock name all give a zero margin.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Util.ValueConverters
    Public Class ToRelativeMargin
        Implements IMultiValueConverter

        Public Function Convert(values() As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IMultiValueConverter.Convert
            If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return New Thickness(0)

            Dim dock = DirectCast(values(0), String)
            ' Depth and blur must be boxed Doubles, or DirectCast throws.
            Dim shadowDepth = DirectCast(values(1), Double)
            Dim shadowBlur = DirectCast(values(2), Double)

            ' A zero depth gives no offset even when the blur is not zero.
            If Double.IsNaN(shadowDepth) OrElse shadowDepth = 0 Then Return New Thickness(0)

            ' The dock text must equal one of the four literal names; any other text falls through
            ' to a zero margin.
            Select Case dock
                Case "Bottom" ' Bottom
                    ' For example, depth 4 and blur 2 give a bottom margin of -6.
                    Return New Thickness(0, 0, 0, (-shadowDepth - shadowBlur))
                Case "Left" ' Left
                    ' Left and Right use half the depth, so depth 4 and blur 2 give -4. Left also
                    ' sets 1 at the top and bottom.
                    Return New Thickness((-shadowDepth / 2 - shadowBlur), 1, 0, 1)
                Case "Right" ' Right
                    Return New Thickness(0, 0, (-shadowDepth / 2 - shadowBlur), 0)
                Case "Top" ' Top
                    Return New Thickness(0, (-shadowDepth - shadowBlur), 0, 0)
            End Select
            Return New Thickness(0)
        End Function

        Public Function ConvertBack(value As Object,
                                    targetTypes() As Type,
                                    parameter As Object,
                                    culture As CultureInfo) As Object() _
            Implements IMultiValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
