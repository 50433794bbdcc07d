' Represents a rational number as a Long numerator and denominator, kept in one normal form so
' that values can be compared term by term. Simplify produces that form: zero is stored as 0/0, a
' negative denominator hands its sign to the numerator, both terms are divided by their GCD, and
' an integer part plus a remainder fraction is cached for display. Every operator returns a value
' built through a constructor or Clone, so each result is normalized the same way. Strings are
' matched by ParseFraction against three regular expressions and then checked and simplified by a
' constructor or by TryParse. ToString renders the cached parts according to the inherited Format.
Imports System.Text.RegularExpressions

Namespace Math.Fractions
Public Class LFraction
    Inherits Fraction(Of Long)
    ''' <summary>
    ''' There are three patterns: a bare signed integer; n/d, where each side may carry a '-' or a
    ''' Unicode symbol and use any Unicode number characters; and a mixed number 'i n/d', where only
    ''' the integer is signed. No string can match two of them. Only the fraction forms contain a
    ''' slash, and the plain fraction allows no whitespace inside its numerator while the mixed form
    ''' requires it after the integer. So the dictionary's enumeration order never changes which
    ''' pattern wins.
    ''' </summary>
    Private Shared ReadOnly _StrRepPatterns As New Dictionary(Of String, Regex) From {
        {"IntegerPattern", New Regex("^\s*(?<Integer>\-?\d+)\s*$", RegexOptions.Compiled)},
        {"FractionPattern", New Regex("^\s*(?<Numerator>(\p{S}|\-)?\p{N}+)\s*[\/]\s*(?<Denominator>(\p{S}|\-)?\p{N}+)\s*$", RegexOptions.Compiled)},
        {"IntegerFractionPattern",
         New Regex("^\s*((?<Integer>\-?\d+)\s+((?<Numerator>\p{N}+)\s*[\/]\s*(?<Denominator>\p{N}+)))\s*$",
                   RegexOptions.Compiled)}
    }

    ''' <summary>
    ''' Goes through the three-argument constructor, which maps a zero numerator back to 0/0 and
    ''' re-runs Simplify on any other value.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Return New LFraction(_Numerator, _Denominator, _Format)
    End Function

    ''' <summary>
    ''' Parses straight into the inherited fields. '0/0' and '0/5' are accepted and stored as zero
    ''' by Simplify, while a nonzero numerator over zero, such as '3/0', throws. Exceptions from
    ''' Convert.ToInt64 inside ParseFraction also propagate from here, unlike in TryParse.
    ''' </summary>
    Public Sub New(ByVal fStr As String)
        If ParseFraction(fStr, _Numerator, _Denominator) Then
            If _Numerator <> 0 AndAlso _Denominator = 0 Then
                Throw New DivideByZeroException($"Parameter '{NameOf(fStr)}' cannot have a zero denominator: divide by zero.")
            End If
            ' Simplify both reduces the terms, which = relies on, and fills the integer and
            ' remainder parts that ToString prints.
            Simplify()
        Else
            Throw New ArgumentException(
                $"{fStr} is an invalid string representation of a fraction.", "fStr")
        End If
    End Sub
    ''' <summary>
    ''' Same flow as the single-argument string constructor; the display format is assigned before
    ''' parsing.
    ''' </summary>
    Public Sub New(ByVal fStr As String, ByVal format As Enums.FractionFormats)
        MyBase.Format = format
        If ParseFraction(fStr, _Numerator, _Denominator) Then
            If _Numerator <> 0 AndAlso _Denominator = 0 Then
                Throw New DivideByZeroException($"Parameter '{NameOf(fStr)}' cannot have a zero denominator: divide by zero.")
            End If
            Simplify()
        Else
            Throw New ArgumentException(
                $"{fStr} is an invalid string representation of a fraction.", "fStr")
        End If
    End Sub

    ''' <summary>
    ''' Zero is stored as 0/0 and skips Simplify. Any other n becomes n/1, so Simplify caches
    ''' integer part n with a zero remainder; for example, 5 prints as '5'.
    ''' </summary>
    Public Sub New(ByVal numerator As Long)
        If numerator = 0 Then
            _Numerator = 0
            _Denominator = 0
        Else
            _Numerator = numerator
            _Denominator = 1
            Simplify()
        End If
    End Sub
    Public Sub New(ByVal numerator As Long, ByVal format As Enums.FractionFormats)
        MyBase.Format = format
        If numerator = 0 Then
            _Numerator = 0
            _Denominator = 0
        Else
            _Numerator = numerator
            _Denominator = 1
            Simplify()
        End If
    End Sub

    ''' <summary>
    ''' The zero-numerator test comes before the denominator test, so (0, 0) and (0, 7) both give
    ''' zero while (3, 0) throws. Example: (6, -4) is stored as 6/-4 and then becomes -3/2 in
    ''' Simplify.
    ''' </summary>
    Public Sub New(ByVal numerator As Long, ByVal denominator As Long)
        If numerator = 0 Then
            _Numerator = 0
            _Denominator = 0
        Else
            If denominator = 0 Then
                Throw New DivideByZeroException($"Parameter '{NameOf(denominator)}' cannot be zero: divide by zero.")
            End If
            _Numerator = numerator
            _Denominator = denominator
            Simplify()
        End If
    End Sub
    Public Sub New(ByVal numerator As Long, ByVal denominator As Long, ByVal format As Enums.FractionFormats)
        MyBase.Format = format
        If numerator = 0 Then
            _Numerator = 0
            _Denominator = 0
        Else
            If denominator = 0 Then
                Throw New DivideByZeroException($"Parameter '{NameOf(denominator)}' cannot be zero: divide by zero.")
            End If
            _Numerator = numerator
            _Denominator = denominator
            Simplify()
        End If
    End Sub

    ''' <summary>
    ''' Built without a format argument, so the result does not carry this instance's Format. The
    ''' unary minus operator, by contrast, does keep it.
    ''' </summary>
    Public Function Negate() As LFraction
        Return New LFraction(-_Numerator, _Denominator)
    End Function

    ''' <summary>
    ''' Swaps the stored terms, and the constructor renormalizes them: -2/3 becomes 3/-2, which
    ''' Simplify turns into -3/2.
    ''' </summary>
    Public Function Invert() As LFraction
        Return New LFraction(_Denominator, _Numerator)
    End Function
    
    ''' <summary>
    ''' Normalizes the stored terms in place and derives the mixed-number cache (_IntegerPart,
    ''' _NumeratorFracPart, _DenominatorFracPart) that ToString reads. Every constructor calls it
    ''' for nonzero values.
    ''' </summary>
    Public Sub Simplify()
        ' Zero is stored as 0/0, as the numeric constructors do, so a parsed "0" equals them.
        If _Numerator = 0 Then
            _Denominator = 0
            Return
        End If
        ' Moves the sign onto the numerator before reducing, so 3/-6 becomes -3/6. The comparison
        ' operators cross-multiply and depend on denominators not being negative.
        If _Denominator < 0 Then
            _Numerator *= -1
            _Denominator *= -1
        End If

        ' Divides both terms by the value from MathFunctions.GCD, so 6/8 becomes 3/4. Reducing is
        ' what lets 2/4 and 1/2 end up with identical stored terms.
        Dim gcd As Long = MathFunctions.GCD(_Numerator, _Denominator)
        _Numerator \= gcd
        _Denominator \= gcd

        ' The first branch handles improper values, where the numerator's magnitude exceeds the
        ' denominator. Otherwise, n equal to plus or minus d is a whole plus or minus one, and
        ' anything else is a proper fraction.
        Dim isPositive As Boolean = (_Numerator > 0)
        If ((_Numerator > _Denominator) AndAlso (isPositive <> False)) OrElse
           ((-1 * _Numerator > _Denominator) AndAlso (Not isPositive)) Then
            ' For negatives the integer part takes the sign and the remainder is made positive.
            ' For -7/3, Truncate(-2.33) gives -2, then -1 * (-7 - (-2 * 3)) = 1, so the value
            ' displays as '-2 1/3'.
            If Not isPositive Then
                _IntegerPart = System.Math.Truncate(_Numerator / _Denominator)
                _NumeratorFracPart = -1 * (_Numerator - _IntegerPart * _Denominator)
                _DenominatorFracPart = _Denominator
            Else
                ' Dividing Long values with / yields a Double, and Truncate cuts toward zero: 7/3
                ' gives 2 with remainder 7 - 6 = 1. Whole values also land here; 5/1 gives integer
                ' part 5 with remainder 0.
                _IntegerPart = System.Math.Truncate(_Numerator / _Denominator)
                _NumeratorFracPart = _Numerator - _IntegerPart * _Denominator
                _DenominatorFracPart = _Denominator
            End If
        Else
            ' Reached by 1/1 and -1/1. The remainder is zeroed so ToString prints only the
            ' integer.
            If (_Numerator = _Denominator) OrElse (-1 * _Numerator = _Denominator) Then
                _IntegerPart = IIf(isPositive, 1L, -1L)
                _NumeratorFracPart = 0
                _DenominatorFracPart = 0
            Else
                ' A proper fraction keeps its sign in the remainder numerator, so -2/3 is cached
                ' as integer 0 and remainder -2/3.
                _IntegerPart = 0
                _NumeratorFracPart = _Numerator
                _DenominatorFracPart = _Denominator
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tries each pattern and fills the ByRef outputs from the first match, returning False when
    ''' none matches. The values are raw: no reduction and no zero-denominator check happen here,
    ''' both of which are left to the callers.
    ''' </summary>
    Private Shared Function ParseFraction(fStr As String, ByRef numerator As Long, ByRef denominator As Long) As Boolean
        For Each element As KeyValuePair(Of String, Regex) In _StrRepPatterns
            Dim rMatch As Match = element.Value.Match(fStr)
            If rMatch.Success Then
                Select Case element.Key
                    Case "IntegerPattern"
                        ' An integer n is returned as n over 1.
                        numerator = Convert.ToInt64(rMatch.Groups("Integer").Value)
                        denominator = 1
                    Case "FractionPattern"
                        Dim nStr As String = rMatch.Groups("Numerator").Value
                        Dim dStr As String = rMatch.Groups("Denominator").Value
                        ' Numerator and denominator are examined separately. Superscript text in
                        ' the numerator and subscript text in the denominator go through the
                        ' MathFunctions converters, and any other text goes through
                        ' Convert.ToInt64.
                        If MathFunctions.IsSuperScript(nStr) Then
                            numerator = MathFunctions.ConvertFromSuperScript(nStr)
                        Else
                            numerator = Convert.ToInt64(nStr)
                        End If
                        If MathFunctions.IsSubScript(dStr) Then
                            denominator = MathFunctions.ConvertFromSubScript(dStr)
                        Else
                            denominator = Convert.ToInt64(dStr)
                        End If
                    Case "IntegerFractionPattern"
                        Dim nStr As String = rMatch.Groups("Numerator").Value
                        Dim dStr As String = rMatch.Groups("Denominator").Value
                        If MathFunctions.IsSuperScript(nStr) Then
                            numerator = MathFunctions.ConvertFromSuperScript(nStr)
                        Else
                            numerator = Convert.ToInt64(nStr)
                        End If
                        If MathFunctions.IsSubScript(dStr) Then
                            denominator = MathFunctions.ConvertFromSubScript(dStr)
                        Else
                            denominator = Convert.ToInt64(dStr)
                        End If

                        ' IIf returns Object, so the chosen sign is unboxed with DirectCast before
                        ' use.
                        Dim signVar As Long = DirectCast(IIf(Convert.ToInt64(rMatch.Groups("Integer").Value) < 0, -1L, 1L), Long)
                        Dim intPartValue As Long = Convert.ToInt64(rMatch.Groups("Integer").Value)
                        ' The integer's sign applies to the whole mixed number: its magnitude
                        ' times the denominator is added before the sign. So '-1 1/2' becomes -(1
                        ' + 1 * 2) = -3 over 2, not -1 + 1/2.
                        numerator = signVar*(numerator + System.Math.Abs(intPartValue)*denominator)
                End Select

                ' The first matching pattern ends the search.
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Never throws: a non-matching string, conversion errors and the three-argument constructor's
    ''' zero-denominator check all give False, and parseResult is not assigned then. For example,
    ''' '3/0' parses to 3 and 0, the constructor throws DivideByZeroException, and False is
    ''' returned. On success the result uses the given format, which defaults to
    ''' SubScriptIntegerFraction.
    ''' </summary>
    Public Shared Function TryParse(strRepresentation As String, ByRef parseResult As LFraction,
                                    Optional format As Enums.FractionFormats = Enums.FractionFormats.SubScriptIntegerFraction) _
        As Boolean
        Dim num As Long = 0
        Dim denom As Long = 0
        Try
            If ParseFraction(strRepresentation, num, denom) Then
                parseResult = New LFraction(num, denom, format)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function


    'Addition
    Public Shared Operator -(ByVal a As LFraction) As LFraction
        ' Routed through the Long * LFraction operator, which rebuilds the value with the
        ' operand's format.
        Return -1*a
    End Operator
    
    Public Shared Operator +(ByVal a As LFraction, ByVal b As LFraction) As LFraction
        ' Zero is stored with denominator 0, so cross-multiplying with it would zero the result's
        ' denominator. For example, 0 + 1/2 would compute (0*2 + 1*0)/(0*2) and come out as zero.
        ' Returning a copy of the other operand avoids this.
        If (a.Numerator = 0) Then
            Return DirectCast(b.Clone(), LFraction)
        ElseIf (b.Numerator = 0) Then
            Return DirectCast(a.Clone(), LFraction)
        Else
            ' Cross-multiplication followed by reduction in the constructor: 1/2 + 1/3 = (3 + 2)/6
            ' = 5/6. The result takes the left operand's format.
            Return New LFraction(a.Numerator*b.Denominator + b.Numerator*a.Denominator, a.Denominator*b.Denominator,
                                 a._Format)
        End If
    End Operator
    Public Shared Operator -(ByVal a As LFraction, ByVal b As LFraction) As LFraction
        If (a.Numerator = 0) Then
            ' Zero minus b is the negation of a copy of b, again avoiding zero's denominator of 0.
            Return -(b.Clone)
        ElseIf (b.Numerator = 0) Then
            Return DirectCast(a.Clone(), LFraction)
        Else
            ' 1/2 - 1/3 = (1*3 - 1*2)/6 = 1/6.
            Return New LFraction(a.Numerator*b.Denominator - b.Numerator*a.Denominator, a.Denominator*b.Denominator,
                                 a._Format)
        End If
    End Operator

    'Multiplication
    Public Shared Operator *(ByVal a As LFraction, ByVal b As LFraction) As LFraction
        ' No zero shortcut is needed here: a zero operand makes the product numerator 0, and the
        ' constructor maps that to zero before it looks at the denominator.
        Return New LFraction(a.Numerator*b.Numerator, a.Denominator*b.Denominator, a._Format)
    End Operator

    'Division
    Public Shared Operator \(ByVal a As LFraction, ByVal b As LFraction) As LFraction
        ' In this class \ gives the same exact quotient as /, not an integer division.
        If (b.Numerator = 0) Then
            Throw New DivideByZeroException($"Parameter '{NameOf(b)}' cannot be zero: divide by zero.")
        ElseIf ((a.Numerator = 0) AndAlso (b.Numerator <> 0)) Then
            Return New LFraction(0, a._Format)
        Else
            Return New LFraction(a.Numerator*b.Denominator, a.Denominator*b.Numerator, a._Format)
        End If
    End Operator
    Public Shared Operator /(ByVal a As LFraction, ByVal b As LFraction) As LFraction
        ' This test must come first: a zero b has denominator 0, which would make the product
        ' numerator 0 and silently return zero instead of throwing.
        If (b.Numerator = 0) Then
            Throw New DivideByZeroException($"Parameter '{NameOf(b)}' cannot be zero: divide by zero.")
        ElseIf ((a.Numerator = 0) AndAlso (b.Numerator <> 0)) Then
            Return New LFraction(0, a._Format)
        Else
            ' Multiplies by the reciprocal: (1/2) / (3/4) = (1*4)/(2*3) = 4/6, reduced to 2/3. A
            ' negative b puts the sign in the denominator, which Simplify then moves.
            Return New LFraction(a.Numerator*b.Denominator, a.Denominator*b.Numerator, a._Format)
        End If
    End Operator

    'Equals to
    Public Shared Operator =(ByVal a As LFraction, ByVal b As LFraction) As Boolean
        ' The null cases are settled first, so comparing with Nothing never reads a member.
        If (a Is Nothing) AndAlso (b Is Nothing) Then
            Return True
        ElseIf ((a Is Nothing) OrElse (b Is Nothing)) Then
            Return False
        Else
            ' Comparing terms directly works only because every instance is normalized: 2/4 and
            ' 1/2 are both stored as 1/2, and zero is stored as 0/0 by every constructor.
            Return ((a.Numerator = b.Numerator) AndAlso (a.Denominator = b.Denominator))
        End If
    End Operator
    Public Shared Operator <>(ByVal a As LFraction, ByVal b As LFraction) As Boolean
        Return Not (a = b)
    End Operator

    'Greater than
    Public Shared Operator >(ByVal a As LFraction, ByVal b As LFraction) As Boolean
        ' Zero needs its own cases because its denominator of 0 would make both cross products 0.
        ' A zero left side is greater only than a negative right side.
        If (a = b) Then
            Return False
        ElseIf ((a.Numerator = 0) AndAlso (b.Numerator <> 0)) Then
            Return (b.Numerator < 0)
        ElseIf ((a.Numerator <> 0) AndAlso (b.Numerator = 0)) Then
            Return (a.Numerator > 0)
        Else
            ' Cross-multiplying preserves the order because signs sit on the numerators: 1/2 > 1/3
            ' since 1*3 = 3 > 1*2 = 2.
            Dim leftSideOfEq As Long = a.Numerator*b.Denominator
            Dim rightSideOfEq As Long = b.Numerator*a.Denominator
            Return leftSideOfEq > rightSideOfEq
        End If
    End Operator
    Public Shared Operator >=(ByVal a As LFraction, ByVal b As LFraction) As Boolean
        ' Both non-strict comparisons combine the strict operator with =.
        Return ((a > b) OrElse (a = b))
    End Operator

    'Less than
    Public Shared Operator <(ByVal a As LFraction, ByVal b As LFraction) As Boolean
        ' Mirror of >: a zero left side is less only than a positive right side.
        If (a = b) Then
            Return False
        ElseIf ((a.Numerator = 0) AndAlso (b.Numerator <> 0)) Then
            Return (b.Numerator > 0)
        ElseIf ((a.Numerator <> 0) AndAlso (b.Numerator = 0)) Then
            Return (a.Numerator < 0)
        Else
            ' For example, -1/2 < 1/3 since -1*3 = -3 < 1*2 = 2.
            Dim leftSideOfEq As Long = a.Numerator*b.Denominator
            Dim rightSideOfEq As Long = b.Numerator*a.Denominator
            Return leftSideOfEq < rightSideOfEq
        End If
    End Operator
    Public Shared Operator <=(ByVal a As LFraction, ByVal b As LFraction) As Boolean
        Return ((a < b) OrElse (a = b))
    End Operator

