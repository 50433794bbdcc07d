' Maps Nothing to Visible and any other value to Collapsed, the reverse of NotNothingToVisibility.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Util.ValueConverters
    <ValueConversion(GetType(Object), GetType(Visibility))>
    Public Class NothingToVisibility
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object _
            Implements IValueConverter.Convert
            ' Only a Visibility target is accepted; any other target throws.
            If targetType IsNot GetType(Visibility) Then Throw New InvalidOperationException("The target must be a Visibility")

            ' An unset binding arrives as DependencyProperty.UnsetValue, which is not Nothing, so
            ' it collapses the element.
            Return IIf(value Is Nothing, Visibility.Visible, Visibility.Collapsed)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
            Return New NotImplementedException()
        End Function
    End Class
End Namespace
