' Enables a Back control only when a bound index is past the first position.
Imports System.Globalization
Imports System.Windows.Data

Namespace Util.ValueConverters
    <ValueConversion(GetType(Boolean), GetType(Boolean))>
    Public Class TcIndexToBackEnabled
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object _
            Implements IValueConverter.Convert
            ' CInt converts any numeric value or numeric text, and turns Nothing into 0.
            Dim index = CInt(value)

            ' Both 0, the first position, and -1, no selection, give False; any index of 1 or more
            ' gives True.
            If index <= 0 Then Return False

            Return True
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
