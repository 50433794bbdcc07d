Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Markup

Namespace Controls.ControlHelpers.WorkSpaceHelpers.ValueConverters
<ValueConversion(GetType(Double), GetType(Double))>
Public Class ZoomAdjustConverter
    Inherits MarkupExtension
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The value must be a boxed Double or DirectCast throws, and zero gives negative infinity
        ' while negatives give NaN.
        Return System.Math.Log(DirectCast(value, Double))
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return System.Math.Exp(DirectCast(value, Double))
    End Function

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return Me
    End Function
End Class
End Namespace
