' Enables a Finish control only when a bound index sits on the last of a bound count of items,
' with the index arriving first and the count second.
Imports System.Globalization
Imports System.Windows.Data

Namespace Util.ValueConverters
    Public Class TcIndexToFinishEnabled
        Implements IMultiValueConverter

        Public Function Convert(values() As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IMultiValueConverter.Convert
            ' For example, with count 4, Finish is enabled at index 3 only.
            Dim index = CInt(values(0))
            Dim count = CInt(values(1))

            ' The -1 case is checked first. For an empty list, count 0 makes count - 1 equal -1,
            ' and without this check no selection would enable Finish.
            If index = -1 Then
                Return False
            ElseIf index = (count - 1) Then
                Return True
            End If
            Return False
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
