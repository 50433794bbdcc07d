' Shows individual hostile character entries only when there is a hostile context object and
' grouping by background grid is off. A missing context or an unresolved binding collapses the
' entries.
Imports System.Windows.Data
Imports System.Windows

Namespace Util.ValueConverters
Public Class NisCharacterVertical
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return Visibility.Collapsed

        Dim hostileSystemContext As Object = values(0)
        Dim useBackgroundGrid As Boolean = DirectCast(values(1), Boolean)

        ' A null context leaves nothing to show, so it is checked before the grouping flag.
        If hostileSystemContext Is Nothing Then
            Return Visibility.Collapsed
        ElseIf useBackgroundGrid Then
            'don't display individual characters if we are grouping by corporation
            Return Visibility.Collapsed
        Else
            Return Visibility.Visible
        End If

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
