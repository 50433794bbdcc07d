' Decides whether a control tied to a name filter type is shown. The first value is the selected
' filter type, and the second is the type the control stands for. Non-filtering selections hide
' everything, "Label" controls show for any remaining filter, and other controls show only on an
' exact match.
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows

Namespace Util.ValueConverters
Public Class FilterTypeToVisibility
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return Visibility.Collapsed

        Dim NameFilterType = DirectCast(values(0), String)
        Dim MatchType = DirectCast(values(1), String)

        ' Just in case there is some missed filtering 
        If NameFilterType = "None" OrElse
            NameFilterType = "None - Current Session" OrElse
            NameFilterType = "Radar" OrElse
            NameFilterType = "Active Radar" Then
            Return Visibility.Collapsed
        End If

        If MatchType = "Label" Then
            'this must be done after filtering out 'None', etc.
            Return Visibility.Visible
        ElseIf NameFilterType = MatchType Then
            ' Matching is plain string equality. For example, the selection "Active System" shows
            ' only the control whose type is "Active System".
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
