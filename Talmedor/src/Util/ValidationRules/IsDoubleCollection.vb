' Validation rule that accepts text holding a comma-separated list of numbers. Each piece is first
' parsed as a Double, and then WPF's DoubleCollection.Parse checks the whole string.
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Util.ValidationRules
    Public Class IsDoubleCollection
        Inherits ValidationRule

        Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
            ' DirectCast throws if the bound value is not a String.
            If String.IsNullOrWhiteSpace(DirectCast(value, String)) Then
                Return New ValidationResult(False, "No value entered.")
            End If
            Dim theValue As String = DirectCast(value, String)
            Dim theCollection As New List(Of Double)
            If String.IsNullOrWhiteSpace(theValue) Then Return New ValidationResult(False, "Value cannot be empty!")
            ' Empty pieces are dropped, so "1,,2" or a trailing comma passes this loop. Each piece
            ' is parsed with the current culture, not with cultureInfo.
            Dim stringValues = theValue.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
            For Each stringValue In stringValues
                Dim doubleValue As Double
                If Double.TryParse(stringValue, doubleValue) Then
                    theCollection.Add(doubleValue)
                Else
                    Return New ValidationResult(False, "Value needs to be a comma delimited double collection!")
                End If
            Next stringValue

            ' The parse result is discarded; only whether the call throws matters.
            Try
                ' Try to parse with WPF DoubleCollection class. As it also checks the value ends with a value we do not use that
                ' specific validation or parsing
                Dim testParse = DoubleCollection.Parse(theValue)
            Catch ex As Exception
                Return New ValidationResult(False, "Value is not a valid comma delimited double collection!")
            End Try

            Return New ValidationResult(True, "Valid comma delimited double collection!")
        End Function

    End Class
End Namespace
