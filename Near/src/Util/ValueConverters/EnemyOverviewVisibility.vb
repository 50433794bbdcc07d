' Chooses which of two layouts shows the hostile character details. The inputs are the character
' (null when there is none), a Boolean flag and the layout's orientation string. The "Vertical"
' layout shows when the flag is True, any other orientation shows when it is False, and neither
' shows without a character.
Imports System.Windows.Data
Imports System.Windows
Imports Near.Core.Entities.NigsEntities

Namespace Util.ValueConverters
Public Class EnemyOverviewVisibility
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return Visibility.Collapsed

        ' A null value passes through CType as Nothing, which the checks below treat as no
        ' character to show.
        Dim hostileSystemContext As NigsCharacter = CType(values(0), NigsCharacter)
        Dim vis As Boolean = DirectCast(values(1), Boolean)
        Dim orientation As String = DirectCast(values(2), String)

        If orientation = "Vertical" Then
            If hostileSystemContext IsNot Nothing AndAlso vis Then
                Return Visibility.Visible
            End If
        Else
            If hostileSystemContext IsNot Nothing AndAlso Not vis Then
                Return Visibility.Visible
            End If
        End If

        Return Visibility.Collapsed

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
