' Shows the note panel only when the note pad flag is on and the solo mode flag is off, reading
' both as Booleans from a MultiBinding; any unset binding collapses it.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Util.ValueConverters
    Public Class NotePanelVisibility
        Implements IMultiValueConverter

        Public Function Convert(values() As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IMultiValueConverter.Convert
            ' This check runs before the casts, so the Boolean DirectCasts below never see
            ' UnsetValue.
            If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return Visibility.Collapsed
            Dim showNotePad = DirectCast(values(0), Boolean)
            Dim soloMode = DirectCast(values(1), Boolean)

            ' The pair True and False gives Visible. The pairs True and True, False and False, and
            ' False and True all give Collapsed, so solo mode hides the panel whatever the note
            ' pad flag is.
            If showNotePad AndAlso Not soloMode Then Return Visibility.Visible Else Return Visibility.Collapsed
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
