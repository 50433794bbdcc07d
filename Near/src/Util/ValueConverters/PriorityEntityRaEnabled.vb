' Returns True only when a bound name has non-whitespace text and a bound FileInformation is
' present and not named "Default". The MultiBinding supplies the name first and the file second,
' and any unset binding gives False.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Talmedor.FileSystem

Namespace Util.ValueConverters
    Public Class PriorityEntityRaEnabled
        Implements IMultiValueConverter

        Public Function Convert(values() As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IMultiValueConverter.Convert
            If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return False
            ' DirectCast needs a String or Nothing; a Nothing name is then rejected by
            ' IsNullOrWhiteSpace below.
            Dim name = DirectCast(values(0), String)
            Dim ra = CType(values(1), FileInformation)

            ' For example, "Alpha" with a file named "Main" gives True, "Alpha" with a file named
            ' "Default" gives False, and "  " gives False with any file.
            If Not String.IsNullOrWhiteSpace(name) AndAlso
                ra IsNot Nothing AndAlso ra.Name <> "Default" Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function ConvertBack(value As Object,
                                    targetTypes() As Type,
                                    parameter As Object,
                                    culture As CultureInfo) As Object() _
            Implements IMultiValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
