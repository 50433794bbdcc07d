Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Namespace Util.ValueConverters
Public Class TacticalSettingsMultiBoolToVisibility
    Implements IMultiValueConverter

    ''' <param name="values">
    ''' Collection of bool values: (Check documentaiton for number of inputs).
    ''' Value 1. - True: Radar is set, False: Radar Not set.
    ''' Value 2. - True: Overview mode is active, False: Overview Mode is inactive.
    ''' </param>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return Visibility.Collapsed

        Dim isRadarSet As Boolean = DirectCast(values(0), Boolean)
        Dim isInOverviewMode As Boolean = DirectCast(values(1), Boolean)

        ' Visible only when radar is not set and overview mode is active. The other three
        ' combinations collapse.
        If isRadarSet = False AndAlso
            isInOverviewMode <> False Then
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