#Region "Integer Mixed Operations"
    ''' <summary>
    ''' A zero fraction has denominator 0, so b * a.Denominator would drop b; zero plus b is simply
    ''' b. Otherwise b is scaled to the denominator: 1/3 + 2 = (1 + 2*3)/3 = 7/3.
    ''' </summary>
    Public Shared Operator +(ByVal a As LFraction, ByVal b As Long) As LFraction
        If a.Numerator = 0 Then Return New LFraction(b, a._Format)
        Return New LFraction(a.Numerator + b*a.Denominator, a.Denominator, a._Format)
    End Operator
    Public Shared Operator -(ByVal a As LFraction, ByVal b As Long) As LFraction
        ' The negation is done before constructing, so zero minus 4 gives -4.
        If a.Numerator = 0 Then Return New LFraction(-b, a._Format)
        Return New LFraction(a.Numerator - b*a.Denominator, a.Denominator, a._Format)
    End Operator

    'Multiplication
    Public Shared Operator *(ByVal a As LFraction, ByVal b As Long) As LFraction
        ' A zero on either side gives a zero numerator, which the constructor turns into 0/0.
        Return New LFraction(a.Numerator*b, a.Denominator, a._Format)
    End Operator

    'Division
    Public Shared Operator \(ByVal a As LFraction, ByVal b As Long) As LFraction
        ' Dividing by a whole number multiplies the denominator: (2/3) / 4 = 2/12 = 1/6. A
        ' negative b is moved to the numerator by Simplify.
        If (b = 0) Then
            Throw New DivideByZeroException($"Parameter '{NameOf(b)}' cannot be zero: divide by zero.")
        ElseIf ((a.Numerator = 0) AndAlso (b <> 0)) Then
            Return New LFraction(0, a._Format)
        Else
            Return New LFraction(a.Numerator, a.Denominator*b, a._Format)
        End If
    End Operator
    Public Shared Operator /(ByVal a As LFraction, ByVal b As Long) As LFraction
        If (b = 0) Then
            Throw New DivideByZeroException($"Parameter '{NameOf(b)}' cannot be zero: divide by zero.")
        ElseIf ((a.Numerator = 0) AndAlso (b <> 0)) Then
            Return New LFraction(0, a._Format)
        Else
            Return New LFraction(a.Numerator, a.Denominator*b, a._Format)
        End If
    End Operator

    'Equals to
    Public Shared Operator =(ByVal a As LFraction, ByVal b As Long) As Boolean
        ' The guard is needed because zero's denominator is 0, and b * 0 = 0 would otherwise make
        ' zero equal every integer. For other values, equality means n = b*d; 6/3 is stored as 2/1
        ' and so equals 2.
        If ((a.Denominator = 0) AndAlso (b <> 0)) Then
            Return False
        Else
            Return (a.Numerator = b*a.Denominator)
        End If
    End Operator
    Public Shared Operator <>(ByVal a As LFraction, ByVal b As Long) As Boolean
        ' The negation of =, with the same zero guard.
        If ((a.Denominator = 0) AndAlso (b <> 0)) Then
            Return True
        Else
            Return Not (a.Numerator = b*a.Denominator)
        End If
    End Operator

    'Greater than
    Public Shared Operator >(ByVal a As LFraction, ByVal b As Long) As Boolean
        ' Zero is compared as 0 against b; otherwise n > b*d decides, e.g. 7/3 > 2 because 7 > 6.
        Return If(a.Denominator = 0, 0 > b, a.Numerator > b*a.Denominator)
    End Operator
    Public Shared Operator >=(ByVal a As LFraction, ByVal b As Long) As Boolean
        Return ((a > b) OrElse (a = b))
    End Operator

    'Less than
    Public Shared Operator <(ByVal a As LFraction, ByVal b As Long) As Boolean
        ' Same scheme as >: -1/2 < 0 because -1 < 0*2.
        Return If(a.Denominator = 0, 0 < b, a.Numerator < b*a.Denominator)
    End Operator
    Public Shared Operator <=(ByVal a As LFraction, ByVal b As Long) As Boolean
        Return ((a < b) OrElse (a = b))
    End Operator
