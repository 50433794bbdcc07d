Imports System.Globalization
Imports System.Windows.Controls

Namespace Util.ValidationRules
    Public Class IsStringInteger
        Inherits ValidationRule

        Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
            Dim v As String = DirectCast(value, String)
            ' Unlike IsNotNegative, null, empty and whitespace-only input fail here, so this rule
            ' also makes the field required.
            If String.IsNullOrWhiteSpace(v) Then
                Return New ValidationResult(False, "No value entered.")
            End If
            ' The parsed number is discarded; only whether parsing succeeded decides the result.
            ' Sign and range are left to other rules.
            Dim result As Integer
            ' Integer style in the current culture: "12" and " -12 " pass; "12.0" and values
            ' beyond Int32 range fail.
            If Integer.TryParse(v, result) Then
                Return New ValidationResult(True, "Value is integer.")
            Else
                Return New ValidationResult(False, "Value is not an integer value.")
            End If

        End Function

    End Class
End Namespace
