' Maps a Boolean to an up or down arrow direction and back. It is the vertical counterpart of the
' left/right arrow converter, and each direction checks its target type first.
Imports System.Windows.Data
Imports System.Windows
Imports Talmedor.Controls.Enums

Namespace Util.ValueConverters
<ValueConversion(GetType(Boolean), GetType(ArrowDirections))>
Public Class BoolToUpDownArrowDirection
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(ArrowDirections) Then
            Throw New InvalidOperationException("The target must be a ArrowDirections")
        End If
        ' True gives Up and False gives Down. CBool also accepts values that convert to Boolean,
        ' such as the string "True".
        Return If(CBool(value), ArrowDirections.Up, ArrowDirections.Down)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If targetType IsNot GetType(Boolean) Then
            Throw New InvalidOperationException("The target must be a Boolean")
        End If
        ' Only Up converts back to True, so Down gives False.
        Return DirectCast(value, ArrowDirections) = ArrowDirections.Up
    End Function
End Class
End Namespace