#End Region

#Region "Integer Reverse Mixed Operations"
    Public Shared Operator +(ByVal a As Long, ByVal b As LFraction) As LFraction
        ' The Long-first forms mirror the fraction-first ones and take the fraction's format.
        If b.Numerator = 0 Then Return New LFraction(a, b._Format)
        Return New LFraction(b.Numerator + a*b.Denominator, b.Denominator, b._Format)
    End Operator
    Public Shared Operator -(ByVal a As Long, ByVal b As LFraction) As LFraction
        ' a minus zero is just a.
        If b.Numerator = 0 Then Return New LFraction(a, b._Format)
        ' 3 - 1/2 = (3*2 - 1)/2 = 5/2.
        Return New LFraction(a*b.Denominator - b.Numerator, b.Denominator, b._Format)
    End Operator

    'Multiplication
    Public Shared Operator *(ByVal a As Long, ByVal b As LFraction) As LFraction
        Return New LFraction(b.Numerator*a, b.Denominator, b._Format)
    End Operator

    'Division
    Public Shared Operator \(ByVal a As Long, ByVal b As LFraction) As LFraction
        If b.Numerator = 0 Then
            Throw New DivideByZeroException($"Parameter '{NameOf(b)}' cannot be zero: divide by zero.")
        ElseIf ((a = 0) AndAlso (b.Numerator <> 0)) Then
            Return New LFraction(0, b._Format)
        Else
            ' a divided by n/d is a*d/n: 2 / (3/4) = 8/3. With 2 / (-1/2), the constructor gets 4
            ' over -1, and Simplify stores that as -4/1.
            Return New LFraction(b.Denominator*a, b.Numerator, b._Format)
        End If
    End Operator
    Public Shared Operator /(ByVal a As Long, ByVal b As LFraction) As LFraction
        If b.Numerator = 0 Then
            Throw New DivideByZeroException($"Parameter '{NameOf(b)}' cannot be zero: divide by zero.")
        ElseIf ((a = 0) AndAlso (b.Numerator <> 0)) Then
            Return New LFraction(0, b._Format)
        Else
            Return New LFraction(b.Denominator*a, b.Numerator, b._Format)
        End If
    End Operator

    'Equals to
    Public Shared Operator =(ByVal a As Long, ByVal b As LFraction) As Boolean
        ' Same zero guard as the fraction-first form, with the operands swapped.
        If ((b.Denominator = 0) AndAlso (a <> 0)) Then
            Return False
        Else
            Return (b.Numerator = a*b.Denominator)
        End If
    End Operator
    Public Shared Operator <>(ByVal a As Long, ByVal b As LFraction) As Boolean
        If ((b.Denominator = 0) AndAlso (a <> 0)) Then
            Return True
        Else
            Return Not (b.Numerator = a*b.Denominator)
        End If
    End Operator

    'Greater than
    Public Shared Operator >(ByVal a As Long, ByVal b As LFraction) As Boolean
        ' a > n/d is tested as a*d > n; against zero it reduces to a > 0.
        Return If(b.Denominator = 0, a > 0, a*b.Denominator > b.Numerator)
    End Operator
    Public Shared Operator >=(ByVal a As Long, ByVal b As LFraction) As Boolean
        Return ((a > b) OrElse (a = b))
    End Operator

    'Less than
    Public Shared Operator <(ByVal a As Long, ByVal b As LFraction) As Boolean
        Return If(b.Denominator = 0, a < 0, a*b.Denominator < b.Numerator)
    End Operator
    Public Shared Operator <=(ByVal a As Long, ByVal b As LFraction) As Boolean
        Return ((a < b) OrElse (a = b))
    End Operator
