' Shows an element only when the first bound object exists and the second bound count is above
' zero. Unresolved bindings and a missing object both collapse it.
Imports System.Windows.Data
Imports System.Windows

Namespace Util.ValueConverters
Public Class HostileCountToVisibility
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return Visibility.Collapsed
        If values(0) Is Nothing Then Return Visibility.Collapsed
        ' The count comparison is late-bound, so 2 shows the element and 0 hides it whatever the
        ' numeric type.
        Return If(values(1) > 0, Visibility.Visible, Visibility.Collapsed)
    End Function


    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class


End Namespace
