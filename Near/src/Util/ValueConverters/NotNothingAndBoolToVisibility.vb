' Shows an element only when a bound object is present and a bound flag is true, with the object
' first and the flag second in a MultiBinding; any unset binding collapses the element.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Util.ValueConverters
    Public Class NotNothingAndBoolToVisibility
        Implements IMultiValueConverter

        Public Function Convert(values() As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IMultiValueConverter.Convert
            ' The unset check comes first, so the DirectCast below never receives
            ' DependencyProperty.UnsetValue while a binding has no value yet.
            If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return Visibility.Collapsed
            Dim showAutopilot = values(0)
            ' The second value must be a Boolean or Nothing; any other boxed type makes DirectCast
            ' throw.
            Dim showPath = DirectCast(values(1), Boolean)

            ' Only the presence of the first value matters, not its content. For example, any
            ' object with True gives Visible, while Nothing with True gives Collapsed.
            If showAutopilot IsNot Nothing AndAlso showPath Then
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
