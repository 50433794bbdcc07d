' One-way converter that turns a null, empty or whitespace-only string into String.Empty and
' passes other values through. It refuses non-String targets and has no ConvertBack.
Imports System.Globalization
Imports System.Windows.Data

Namespace Util.ValueConverters
    <ValueConversion(GetType(String), GetType(String))>
    Public Class NullableStringToStringConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' The target is checked before the value, so a wrong target throws even when the value
            ' is null.
            If targetType IsNot GetType(String) Then Throw New InvalidOperationException("The target must be a String.")

            Return If(String.IsNullOrWhiteSpace(value), String.Empty, value)

        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
