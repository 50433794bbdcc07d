Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Util.ValueConverters
Public Class ApiInfoToEnabled : Implements IMultiValueConverter

    ''' <summary>
    ''' values(0) is the API key text and values(1) the character id; any binding that has not yet
    ''' produced a value gives False.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert


        If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then
            Return False
        End If

        Dim apiKey = DirectCast(values(0), String)
        Dim characterId = DirectCast(values(1), String)
        Dim parsedApiKey As Integer
        ' The key must parse as an Integer: "12345" passes, while "12a" or a value beyond Integer
        ' range returns False.
        If Not Integer.TryParse(apiKey, parsedApiKey) Then
            Return False
        Else
            ' "0" and "-5" parse but fail the positive test, and a blank or Nothing character id
            ' also gives False.
            If CDbl(apiKey) > 0 AndAlso Not String.IsNullOrWhiteSpace(characterId) Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Only one-way bindings are supported; a two-way binding would throw here.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
