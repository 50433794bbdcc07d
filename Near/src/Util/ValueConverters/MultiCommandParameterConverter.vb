' Bundles several bound values into one object array so they travel as a single value, such as a
' command parameter.
Imports System.Windows.Data

Namespace Util.ValueConverters
Public Class MultiCommandParameterConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Returns a copy of the array rather than the array itself, so later changes to the
        ' binding's own array do not alter what was handed out.
        Return values.Clone
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
