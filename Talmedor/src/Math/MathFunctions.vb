' Helpers that convert whole numbers to and from Unicode superscript and subscript digit strings
' and test strings for those characters, plus integer and fraction arithmetic. Each converter
' rebuilds a character lookup table on every call and maps the input one character at a time. The
' fraction helpers work on LFraction values and rely on its comparison operators, Clone,
' IntegerPart and Format. LCD depends on LCM, which in turn depends on GCD.
Imports Talmedor.Math.Fractions

Namespace Math
    Public Class MathFunctions
#Region "Value Comparison"
        ''' <summary>
        ''' Maps each character through the table and parses the result as a Long, so "⁻¹²" becomes
        ''' "-12" and then -12. A character missing from the table throws KeyNotFoundException.
        ''' </summary>
        Public Shared Function ConvertFromSuperScript(ByVal a As String) As Long
            Dim lookupTable As New Dictionary(Of String, String) From {
                {"⁰", "0"},
                {"¹", "1"},
                {"²", "2"},
                {"³", "3"},
                {"⁴", "4"},
                {"⁵", "5"},
                {"⁶", "6"},
                {"⁷", "7"},
                {"⁸", "8"},
                {"⁹", "9"},
                {"·", "."},
                {"⁻", "-"}
            }
            If String.IsNullOrWhiteSpace(a) Then
                Throw New ArgumentException(String.Format("Parameter '{0}' cannot be null or whitespace.", NameOf(a)), NameOf(a))
            End If
            Dim result As String = String.Empty
            For Each item In a
                result &= lookupTable(item)
            Next
            Return Long.Parse(result)
        End Function

        ''' <summary>
        ''' Same mapping as ConvertFromSuperScript, using subscript digits and the subscript minus
        ''' sign; the middle dot is shared by both tables.
        ''' </summary>
        Public Shared Function ConvertFromSubScript(ByVal a As String) As Long
            Dim lookupTable As New Dictionary(Of String, String) From {
                {"₀", "0"},
                {"₁", "1"},
                {"₂", "2"},
                {"₃", "3"},
                {"₄", "4"},
                {"₅", "5"},
                {"₆", "6"},
                {"₇", "7"},
                {"₈", "8"},
                {"₉", "9"},
                {"·", "."},
                {"₋", "-"}
            }
            If String.IsNullOrWhiteSpace(a) Then
                Throw New ArgumentException(String.Format("Parameter '{0}' cannot be null or whitespace.", NameOf(a)), NameOf(a))
            End If
            Dim result As String = String.Empty
            For Each item In a
                result &= lookupTable(item)
            Next
            Return Long.Parse(result)
        End Function

        ''' <summary>
        ''' Checks each character on its own against the table. Null, empty or whitespace input
        ''' gives False rather than an exception.
        ''' </summary>
        Public Shared Function IsSuperScript(ByVal a As String) As Boolean
            Dim lookupTable As New Dictionary(Of String, String) From {
                {"⁰", "0"},
                {"¹", "1"},
                {"²", "2"},
                {"³", "3"},
                {"⁴", "4"},
                {"⁵", "5"},
                {"⁶", "6"},
                {"⁷", "7"},
                {"⁸", "8"},
                {"⁹", "9"},
                {"·", "."},
                {"⁻", "-"}
            }
            If String.IsNullOrWhiteSpace(a) Then
                Return False
            End If
            For Each item In a
                If Not lookupTable.ContainsKey(item) Then
                    Return False
                End If
            Next
            Return True
        End Function

        Public Shared Function IsSubScript(ByVal a As String) As Boolean
            Dim lookupTable As New Dictionary(Of String, String) From {
                {"₀", "0"},
                {"₁", "1"},
                {"₂", "2"},
                {"₃", "3"},
                {"₄", "4"},
                {"₅", "5"},
                {"₆", "6"},
                {"₇", "7"},
                {"₈", "8"},
                {"₉", "9"},
                {"·", "."},
                {"₋", "-"}
            }
            If String.IsNullOrWhiteSpace(a) Then
                Return False
            End If
            For Each item In a
                If Not lookupTable.ContainsKey(item) Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' The number is formatted with the given format string first, and each resulting character
        ''' is then mapped; -305 becomes "⁻³⁰⁵". A format that emits characters outside the table,
        ''' such as group separators, throws KeyNotFoundException.
        ''' </summary>
        Public Shared Function ConvertToSuperScript(ByVal a As Long, Optional ByVal format As String = "") As String
            Dim b As String = a.ToString(format)
            Dim lookupTable As New Dictionary(Of String, String) From {
                {"0", "⁰"},
                {"1", "¹"},
                {"2", "²"},
                {"3", "³"},
                {"4", "⁴"},
                {"5", "⁵"},
                {"6", "⁶"},
                {"7", "⁷"},
                {"8", "⁸"},
                {"9", "⁹"},
                {".", "·"},
                {"-", "⁻"}
            }
            Dim result As String = String.Empty
            For Each item In b
                result &= lookupTable(item)
            Next
            Return result
        End Function

        Public Shared Function ConvertToSubScript(ByVal a As Long, Optional ByVal format As String = "") As String
            Dim b As String = a.ToString(format)
            Dim lookupTable As New Dictionary(Of String, String) From {
                {"0", "₀"},
                {"1", "₁"},
                {"2", "₂"},
                {"3", "₃"},
                {"4", "₄"},
                {"5", "₅"},
                {"6", "₆"},
                {"7", "₇"},
                {"8", "₈"},
                {"9", "₉"},
                {".", "·"},
                {"-", "₋"}
            }
            Dim result As String = String.Empty
            For Each item In b
                result &= lookupTable(item)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Gives the least common denominator as the LCM of the two denominators; for 1/4 and 1/6
        ''' this is LCM(4, 6) = 12.
        ''' </summary>
        Public Shared Function LCD(ByVal a As LFraction, ByVal b As LFraction) As Long
            Return LCM(a.Denominator, b.Denominator)
        End Function

        ''' <summary>
        ''' The non-negative branch returns a.Clone rather than a itself, the same convention that
        ''' Min follows.
        ''' </summary>
        Public Shared Function Abs(ByVal a As LFraction) As LFraction
            If a < 0 Then
                Return (-a)
            Else
                Return a.Clone
            End If
        End Function
        ''' <summary>
        ''' Builds a new fraction from the integer part of a and keeps its format.
        ''' </summary>
        Public Shared Function Floor(ByVal a As LFraction) As LFraction
            Return New LFraction(a.IntegerPart, a.Format)
        End Function
        ''' <summary>
        ''' When neither value is less than the other, a clone of a is returned.
        ''' </summary>
        Public Shared Function Min(ByVal a As LFraction, ByVal b As LFraction) As LFraction
            If a < b Then
                Return a.Clone
            ElseIf b < a Then
                Return b.Clone
            Else
                Return a.Clone
            End If
        End Function
        ''' <summary>
        ''' Euclid's algorithm on absolute values. For GCD(12, 18) the pairs go (12, 18), (18, 12),
        ''' (12, 6), (6, 0), giving 6. If b starts at 0, a is returned unchanged, sign included.
        ''' </summary>
        Public Shared Function GCD(ByVal a As Long, ByVal b As Long) As Long
            While b <> 0
                Dim temp = b
                b = System.Math.Abs(a) Mod System.Math.Abs(b)
                a = temp
            End While
            Return a
        End Function
        ''' <summary>
        ''' The product is computed before dividing, so a result outside the Long range raises
        ''' OverflowException. LCM(4, 6) = 24 \ 2 = 12, and LCM(0, 0) divides by zero.
        ''' </summary>
        Public Shared Function LCM(ByVal a As Long, ByVal b As Long) As Long
            Return (a * b) \ GCD(a, b)
        End Function
        ''' <summary>
        ''' VB Mod keeps the sign of the dividend, so -3 Mod 2 is -1 and negative odd numbers still
        ''' return False.
        ''' </summary>
        Public Shared Function IsEven(ByVal a As Long) As Boolean
            Return a Mod 2 = 0
        End Function
        ''' <summary>
        ''' A fractional part leaves a non-zero remainder, for example 2.5 Mod 1 = 0.5. NaN and
        ''' infinities give NaN, so they return False.
        ''' </summary>
        Public Shared Function IsInteger(ByVal a As Double) As Boolean
            Return a Mod 1 = 0
        End Function
        Public Shared Function IsInteger(ByVal a As Decimal) As Boolean
            Return a Mod 1 = 0
        End Function
#End Region
    End Class
End Namespace
