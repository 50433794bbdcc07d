' Turns a Boolean into a window resize mode for a one-way binding. True lets the window resize
' with a grip, and False only allows minimizing.
Imports System.Windows.Data
Imports System.Windows

Namespace Util.ValueConverters
<ValueConversion(GetType(Boolean), GetType(ResizeMode))>
Public Class BoolToResize
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Rejects targets that are not a ResizeMode, so a misplaced binding fails loudly instead
        ' of receiving a wrong kind of value.
        If targetType IsNot GetType(ResizeMode) Then
            Throw New InvalidOperationException("The target must be a ResizeMode")
        End If
        Return If(CBool(value), ResizeMode.CanResizeWithGrip, ResizeMode.CanMinimize)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If targetType IsNot GetType(Boolean) Then
            Throw New InvalidOperationException("The target must be a boolean")
        End If
        Return New NotImplementedException()
    End Function
End Class
End Namespace
