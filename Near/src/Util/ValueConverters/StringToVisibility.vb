' Shows an element only when the bound text contains at least one non-whitespace character.
' Nothing, empty and whitespace-only text collapse it.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Util.ValueConverters
    <ValueConversion(GetType(String), GetType(Visibility))>
    Public Class StringToVisibility
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object _
            Implements IValueConverter.Convert
            ' Only a Visibility target is accepted; any other target throws.
            If targetType IsNot GetType(Visibility) Then Throw New InvalidOperationException("The target must be a Visibility")

            ' For example, "  " gives Collapsed and "a" gives Visible. DirectCast requires the
            ' value to be a String or Nothing.
            Return IIf(String.IsNullOrWhiteSpace(DirectCast(value, String)), Visibility.Collapsed, Visibility.Visible)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
            If targetType IsNot GetType(String) Then Throw New InvalidOperationException("The target must be a String")

            Return New NotImplementedException()
        End Function
    End Class
End Namespace
