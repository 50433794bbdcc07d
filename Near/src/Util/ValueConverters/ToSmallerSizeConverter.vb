' Subtracts a bound amount from a bound size and clamps the result at zero, so the size never goes
' negative. Values arrive as the size first and the amount second, and any unset binding gives 0.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Util.ValueConverters
    Public Class ToSmallerSizeConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IMultiValueConverter.Convert
            If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return 0
            ' Both values must be boxed Doubles; a boxed Integer would make DirectCast throw.
            Dim size = DirectCast(values(0), Double)
            Dim rest = DirectCast(values(1), Double)

            ' For example, 100 and 30 give 70, while 30 and 100 give 0 rather than -70. The inline
            ' If widens 0 to Double, so this path returns a Double.
            Return If(size - rest < 0, 0, size - rest)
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