#End Region

#Region "Integer Reverse Mixed Operations"
    ''' <summary>
    ''' The Integer operand is widened when multiplied by the Long denominator, so the product is
    ''' computed in 64 bits.
    ''' </summary>
    Public Shared Operator +(ByVal a As LFraction, ByVal b As Integer) As LFraction
        If a.Numerator = 0 Then Return New LFraction(b, a._Format)
        Return New LFraction(a.Numerator + b*a.Denominator, a.Denominator, a._Format)
    End Operator
    Public Shared Operator -(ByVal a As LFraction, ByVal b As Integer) As LFraction
        ' Converting with CLng before negating keeps -Integer.MinValue representable.
        If a.Numerator = 0 Then Return New LFraction(-CLng(b), a._Format)
        Return New LFraction(a.Numerator - b*a.Denominator, a.Denominator, a._Format)
    End Operator

    'Multiplication
    Public Shared Operator *(ByVal a As LFraction, ByVal b As Integer) As LFraction
        Return New LFraction(a.Numerator*b, a.Denominator, a._Format)
    End Operator

    'Division
    Public Shared Operator \(ByVal a As LFraction, ByVal b As Integer) As LFraction
        If b = 0 Then
            Throw New DivideByZeroException($"Parameter '{NameOf(b)}' cannot be zero: divide by zero.")
        ElseIf ((a.Numerator = 0) AndAlso (b <> 0)) Then
            Return New LFraction(0, a._Format)
        Else
            ' Same exact-quotient rule as the Long divisor: (2/3) / 2 = 2/6 = 1/3.
            Return New LFraction(a.Numerator, a.Denominator*b, a._Format)
        End If
    End Operator
    Public Shared Operator /(ByVal a As LFraction, ByVal b As Integer) As LFraction
        If b = 0 Then
            Throw New DivideByZeroException($"Parameter '{NameOf(b)}' cannot be zero: divide by zero.")
        ElseIf ((a.Numerator = 0) AndAlso (b <> 0)) Then
            Return New LFraction(0, a._Format)
        Else
            Return New LFraction(a.Numerator, a.Denominator*b, a._Format)
        End If
    End Operator

    'Equals to
    Public Shared Operator =(ByVal a As LFraction, ByVal b As Integer) As Boolean
        If ((a.Denominator = 0) AndAlso (b <> 0)) Then
            Return False
        Else
            ' The same zero guard as the Long form is needed for the same reason.
            Return (a.Numerator = b*a.Denominator)
        End If
    End Operator
    Public Shared Operator <>(ByVal a As LFraction, ByVal b As Integer) As Boolean
        If ((a.Denominator = 0) AndAlso (b <> 0)) Then
            Return True
        Else
            Return Not (a.Numerator = b*a.Denominator)
        End If
    End Operator

    'Greater than
    Public Shared Operator >(ByVal a As LFraction, ByVal b As Integer) As Boolean
        ' Zero is compared as 0 against b; otherwise n > b*d decides.
        Return If(a.Denominator = 0, 0 > b, a.Numerator > b*a.Denominator)
    End Operator
    Public Shared Operator >=(ByVal a As LFraction, ByVal b As Integer) As Boolean
        Return ((a > b) OrElse (a = b))
    End Operator

    'Less than
    Public Shared Operator <(ByVal a As LFraction, ByVal b As Integer) As Boolean
        Return If(a.Denominator = 0, 0 < b, a.Numerator < b*a.Denominator)
    End Operator
    Public Shared Operator <=(ByVal a As LFraction, ByVal b As Integer) As Boolean
        Return ((a < b) OrElse (a = b))
    End Operator
