' Displays a Boolean as the text "Yes" or "No" for a one-way binding to a String property.
Imports System.Windows.Data
Namespace Util.ValueConverters
<ValueConversion(GetType(Boolean), GetType(String))>
Public Class BoolToYesNo
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Any other target type throws, so the converter cannot feed text into a non-text
        ' property.
        If targetType IsNot GetType(String) Then
            Throw New InvalidOperationException("The target must be a String")
        End If
        ' A null value converts through CBool to False, so it shows "No".
        Return If(CBool(value), "Yes", "No")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If targetType IsNot GetType(Boolean) Then
            Throw New InvalidOperationException("The target must be a boolean")
        End If
        Return New NotImplementedException()
    End Function
End Class
End Namespace
