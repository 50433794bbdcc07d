' Combines two Boolean bindings, whether the scroll bar is used and whether it is set to show
' always, into one Boolean. The result is True when either flag is set, a logical OR.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Util.ValueConverters
Public Class BoolToWsScrollBarVisibility
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Before both bindings resolve, the result is False, as if neither flag were set.
        If Values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return False
        Dim useScrollBar As Boolean = DirectCast(Values(0), Boolean)
        Dim showAlways As Boolean = DirectCast(Values(1), Boolean)
        Return If(useScrollBar, True, showAlways)
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
