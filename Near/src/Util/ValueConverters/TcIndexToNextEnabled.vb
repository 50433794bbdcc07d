' Enables a Next control while a bound index points before the last of a bound count of items,
' with the index arriving first and the count second.
Imports System.Globalization
Imports System.Windows.Data

Namespace Util.ValueConverters
    Public Class TcIndexToNextEnabled
        Implements IMultiValueConverter

        Public Function Convert(values() As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IMultiValueConverter.Convert
            Dim index = CInt(values(0))
            Dim count = CInt(values(1))

            ' An index of -1 means nothing is selected, so Next is disabled.
            If index = -1 Then Return False
            ' For example, with count 4, indexes 0, 1 and 2 give True and index 3 gives False.
            ' With count 1, index 0 is already last.
            If index = (count - 1) Then Return False
            Return True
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
