' Shows an element when a bound count is above zero and collapses it at zero or below. It is meant
' for one-way bindings to a Visibility property.
Imports System.Windows.Data
Imports System.Windows

Namespace Util.ValueConverters
<ValueConversion(GetType(Integer), GetType(Visibility))>
Public Class CountToVisibility
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Visibility) Then
            Throw New InvalidOperationException("The target must be a Visibility")
        End If

        ' The comparison is late-bound on the object value, so any numeric type works. For
        ' example, 3 shows the element and 0 hides it.
        Return If(value > 0, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If targetType IsNot GetType(Integer) Then
            Throw New InvalidOperationException("The target must be a Integer")
        End If
        Return New NotImplementedException
    End Function
End Class
End Namespace