#End Region

#Region "Integer Reverse Mixed Operations"
    Public Shared Operator +(ByVal a As Integer, ByVal b As LFraction) As LFraction
        ' The Integer-first forms follow the Long-first ones and keep the fraction's format.
        If b.Numerator = 0 Then Return New LFraction(a, b._Format)
        Return New LFraction(b.Numerator + a*b.Denominator, b.Denominator, b._Format)
    End Operator
    Public Shared Operator -(ByVal a As Integer, ByVal b As LFraction) As LFraction
        If b.Numerator = 0 Then Return New LFraction(a, b._Format)
        Return New LFraction(a*b.Denominator - b.Numerator, b.Denominator, b._Format)
    End Operator

    'Multiplication
    Public Shared Operator *(ByVal a As Integer, ByVal b As LFraction) As LFraction
        Return New LFraction(b.Numerator*a, b.Denominator, b._Format)
    End Operator

    'Division
    Public Shared Operator \(ByVal a As Integer, ByVal b As LFraction) As LFraction
        If b.Numerator = 0 Then
            Throw New DivideByZeroException($"Parameter '{NameOf(b)}' cannot be zero: divide by zero.")
        ElseIf ((a = 0) AndAlso (b.Numerator <> 0)) Then
            Return New LFraction(0, b._Format)
        Else
            ' a*d/n, with any sign carried by n moved to the numerator by Simplify.
            Return New LFraction(b.Denominator*a, b.Numerator, b._Format)
        End If
    End Operator
    Public Shared Operator /(ByVal a As Integer, ByVal b As LFraction) As LFraction
        If b.Numerator = 0 Then
            Throw New DivideByZeroException($"Parameter '{NameOf(b)}' cannot be zero: divide by zero.")
        ElseIf ((a = 0) AndAlso (b.Numerator <> 0)) Then
            Return New LFraction(0, b._Format)
        Else
            Return New LFraction(b.Denominator*a, b.Numerator, b._Format)
        End If
    End Operator

    'Equals to
    Public Shared Operator =(ByVal a As Integer, ByVal b As LFraction) As Boolean
        If ((b.Denominator = 0) AndAlso (a <> 0)) Then
            Return False
        Else
            ' Same zero guard as the Long-first form.
            Return (b.Numerator = a*b.Denominator)
        End If
    End Operator
    Public Shared Operator <>(ByVal a As Integer, ByVal b As LFraction) As Boolean
        If ((b.Denominator = 0) AndAlso (a <> 0)) Then
            Return True
        Else
            Return Not (b.Numerator = a*b.Denominator)
        End If
    End Operator

    'Greater than
    Public Shared Operator >(ByVal a As Integer, ByVal b As LFraction) As Boolean
        ' Tested as a*d > n; for a zero fraction it is simply a > 0.
        Return If(b.Denominator = 0, a > 0, a*b.Denominator > b.Numerator)
    End Operator
    Public Shared Operator >=(ByVal a As Integer, ByVal b As LFraction) As Boolean
        Return ((a > b) OrElse (a = b))
    End Operator

    'Less than
    Public Shared Operator <(ByVal a As Integer, ByVal b As LFraction) As Boolean
        Return If(b.Denominator = 0, a < 0, a*b.Denominator < b.Numerator)
    End Operator
    Public Shared Operator <=(ByVal a As Integer, ByVal b As LFraction) As Boolean
        Return ((a < b) OrElse (a = b))
    End Operator
