' Decides whether a control tied to a character-name filter type is shown. The first value is the
' selected filter type, and the second is the type the control belongs to. "Label" controls show
' for any filter that is not excluded, and other controls show only when their type matches the
' selection.
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows

Namespace Util.ValueConverters
Public Class CharacterNamesFilterTypeToVisibility
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If Values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return Visibility.Collapsed
        Dim FilterType As String = DirectCast(Values(0), String)
        Dim VisibilityType As String = DirectCast(Values(1), String)

        ' These two selections hide every control, labels included, because this check runs before
        ' the "Label" test.
        If FilterType = "None - Current Session" OrElse
            FilterType = "Radar" Then

            Return Visibility.Collapsed

        End If

        If VisibilityType = "Label" Then
            Return Visibility.Visible

        ElseIf FilterType = VisibilityType Then
            Return Visibility.Visible

        Else
            Return Visibility.Collapsed

        End If

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
