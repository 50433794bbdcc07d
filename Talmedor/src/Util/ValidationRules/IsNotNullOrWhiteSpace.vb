' Validation rule that fails for a missing, empty or whitespace-only string. A bound value that is
' not a String makes DirectCast throw.
Imports System.Globalization
Imports System.Windows.Controls

Namespace Util.ValidationRules
    Public Class IsNotNullOrWhiteSpace
        Inherits ValidationRule

        Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
            Dim s As String = DirectCast(value, String)
            If String.IsNullOrWhiteSpace(s) Then
                Return New ValidationResult(False, "No value entered.")
            End If
            Return New ValidationResult(True, "Value entered.")

        End Function

    End Class
End Namespace
