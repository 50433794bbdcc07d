' Picks a row height from a comma-separated list using two Booleans: whether the kill-mail view is
' enabled and whether its history is shown. The list must hold at least four integers, one for
' each combination.
Imports System.Windows.Data
Imports System.Windows

Namespace Util.ValueConverters
Public Class NisKillMailLocations
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return 0

        Dim enableKillMailView As Boolean = DirectCast(values(0), Boolean)
        Dim showKillMailHistory As Boolean = DirectCast(values(1), Boolean)
        Dim rowHeights As String = DirectCast(values(2), String)

        ' Empty entries are dropped, so "100,,50,0,20" still yields four heights. Surrounding
        ' spaces are kept, and Integer.Parse tolerates them.
        Dim rowHeightsArray() As String = rowHeights.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)

        ' The index order is: both on gives 0, view only gives 1, history only gives 2, and both
        ' off gives 3. For example, "200,150,80,0" with the view on and history off gives 150.
        If enableKillMailView AndAlso showKillMailHistory Then
            Return Integer.Parse(rowHeightsArray(0))

        ElseIf enableKillMailView AndAlso Not showKillMailHistory Then
            Return Integer.Parse(rowHeightsArray(1))

        ElseIf Not enableKillMailView AndAlso showKillMailHistory Then
            Return Integer.Parse(rowHeightsArray(2))

        Else
            Return Integer.Parse(rowHeightsArray(3))

        End If

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
