' Hides an element once a bound unsigned radius reaches a threshold passed as the
' ConverterParameter, and shows it while the radius is below that threshold.
Imports System.Globalization
Imports System.Windows.Data

Namespace Util.ValueConverters
    Public Class RadiusToVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IValueConverter.Convert
            ' The value must be a boxed UInteger and the parameter a boxed Integer, or DirectCast
            ' throws. The two are compared after widening to Long. For example, radius 5 with
            ' parameter 5 gives Collapsed, and radius 4 gives Visible.
            Return IIf(DirectCast(value, UInteger) >= DirectCast(parameter, Integer), Windows.Visibility.Collapsed, Windows.Visibility.Visible)
        End Function

        Public Function ConvertBack(value As Object,
                                    targetType As Type,
                                    parameter As Object,
                                    culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
            Return New NotImplementedException()
        End Function
    End Class
End Namespace
