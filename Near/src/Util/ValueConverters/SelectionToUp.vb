' Decides whether the selected list item can move up. It needs a selected FileInformation, more
' than one item, a real selection and a position that is not already first. Values arrive as
' index, count and then the selected file, and any unset binding gives False.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Talmedor.FileSystem

Namespace Util.ValueConverters
    Public Class SelectionToUp
        Implements IMultiValueConverter

        Public Function Convert(values() As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
            Implements IMultiValueConverter.Convert
            If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return False
            Dim index = DirectCast(values(0), Integer)
            Dim count = DirectCast(values(1), Integer)

            ' For example, with count 3, index 1 and 2 allow a move. Index 0 is already first, and
            ' -1 means nothing is selected. A one-item list never allows a move.
            If CType(values(2), FileInformation) IsNot Nothing AndAlso
                count > 1 AndAlso index <> -1 AndAlso index <> 0 Then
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
