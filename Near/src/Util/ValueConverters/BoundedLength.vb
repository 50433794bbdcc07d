' Computes a length from four Double bindings in this order: top, bottom, an absolute maximum and
' an average width. Normally the length is the span from bottom to top. When that span is
' negative, a capped fallback replaces it.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Namespace Util.ValueConverters
Public Class BoundedLength
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If Values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return False

        Dim topVal As Double = DirectCast(Values(0), Double)
        Dim bottomVal As Double = DirectCast(Values(1), Double)
        Dim absMaxVal As Double = DirectCast(Values(2), Double)
        Dim avgHostileFleetWidth As Double = DirectCast(Values(3), Double)

        ' A negative span, for example top 50 and bottom 80, is replaced by the smaller of the
        ' average width and the maximum. With a width of 120 and a maximum of 100, the result is
        ' 100.
        If topVal - bottomVal < 0 Then

            If avgHostileFleetWidth < absMaxVal Then
                Return avgHostileFleetWidth

            Else
                Return absMaxVal

            End If

        ElseIf Double.IsNaN(topVal) Then
            ' This branch is reached when top is NaN. NaN minus anything is NaN, and NaN < 0 is
            ' False, so the first test never catches that case.
            Return bottomVal
        Else
            ' For example, top 300 and bottom 120 give 180.
            Return (topVal - bottomVal)

        End If
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

End Namespace
