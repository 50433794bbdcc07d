' Shows an element only when the channel's log file state, the first value, equals the state the
' element stands for, the second value.
Imports System.Windows.Data
Imports System.Globalization
Imports Near.Core.Entities.Enums
Imports System.Windows

Namespace Util.ValueConverters
Public Class ChannelStateToVisibilityConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' A failed cast, such as from an unresolved binding or a value of another type, lands in
        ' the Catch. The element is then collapsed instead of an exception reaching the binding
        ' engine.
        Try
            Dim sourceState As ChannelLogFileInfoStates = DirectCast(values(0), ChannelLogFileInfoStates)
            Dim targetState As ChannelLogFileInfoStates = DirectCast(values(1), ChannelLogFileInfoStates)

            If sourceState = targetState Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        Catch ex As Exception
            Return Visibility.Collapsed
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
