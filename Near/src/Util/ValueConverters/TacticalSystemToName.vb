' Builds a display name from a bound name and a second bound text, adding an asterisk after the
' name when that second text has content. An unset name gives empty text, and an unset or blank
' second value leaves the name unmarked.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Util.ValueConverters
    Public Class TacticalSystemToName
        Implements IMultiValueConverter

        Public Function Convert(values() As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IMultiValueConverter.Convert
            ' An empty string is returned when every binding is unset, or when the first one is.
            If values.All(Function(e) e Is DependencyProperty.UnsetValue) Then Return String.Empty
            If values(0) Is DependencyProperty.UnsetValue Then Return String.Empty
            ' OrElse skips the cast when the second value is unset. For example, "Alpha" with "x"
            ' gives "Alpha*", and "Alpha" with "" or an unset second value gives "Alpha".
            Return IIf(values(1) Is DependencyProperty.UnsetValue OrElse
                    String.IsNullOrWhiteSpace(DirectCast(values(1), String)), DirectCast(values(0), String), String.Format("{0}*", DirectCast(values(0), String)))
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
