Imports System.Globalization
Imports System.Windows.Controls

Namespace Util.ValidationRules
    Public Class IsNotNegative
        Inherits ValidationRule

        Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
            ' A non-String bound value makes DirectCast throw InvalidCastException rather than
            ' fail validation.
            Dim v As String = DirectCast(value, String)
            ' Empty input counts as valid; this rule alone does not require a value.
            If String.IsNullOrWhiteSpace(v) Then
                Return New ValidationResult(True, "No value entered so it cannot be negative.")
            ElseIf v.First = "-" Then
                Return New ValidationResult(False, "Value needs to be positive.")
            End If
            Return New ValidationResult(True, "Value is positive.")
        End Function

    End Class
End Namespace
