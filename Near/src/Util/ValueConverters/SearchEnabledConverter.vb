' Enables search only when interaction is off and a tactical name with visible text is bound. The
' MultiBinding supplies the Boolean flag first and the name second, and any unset binding disables
' search.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Util.ValueConverters
    Public Class SearchEnabledConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IMultiValueConverter.Convert
            If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return False
            ' The first value must be a boxed Boolean and the second a String or Nothing, or
            ' DirectCast throws.
            Dim interactionEnabled = DirectCast(values(0), Boolean)
            Dim tacticalName = DirectCast(values(1), String)

            ' For example, False with "Alpha" gives True. True with any name gives False, and so
            ' does False with "" or Nothing.
            If interactionEnabled OrElse String.IsNullOrWhiteSpace(tacticalName) Then Return False Else Return True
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