#End Region


#Region "Double Mixed Operations"
    ''' <summary>
    ''' Arithmetic converts the Double with CLng, which rounds to the nearest whole number and sends
    ''' halves to the even one. So 1/2 + 2.5 adds 2 and 1/2 + 3.5 adds 4; b's fractional part never
    ''' reaches the result.
    ''' </summary>
    Public Shared Operator +(ByVal a As LFraction, ByVal b As Double) As LFraction
        If a.Numerator = 0 Then Return New LFraction(CLng(b), a._Format)
        Return New LFraction(a.Numerator + CLng(b)*a.Denominator, a.Denominator, a._Format)
    End Operator
    Public Shared Operator -(ByVal a As LFraction, ByVal b As Double) As LFraction
        If a.Numerator = 0 Then Return New LFraction(-CLng(b), a._Format)
        ' 1/2 - 3.0 = (1 - 3*2)/2 = -5/2, shown as '-2 1/2'.
        Return New LFraction(a.Numerator - CLng(b)*a.Denominator, a.Denominator, a._Format)
    End Operator

    'Multiplication
    Public Shared Operator *(ByVal a As LFraction, ByVal b As Double) As LFraction
        ' The rounded factor scales the numerator: (1/3) * 2.0 = 2/3.
        Return New LFraction(a.Numerator*CLng(b), a.Denominator, a._Format)
    End Operator

    'Division
    Public Shared Operator \(ByVal a As LFraction, ByVal b As Double) As LFraction
        If b = 0 Then
            Throw New DivideByZeroException($"Parameter '{NameOf(b)}' cannot be zero: divide by zero.")
        ElseIf ((a.Numerator = 0) AndAlso (b <> 0)) Then
            Return New LFraction(0, a._Format)
        Else
            ' The rounded divisor multiplies the denominator: (1/2) / 3.0 = 1/6.
            Return New LFraction(a.Numerator, a.Denominator*CLng(b), a._Format)
        End If
    End Operator
    Public Shared Operator /(ByVal a As LFraction, ByVal b As Double) As LFraction
        If b = 0 Then
            Throw New DivideByZeroException($"Parameter '{NameOf(b)}' cannot be zero: divide by zero.")
        ElseIf ((a.Numerator = 0) AndAlso (b <> 0)) Then
            Return New LFraction(0, a._Format)
        Else
            Return New LFraction(a.Numerator, a.Denominator*CLng(b), a._Format)
        End If
    End Operator

    'Equals to
    Public Shared Operator =(ByVal a As LFraction, ByVal b As Double) As Boolean
        ' Unlike the arithmetic, comparisons keep b as a Double and evaluate n = b*d in floating
        ' point, so 1/2 equals 0.5 because 1 = 0.5 * 2.
        If ((a.Denominator = 0) AndAlso (b <> 0)) Then
            Return False
        Else
            Return (a.Numerator = b*a.Denominator)
        End If
    End Operator
    Public Shared Operator <>(ByVal a As LFraction, ByVal b As Double) As Boolean
        If ((a.Denominator = 0) AndAlso (b <> 0)) Then
            Return True
        Else
            Return Not (a.Numerator = b*a.Denominator)
        End If
    End Operator

    'Greater than
    Public Shared Operator >(ByVal a As LFraction, ByVal b As Double) As Boolean
        ' Zero is compared as 0 against b; otherwise n > b*d in Double arithmetic decides, e.g.
        ' 1/3 > 0.3 since 1 > 0.9.
        Return If(a.Denominator = 0, 0 > b, a.Numerator > b*a.Denominator)
    End Operator
    Public Shared Operator >=(ByVal a As LFraction, ByVal b As Double) As Boolean
        Return ((a > b) OrElse (a = b))
    End Operator

    'Less than
    Public Shared Operator <(ByVal a As LFraction, ByVal b As Double) As Boolean
        Return If(a.Denominator = 0, 0 < b, a.Numerator < b*a.Denominator)
    End Operator
    Public Shared Operator <=(ByVal a As LFraction, ByVal b As Double) As Boolean
        Return ((a < b) OrElse (a = b))
    End Operator
#End Region

#Region "Double Reverse Mixed Operations"
    Public Shared Operator +(ByVal a As Double, ByVal b As LFraction) As LFraction
        ' CLng(a) rounds before it is scaled to b's denominator: 2.4 + 1/2 = (1 + 2*2)/2 = 5/2.
        If b.Numerator = 0 Then Return New LFraction(CLng(a), b._Format)
        Return New LFraction(b.Numerator + CLng(a)*b.Denominator, b.Denominator, b._Format)
    End Operator
    Public Shared Operator -(ByVal a As Double, ByVal b As LFraction) As LFraction
        If b.Numerator = 0 Then Return New LFraction(CLng(a), b._Format)
        ' 2.0 - 1/3 = (2*3 - 1)/3 = 5/3.
        Return New LFraction(CLng(a)*b.Denominator - b.Numerator, b.Denominator, b._Format)
    End Operator

    'Multiplication
    Public Shared Operator *(ByVal a As Double, ByVal b As LFraction) As LFraction
        Return New LFraction(b.Numerator*CLng(a), b.Denominator, b._Format)
    End Operator

    'Division
    Public Shared Operator \(ByVal a As Double, ByVal b As LFraction) As LFraction
        If b.Numerator = 0 Then
            Throw New DivideByZeroException($"Parameter '{NameOf(b)}' cannot be zero: divide by zero.")
        ElseIf ((a = 0) AndAlso (b.Numerator <> 0)) Then
            Return New LFraction(0, b._Format)
        Else
            ' The rounded a times d over n: 3.0 / (3/4) = 12/3, reduced to 4/1.
            Return New LFraction(b.Denominator*CLng(a), b.Numerator, b._Format)
        End If
    End Operator
    Public Shared Operator /(ByVal a As Double, ByVal b As LFraction) As LFraction
        If b.Numerator = 0 Then
            Throw New DivideByZeroException($"Parameter '{NameOf(b)}' cannot be zero: divide by zero.")
        ElseIf ((a = 0) AndAlso (b.Numerator <> 0)) Then
            Return New LFraction(0, b._Format)
        Else
            Return New LFraction(b.Denominator*CLng(a), b.Numerator, b._Format)
        End If
    End Operator

    'Equals to
    Public Shared Operator =(ByVal a As Double, ByVal b As LFraction) As Boolean
        If ((b.Denominator = 0) AndAlso (a <> 0)) Then
            Return False
        Else
            ' Evaluated in floating point, so 0.5 equals 1/2 because 1 = 0.5 * 2.
            Return (b.Numerator = a*b.Denominator)
        End If
    End Operator
    Public Shared Operator <>(ByVal a As Double, ByVal b As LFraction) As Boolean
        If ((b.Denominator = 0) AndAlso (a <> 0)) Then
            Return True
        Else
            Return Not (b.Numerator = a*b.Denominator)
        End If
    End Operator

    'Greater than
    Public Shared Operator >(ByVal a As Double, ByVal b As LFraction) As Boolean
        ' a > n/d is tested as a*d > n in Double arithmetic; against zero it is a > 0.
        Return If(b.Denominator = 0, a > 0, a*b.Denominator > b.Numerator)
    End Operator
    Public Shared Operator >=(ByVal a As Double, ByVal b As LFraction) As Boolean
        Return ((a > b) OrElse (a = b))
    End Operator

    'Less than
    Public Shared Operator <(ByVal a As Double, ByVal b As LFraction) As Boolean
        ' Mirror of >, e.g. 0.2 < 1/3 since 0.6 < 1.
        Return If(b.Denominator = 0, a < 0, a*b.Denominator < b.Numerator)
    End Operator
    Public Shared Operator <=(ByVal a As Double, ByVal b As LFraction) As Boolean
        Return ((a < b) OrElse (a = b))
    End Operator
#End Region

    ''' <summary>
    ''' Picks a rendering from the inherited Format, using the stored terms or the mixed-number
    ''' parts cached by Simplify. For example, 7/3 prints as '7/3' under Fraction and as '2 1/3'
    ''' under IntegerFraction, and -7/3 as '-2 1/3'.
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case Format
            Case Enums.FractionFormats.Fraction
                ' Whole numbers have denominator 1 after reduction and zero has 0, so both print
                ' only the cached integer part.
                If (_Denominator = 1) OrElse (_Denominator = 0) Then
                    Return $"{_IntegerPart}"
                Else
                    Return $"{_Numerator}/{_Denominator}"
                End If
            Case Enums.FractionFormats.SubScriptFraction
                If (_Denominator = 1) OrElse (_Denominator = 0) Then
                    Return $"{_IntegerPart}"
                Else
                    ' Same as the Fraction case, but the numerator and denominator pass through
                    ' the MathFunctions superscript and subscript converters.
                    Return $"{MathFunctions.ConvertToSuperScript(_Numerator, "")}/{MathFunctions.ConvertToSubScript(_Denominator, "")}"
                End If
            Case Enums.FractionFormats.IntegerFraction
                ' With no integer part, a proper fraction prints alone, e.g. '2/3' or '-2/3'; a
                ' zero remainder prints just the integer.
                If _IntegerPart = 0 Then
                    If _NumeratorFracPart = 0 Then
                        Return $"{_IntegerPart}"
                    Else
                        Return $"{_NumeratorFracPart}/{_DenominatorFracPart}"
                    End If
                Else
                    If _NumeratorFracPart = 0 Then
                        Return $"{_IntegerPart}"
                    Else
                        ' Uses the space-separated layout that IntegerFractionPattern reads back:
                        ' '-2 1/3' re-parses as -(2*3 + 1)/3 = -7/3.
                        Return $"{_IntegerPart} {_NumeratorFracPart}/{_DenominatorFracPart}"
                    End If
                End If
            ' Same layout as IntegerFraction, with the remainder in superscript and subscript
            ' digits. This is TryParse's default format.
            Case Enums.FractionFormats.SubScriptIntegerFraction
                If _IntegerPart = 0 Then
                    If _NumeratorFracPart = 0 Then
                        Return $"{_IntegerPart}"
                    Else
                        Return _
                            $"{MathFunctions.ConvertToSuperScript(_NumeratorFracPart, "")}/{MathFunctions.ConvertToSubScript(_DenominatorFracPart, "")}"
                    End If
                Else
                    If _NumeratorFracPart = 0 Then
                        Return $"{_IntegerPart}"
                    Else
                        Return _
                            $"{_IntegerPart} {MathFunctions.ConvertToSuperScript(_NumeratorFracPart, "")}/{MathFunctions.ConvertToSubScript(_DenominatorFracPart, "")}"
                    End If
                End If
            Case Enums.FractionFormats.MultiLineFraction
                Return "String representation not implemented."
            Case Enums.FractionFormats.MultiLineIntegerFraction
                Return "String representation not implemented."
            Case Else
                ' Any format value not listed prints the raw stored terms, which is '0/0' for
                ' zero.
                Return $"{_Numerator}/{_Denominator}"
        End Select
    End Function
End Class
End Namespace
