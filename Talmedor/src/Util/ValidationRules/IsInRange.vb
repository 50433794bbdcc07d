Imports System.Globalization
Imports System.Windows.Controls

Namespace Util.ValidationRules
    Public Class IsInRange
        Inherits ValidationRule

        Public Property MaxValue() As Double
        Public Property MinValue() As Double

        Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
            ' DirectCast throws InvalidCastException when the bound value is not a String, instead
            ' of returning a failed result. A null value passes through and is handled by
            ' IsNumeric.
            Dim v As String = DirectCast(value, String)
            Dim result As Double = 0.0
            ' IsNumeric runs first, and Double.TryParse with NumberStyles.Number is stricter than
            ' it. Text such as "1e3" passes IsNumeric but fails the parse, because exponents are
            ' not allowed, so it reaches the last branch. Parsing uses the thread's current
            ' culture, so under en-US "1,000" gives 1000.
            If Not IsNumeric(v) Then
                Return New ValidationResult(False, "Value needs to be a numeric integer.")
            ElseIf Double.TryParse(v, NumberStyles.Number, CultureInfo.CurrentCulture, result) Then
                ' Both bounds are inclusive: with MinValue 0 and MaxValue 10, 0 and 10 pass and
                ' 10.01 fails. Both default to 0.
                If result <= MaxValue And result >= MinValue Then
                    Return New ValidationResult(True, $"Value is in range [{MinValue}  {MaxValue}].")
                Else
                    Return New ValidationResult(False, $"Value needs to be in range [{MinValue}  {MaxValue}].")
                End If
            Else
                Return New ValidationResult(False, "Value needs to be numeric.")
            End If
        End Function

    End Class
End Namespace
