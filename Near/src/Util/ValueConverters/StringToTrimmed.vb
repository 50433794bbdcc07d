' Shows bound text with its leading and trailing whitespace removed, and treats a Nothing value as
' empty text.
Imports System.Globalization
Imports System.Windows.Data

Namespace Util.ValueConverters
    <ValueConversion(GetType(String), GetType(String))>
    Public Class StringToTrimmed
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object _
            Implements IValueConverter.Convert
            ' Only a String target is accepted. The value itself must be a String or Nothing,
            ' because DirectCast throws on any other type.
            If targetType IsNot GetType(String) Then Throw New InvalidOperationException("The target must be a String")

            ' A Nothing value is shown as empty text.
            Return If(DirectCast(value, String), String.Empty).Trim
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
            If targetType IsNot GetType(String) Then Throw New InvalidOperationException("The target must be a String")

            ' The target check above runs first, so a wrong target type reports that problem
            ' rather than this exception.
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
