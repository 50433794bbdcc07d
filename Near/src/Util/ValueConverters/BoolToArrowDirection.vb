' Maps a Boolean to a left or right arrow direction and back again. Each direction first refuses
' any target type other than the one it produces.
Imports System.Windows.Data
Imports Talmedor.Controls.Enums

Namespace Util.ValueConverters
<ValueConversion(GetType(Boolean), GetType(ArrowDirections))>
Public Class BoolToArrowDirection
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(ArrowDirections) Then
            Throw New InvalidOperationException("The target must be a ArrowDirections")
        End If
        ' True gives Left and False gives Right. ConvertBack reverses this, so only Left maps back
        ' to True.
        Return If(CBool(value), ArrowDirections.Left, ArrowDirections.Right)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If targetType IsNot GetType(Boolean) Then
            Throw New InvalidOperationException("The target must be a Boolean")
        End If
        Return DirectCast(value, ArrowDirections) = ArrowDirections.Left
    End Function
End Class
End Namespace
