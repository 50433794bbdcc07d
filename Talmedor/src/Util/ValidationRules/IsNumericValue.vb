' Validation rule that passes any value Visual Basic's IsNumeric accepts, such as a number or text
' that parses as one.
Imports System.Globalization
Imports System.Windows.Controls

Namespace Util.ValidationRules
    Public Class IsNumericValue
        Inherits ValidationRule

        Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
            If Not IsNumeric(value) Then Return New ValidationResult(False, "Value needs to be numeric.")
            Return New ValidationResult(True, "Value is numeric.")
        End Function

    End Class
End Namespace
