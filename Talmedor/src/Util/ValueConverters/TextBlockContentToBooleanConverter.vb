Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Util.ValueConverters
    <ValueConversion(GetType(Object), GetType(Boolean))>
    Public Class TextBlockContentToBooleanConverter
        Inherits BaseConverter
        Implements IValueConverter

        ''' <summary>
        ''' CType throws InvalidCastException for any value that is not a TextBlock. A null value
        ''' casts to Nothing, and reading .Text on it then throws NullReferenceException.
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' The bound value must be the TextBlock itself, not its Text; True means it shows
            ' non-whitespace text.
            Return Not String.IsNullOrWhiteSpace(CType(value, System.Windows.Controls.TextBlock).Text)
        End Function

        ''' <summary>
        ''' Always throws, so a binding that uses this converter has to be one-way. Any attempt to
        ''' push the target value back to the source ends in NotImplementedException.
        ''' </summary>
        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object,
      ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class
End Namespace
