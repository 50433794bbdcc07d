' Picks between two Integer bindings using a Boolean one, like an inline If. The values are the
' condition, the result when True and the result when False.
Imports System.Windows.Data
Imports System.Windows

Namespace Util.ValueConverters
Public Class IifInteger
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Yields 0 until all three bindings resolve, so the target gets a neutral number instead
        ' of a cast error.
        If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return 0

        Dim val1 As Boolean = DirectCast(values(0), Boolean)
        Dim val2 As Integer = DirectCast(values(1), Integer)
        Dim val3 As Integer = DirectCast(values(2), Integer)
        Return If(val1, val2, val3)
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
