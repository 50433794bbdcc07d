' Shows a panel only when the currently chosen entity equals the entity this panel belongs to. The
' two are compared as bound strings in a MultiBinding, and any unset binding hides the panel.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Util.ValueConverters
    Public Class TacticalAddEntityVisibility
        Implements IMultiValueConverter

        Public Function Convert(values() As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IMultiValueConverter.Convert
            If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return Visibility.Collapsed
            ' Both values must be Strings or Nothing, or DirectCast throws.
            Dim currentEntity = DirectCast(values(0), String)
            Dim panelEntity = DirectCast(values(1), String)

            ' The Visual Basic = operator treats Nothing and "" as equal, so a Nothing current
            ' entity matches a panel whose entity text is empty.
            If currentEntity = panelEntity Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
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
