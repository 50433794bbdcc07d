' Decides visibility for the name filter controls, including two special control types, "Names"
' and "Names Active System". The first value is the selected filter type, and the second is the
' control's type. Non-filtering selections hide every control except those two. "Active System"
' hides "Names" and shows "Names Active System", while every other selection does the reverse.
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows

Namespace Util.ValueConverters
Public Class NisNamesVisibility
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return Visibility.Collapsed

        Dim filterType As String = DirectCast(values(0), String)
        Dim visibilityType As String = DirectCast(values(1), String)

        If filterType = "None" OrElse
            filterType = "None - Current Session" OrElse
            filterType = "Radar" OrElse
            filterType = "Active Radar" Then

            ' With the filter "Radar", for example, a "Names" control passes this gate and is
            ' shown by the later "Names" branch. A "Label" control is collapsed here.
            If visibilityType <> "Names" AndAlso visibilityType <> "Names Active System" Then
                Return Visibility.Collapsed
            End If

        End If

        If visibilityType = "Label" Then
            ' A "Label" control that gets this far shows for any filter except "Active System".
            If filterType = "Active System" Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End If

        If filterType = "Active System" AndAlso (visibilityType = "Names" OrElse visibilityType = "Names Active System") Then
            Return If(visibilityType = "Names", Visibility.Collapsed, Visibility.Visible)

        ElseIf visibilityType = "Names" Then
            Return Visibility.Visible

        ElseIf visibilityType = "Names Active System" Then
            Return Visibility.Collapsed

        ElseIf filterType = visibilityType Then
            ' Any remaining control shows only when its type equals the selected filter exactly.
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
