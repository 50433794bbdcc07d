' Models one matrix row as an ordered list of LFraction entries, kept in the inherited _Values
' list, with M as its length. The constructors fill that list in several ways: with zeros, with a
' single one, with a run of zeros followed by ones, from comma-separated text, from a column's
' entries, or from given numbers. They pass the row and fraction display formats to the base
' constructor. Arithmetic operators work entry by entry and write into a fresh zero row of the
' same length, then copy the formats of the row operand. Row-with-row operators and comparisons
' need equal lengths and throw ArgumentException otherwise, while Row times Column returns a
' single LFraction.
Namespace Math.LinearAlgebra
<Serializable()> _
Public Class Row
    Inherits MatrixElement

    Public ReadOnly Property M() As UInteger
        Get
            ' The length is read from the entry count on every call, so it follows any change to
            ' _Values, and the Integer count is converted to UInteger.
            Return _Values.Count
        End Get
    End Property

    Public ReadOnly Property T() As Column
        Get
            ' Transpose: each call builds a new Column through Column's Row constructor, and
            ' nothing is cached on this row.
            Return New Column(Me)
        End Get
    End Property

    ''' <summary>
    ''' Zero row of length m using the default fraction format that the one-argument base
    ''' constructor leaves in _FractionFormat; the operators below use it as a blank result whose
    ''' entries they then overwrite.
    ''' </summary>
    Public Sub New(ByVal m As UInteger)
        MyBase.New(Enums.MatrixElementTypes.Row)
        For i = 0 To m - 1
            _Values.Add(New Talmedor.Math.Fractions.LFraction(0, _FractionFormat))
        Next
    End Sub
    ''' <summary>
    ''' Zero row with explicit formats; the entries take the fractionFormat argument directly, and
    ''' the base constructor receives the same value.
    ''' </summary>
    Public Sub New(ByVal m As UInteger, ByVal fractionFormat As Talmedor.Math.Fractions.Enums.FractionFormats, ByVal rowFormat As Enums.MatrixFormats)
        MyBase.New(Enums.MatrixElementTypes.Row, rowFormat, fractionFormat)
        For i = 0 To m - 1
            _Values.Add(New Talmedor.Math.Fractions.LFraction(0, fractionFormat))
        Next
    End Sub
    ''' <summary>
    ''' Unit row: the entry at zero-based index one is 1 and all others are 0, so m = 3 with one = 1
    ''' gives 0, 1, 0. An index at or past m throws before any entry is added.
    ''' </summary>
    Public Sub New(ByVal m As UInteger, ByVal one As UInteger)
        MyBase.New(Enums.MatrixElementTypes.Row)
        If one > m - 1 Then
            Throw New ArgumentException("'" & NameOf(one) & "' is outside the bounds of the Row; max length is '" & m & "'")
        Else
            For i = 0 To m - 1
                If i = one Then
                    _Values.Add(New Talmedor.Math.Fractions.LFraction(1, _FractionFormat))
                Else
                    _Values.Add(New Talmedor.Math.Fractions.LFraction(0, _FractionFormat))
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Unit-row constructor with explicit formats, following the same bounds rule and layout as the
    ''' overload above.
    ''' </summary>
    Public Sub New(ByVal m As UInteger, ByVal one As UInteger, ByVal fractionFormat As Talmedor.Math.Fractions.Enums.FractionFormats, ByVal rowFormat As Enums.MatrixFormats)
        MyBase.New(Enums.MatrixElementTypes.Row, rowFormat, fractionFormat)
        If one > m - 1 Then
            Throw New ArgumentException("'" & NameOf(one) & "' is outside the bounds of the Row; max length is '" & m & "'")
        Else
            For i = 0 To m - 1
                If i = one Then
                    _Values.Add(New Talmedor.Math.Fractions.LFraction(1, fractionFormat))
                Else
                    _Values.Add(New Talmedor.Math.Fractions.LFraction(0, fractionFormat))
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Lays out nrOfZeroes zeros followed by nrOfOnes ones, with m serving only as an upper bound
    ''' on their sum. The row's length is therefore nrOfZeroes + nrOfOnes: m = 5 with 2 zeros and 1
    ''' one gives 0, 0, 1, which has three entries.
    ''' </summary>
    Public Sub New(ByVal m As UInteger, ByVal nrOfZeroes As UInteger, ByVal nrOfOnes As UInteger)
        MyBase.New(Enums.MatrixElementTypes.Row)
        If nrOfOnes + nrOfZeroes > m Then
            Throw New ArgumentException("'" & NameOf(nrOfZeroes) & " + " & NameOf(nrOfOnes) & "' is outside the bounds of the Row; max length is '" & m & "'")
        End If
        For i = 0 To nrOfZeroes - 1
            _Values.Add(New Talmedor.Math.Fractions.LFraction(0, _FractionFormat))
        Next
        For i = 0 To nrOfOnes - 1
            _Values.Add(New Talmedor.Math.Fractions.LFraction(1, _FractionFormat))
        Next
    End Sub
    ''' <summary>
    ''' Parses a comma-separated row and refuses ';', which marks column text. After CleanUpStrRep,
    ''' each comma-separated piece must parse under the default fraction format. An empty piece,
    ''' such as the middle of "1,,2", or an unparsable piece throws, so no partly filled row escapes
    ''' the constructor.
    ''' </summary>
    Public Sub New(ByVal strRep As String)
        MyBase.New(Enums.MatrixElementTypes.Row)
        If String.IsNullOrWhiteSpace(strRep) Then
            Throw New ArgumentException("String representation Is invalid: null or empty or only whitespaces.", NameOf(strRep))
        ElseIf strRep.Contains(";") Then
            Throw New ArgumentException("String representation Is invalid: it contains ';' which would suggest a column element.", NameOf(strRep))
        End If
        strRep = CleanUpStrRep(strRep)
        ' cur receives each parsed value through TryParse's ByRef argument and is appended right
        ' away, before the next piece overwrites it.
        Dim temp() As String = strRep.Split(New Char() {","c}), cur As Talmedor.Math.Fractions.LFraction = Nothing
        For Each element As String In temp
            If String.IsNullOrWhiteSpace(element) Then
                Throw New Exception("Encountered an invalid Row representation: null or nothing or whitespaces.")
            ElseIf Talmedor.Math.Fractions.LFraction.TryParse(element, cur, _FractionFormat) Then
                _Values.Add(cur)
            Else
                Throw New Exception("Cannot parse '" & element & "' to type LFraction.")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Text-parsing overload with explicit formats; each piece is parsed with the given
    ''' fractionFormat instead of the base default.
    ''' </summary>
    Public Sub New(ByVal strRep As String, ByVal fractionFormat As Talmedor.Math.Fractions.Enums.FractionFormats, ByVal rowFormat As Enums.MatrixFormats)
        MyBase.New(Enums.MatrixElementTypes.Row, rowFormat, fractionFormat)
        If String.IsNullOrWhiteSpace(strRep) Then
            Throw New ArgumentException("String representation Is invalid: null or empty or only whitespaces.", NameOf(strRep))
        ElseIf strRep.Contains(";") Then
            Throw New ArgumentException("String representation Is invalid: it contains ';' which would suggest a column element.", NameOf(strRep))
        End If
        strRep = CleanUpStrRep(strRep)
        Dim temp() As String = strRep.Split(New Char() {","c}), cur As Talmedor.Math.Fractions.LFraction = Nothing
        For Each element As String In temp
            If String.IsNullOrWhiteSpace(element) Then
                Throw New Exception("Encountered an invalid Row representation: null or nothing or whitespaces.")
            ElseIf Talmedor.Math.Fractions.LFraction.TryParse(element, cur, fractionFormat) Then
                _Values.Add(cur)
            Else
                Throw New Exception("Cannot parse '" & element & "' to type LFraction.")
            End If
        Next
    End Sub
    Public Sub New(ByVal a As Column)
        ' Keeps the column's matrix element format, but the fraction format is always
        ' SubScriptIntegerFraction, whatever format the column had.
        MyBase.New(Enums.MatrixElementTypes.Row, a.MatrixElementFormat, Talmedor.Math.Fractions.Enums.FractionFormats.SubScriptIntegerFraction)
        ' Takes the column's entries in their existing order.
        _Values.AddRange(a.Values)
    End Sub
    ''' <summary>
    ''' Converts each Long to an LFraction in the requested format. Nothing throws
    ''' ArgumentNullException, while an empty array gives a row of length 0.
    ''' </summary>
    Public Sub New(ByVal val() As Long, Optional ByVal fractionFormat As Talmedor.Math.Fractions.Enums.FractionFormats = Talmedor.Math.Fractions.Enums.FractionFormats.SubScriptIntegerFraction, Optional ByVal rowFormat As Enums.MatrixFormats = Enums.MatrixFormats.Equation)
        MyBase.New(Enums.MatrixElementTypes.Row, rowFormat, fractionFormat)
        If val Is Nothing Then
            Throw New ArgumentNullException(NameOf(val))
        Else
            For Each el In val
                _Values.Add(New Talmedor.Math.Fractions.LFraction(el, fractionFormat))
            Next
        End If
    End Sub
    Public Sub New(ByVal val() As Talmedor.Math.Fractions.LFraction, Optional ByVal fractionFormat As Talmedor.Math.Fractions.Enums.FractionFormats = Talmedor.Math.Fractions.Enums.FractionFormats.SubScriptIntegerFraction, Optional ByVal rowFormat As Enums.MatrixFormats = Enums.MatrixFormats.Equation)
        ' The base constructor first gets a fixed fraction format; the requested one is applied
        ' once the entries are in place.
        MyBase.New(Enums.MatrixElementTypes.Row, rowFormat, Talmedor.Math.Fractions.Enums.FractionFormats.SubscriptIntegerFraction)
        If val Is Nothing Then
            Throw New ArgumentNullException(NameOf(val))
        Else
            _Values.AddRange(val)
            ' FractionFormat is assigned only after AddRange, so its setter runs against the
            ' filled list rather than an empty one.
            Me.FractionFormat = fractionFormat
        End If
    End Sub
    ''' <summary>
    ''' Same as the Long-array overload but accepts any sequence, which is enumerated once.
    ''' </summary>
    Public Sub New(ByVal val As IEnumerable(Of Long), Optional ByVal fractionFormat As Talmedor.Math.Fractions.Enums.FractionFormats = Talmedor.Math.Fractions.Enums.FractionFormats.SubScriptIntegerFraction, Optional ByVal rowFormat As Enums.MatrixFormats = Enums.MatrixFormats.Equation)
        MyBase.New(Enums.MatrixElementTypes.Row, rowFormat, fractionFormat)
        If val Is Nothing Then
            Throw New ArgumentNullException(NameOf(val))
        Else
            For Each el In val
                _Values.Add(New Talmedor.Math.Fractions.LFraction(el, fractionFormat))
            Next
        End If
    End Sub
    Public Sub New(ByVal val As IEnumerable(Of Talmedor.Math.Fractions.LFraction), Optional ByVal fractionFormat As Talmedor.Math.Fractions.Enums.FractionFormats = Talmedor.Math.Fractions.Enums.FractionFormats.SubScriptIntegerFraction, Optional ByVal rowFormat As Enums.MatrixFormats = Enums.MatrixFormats.Equation)
        ' LFraction-sequence overload; like the array version, it adds the entries as given and
        ' sets the requested format afterwards.
        MyBase.New(Enums.MatrixElementTypes.Row, rowFormat, Talmedor.Math.Fractions.Enums.FractionFormats.SubscriptIntegerFraction)
        If val Is Nothing Then
            Throw New ArgumentNullException(NameOf(val))
        Else
            _Values.AddRange(val)
            ' Assigned after AddRange so that the setter sees the added entries.
            Me.FractionFormat = fractionFormat
        End If
    End Sub

    '~~~Multiplication~~~

    Public Shared Operator *(a As Row, b As Column) As Talmedor.Math.Fractions.LFraction
        ' Dot product, which needs a.M = b.N. Entries are paired by position, with t walking
        ' b.Values in step with the For Each over a.Values. For the row 1, 2 and the column 3, 4
        ' the sum is 1·3 + 2·4 = 11.
        Dim result As Talmedor.Math.Fractions.LFraction = Nothing
        If a.M = b.N Then
            result = New Talmedor.Math.Fractions.LFraction(0)
        Else
            Throw New ArgumentException("Row and Column length mismatch.")
        End If

        Dim t As UInteger = 0
        For Each element As Talmedor.Math.Fractions.LFraction In a.Values
            result += element * b.Values(t)
            t += 1
        Next
        ' The scalar result takes the row's fraction format, not the column's.
        result.Format = a.FractionFormat
        Return result
    End Operator
    Public Shared Operator *(a As Integer, b As Row) As Row
        ' Integer scaling: a zero row of b's length serves as the scratch result, and each entry
        ' is replaced by a times b's entry. b's formats are copied last because New Row(m) starts
        ' with defaults. For example, 2 times 1/2, 3 gives 1, 6.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a * b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator
    Public Shared Operator *(b As Row, a As Integer) As Row
        ' Mirror of Integer * Row; the scalar still multiplies from the left of each LFraction, so
        ' both operand orders build the same row.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a * b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator
    Public Shared Operator *(a As UInteger, b As Row) As Row
        ' UInteger scaling, following the same pattern as the Integer overloads.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a * b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator
    Public Shared Operator *(b As Row, a As UInteger) As Row
        ' Mirror of UInteger * Row, with the scalar again on the left of each entry.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a * b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator
    Public Shared Operator *(a As Long, b As Row) As Row
        ' Long scaling, following the same pattern as the Integer overloads.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a * b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator
    Public Shared Operator *(b As Row, a As Long) As Row
        ' Mirror of Long * Row.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a * b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator
    Public Shared Operator *(a As Double, b As Row) As Row
        ' Double scaling goes through LFraction's multiplication with a Double for each entry.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a * b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator
    Public Shared Operator *(b As Row, a As Double) As Row
        ' Mirror of Double * Row.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a * b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator
    Public Shared Operator *(a As Fractions.LFraction, b As Row) As Row
        ' Multiplies every entry by the fraction a and copies b's formats onto the result.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a * b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator
    Public Shared Operator *(b As Row, a As Fractions.LFraction) As Row
        ' Mirror of LFraction * Row, also computed as a times each entry.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a * b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator


    '~~~Division~~~

    Public Shared Operator /(b As Row, a As Long) As Row
        ' Divides every entry by a, written as entry / a, so 3, 6 divided by 3 gives 1, 2;
        ' division by zero is left to LFraction.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = b.Values(i) / a
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator
    Public Shared Operator /(b As Row, a As Integer) As Row
        ' Integer divisor, handled the same way as the Long overload.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = b.Values(i) / a
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator
    Public Shared Operator /(b As Row, a As UInteger) As Row
        ' UInteger divisor, handled the same way as the Long overload.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = b.Values(i) / a
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator
    Public Shared Operator /(b As Row, a As Fractions.LFraction) As Row
        ' Fraction divisor: each entry is divided by a, so 1/2, 1 divided by 1/2 gives 1, 2.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = b.Values(i) / a
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator

    '~~~Addition~~~

    Public Shared Operator +(a As Row, b As Row) As Row
        ' Entrywise sum, where differing lengths throw. The result copies the right operand's
        ' formats, so a + b and b + a can display differently. For example, 1, 2 plus 3, 4 gives
        ' 4, 6.
        Dim result As Row = Nothing
        If a.M <> b.M Then
            Throw New ArgumentException("Row length mismatch.")
        Else
            result = New Row(b.M)
            For i As Integer = 0 To b.M - 1
                result.Values(i) = a.Values(i) + b.Values(i)
            Next
            result.FractionFormat = b.FractionFormat
            result.MatrixElementFormat = b.MatrixElementFormat
        End If
        Return result
    End Operator

    Public Shared Operator +(a As Integer, b As Row) As Row
        ' Adds the scalar to every entry, not to one position only: 1 + (0, 2) gives 1, 3.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a + b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator

    Public Shared Operator +(b As Row, a As Integer) As Row
        ' Mirror of Integer + Row with the scalar on the right.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = b.Values(i) + a
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator

    Public Shared Operator +(a As UInteger, b As Row) As Row
        ' UInteger version of scalar-plus-row, broadcast to every entry.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a + b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator

    Public Shared Operator +(b As Row, a As UInteger) As Row
        ' Mirror of UInteger + Row.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = b.Values(i) + a
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator

    Public Shared Operator +(a As Fractions.LFraction, b As Row) As Row
        ' Adds the fraction a to every entry of b.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a + b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator

    Public Shared Operator +(b As Row, a As Fractions.LFraction) As Row
        ' Mirror of LFraction + Row.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = b.Values(i) + a
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator

    '~~~Subtraction~~~

    Public Shared Operator -(a As Row) As Row
        ' Negation reuses Integer * Row with -1, so the result carries a's formats.
        Return -1 * a
    End Operator

    Public Shared Operator -(a As Row, b As Row) As Row
        ' Entrywise a minus b, with the same length check and format rule as addition; 5, 3 minus
        ' 1, 1 gives 4, 2.
        Dim result As Row = Nothing
        If a.M <> b.M Then
            Throw New ArgumentException("Row length mismatch.")
        Else
            result = New Row(b.M)
            For i As Integer = 0 To b.M - 1
                result.Values(i) = a.Values(i) - b.Values(i)
            Next
            result.FractionFormat = b.FractionFormat
            result.MatrixElementFormat = b.MatrixElementFormat
        End If
        Return result
    End Operator

    Public Shared Operator -(a As Integer, b As Row) As Row
        ' Subtracts each entry from the scalar: 5 − (1, 2) gives 4, 3, unlike (1, 2) − 5 in the
        ' next overload, which gives −4, −3.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a - b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator

    Public Shared Operator -(b As Row, a As Integer) As Row
        ' Subtracts the scalar from each entry.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = b.Values(i) - a
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator

    Public Shared Operator -(a As UInteger, b As Row) As Row
        ' UInteger minus each entry, in the same order as the Integer overload.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a - b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator

    Public Shared Operator -(b As Row, a As UInteger) As Row
        ' Each entry minus the UInteger.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = b.Values(i) - a
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator

    Public Shared Operator -(a As Fractions.LFraction, b As Row) As Row
        ' The fraction a minus each entry.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = a - b.Values(i)
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator

    Public Shared Operator -(b As Row, a As Fractions.LFraction) As Row
        ' Each entry minus the fraction a.
        Dim result As New Row(b.M)
        For i As Integer = 0 To b.M - 1
            result.Values(i) = b.Values(i) - a
        Next
        result.FractionFormat = b.FractionFormat
        result.MatrixElementFormat = b.MatrixElementFormat
        Return result
    End Operator

    '~~~Equality~~~

    Public Shared Operator =(a As Row, rowType As Enums.SpecialElements) As Boolean
        ' Checks a row against a named special shape. RowZero compares with a fresh zero row of
        ' the same length through Row = Row, and RowNaturalBasis defers to IsNaturalBasis, whose
        ' position output is discarded. Any other SpecialElements value throws.
        Dim result As Boolean = Nothing
        Select Case rowType
            Case Enums.SpecialElements.RowZero
                result = (a = New Row(a.M))
            Case Enums.SpecialElements.RowNaturalBasis
                Dim pos As Integer = -1
                If a.IsNaturalBasis(pos) Then
                    result = True
                Else
                    result = False
                End If
            Case Else
                Throw New ArgumentException("Special element row type not implemented.", NameOf(rowType))
        End Select
        Return result
    End Operator

    Public Shared Operator <>(a As Row, rowType As Enums.SpecialElements) As Boolean
        ' Handles only RowZero; RowNaturalBasis and every other value throw ArgumentException.
        Dim result As Boolean = Nothing
        Select Case rowType
            Case Enums.SpecialElements.RowZero
                result = (a <> New Row(a.M))
            Case Else
                Throw New ArgumentException("Special element row type not implemented.", NameOf(rowType))
        End Select
        Return result
    End Operator

    Public Shared Operator =(a As Row, b As Row) As Boolean
        ' Entrywise equality that returns False at the first differing position. Rows of different
        ' lengths throw instead of comparing unequal, so callers must check M first when lengths
        ' may differ.
        Dim result As Boolean = Nothing
        If a.M <> b.M Then
            Throw New ArgumentException("Row length mismatch.")

        Else
            For i As Integer = 0 To a.M - 1
                If a.Values(i) <> b.Values(i) Then
                    Return False
                End If
            Next
            Return True
        End If
    End Operator

    Public Shared Operator <>(a As Row, b As Row) As Boolean
        ' Defined as the negation of =, so it also throws on a length mismatch.
        Return Not a = b
    End Operator

    Public Shared Operator >(a As Row, b As Row) As Boolean
        ' Strict componentwise order: True only when every entry of a is greater than b's entry at
        ' the same position. The order is partial, so for 1, 3 and 2, 2 none of >, <, >= or <=
        ' holds.
        Dim result As Boolean = Nothing
        If a.M <> b.M Then
            Throw New ArgumentException("Row length mismatch.")

        Else
            For i As Integer = 0 To a.M - 1
                If a.Values(i) <= b.Values(i) Then
                    Return False
                End If
            Next
            Return True
        End If
    End Operator

    Public Shared Operator <(a As Row, b As Row) As Boolean
        ' Every entry of a must be strictly smaller, and the first entry that is not ends the
        ' check with False.
        Dim result As Boolean = Nothing
        If a.M <> b.M Then
            Throw New ArgumentException("Row length mismatch.")

        Else
            For i As Integer = 0 To a.M - 1
                If a.Values(i) >= b.Values(i) Then
                    Return False
                End If
            Next
            Return True
        End If
    End Operator

    Public Shared Operator >=(a As Row, b As Row) As Boolean
        ' Every entry of a must be at least b's, so equal rows satisfy both >= and <=.
        Dim result As Boolean = Nothing
        If a.M <> b.M Then
            Throw New ArgumentException("Row length mismatch.")

        Else
            For i As Integer = 0 To a.M - 1
                If a.Values(i) < b.Values(i) Then
                    Return False
                End If
            Next
            Return True
        End If
    End Operator

    Public Shared Operator <=(a As Row, b As Row) As Boolean
        ' The reverse of >=: False at the first entry where a exceeds b.
        Dim result As Boolean = Nothing
        If a.M <> b.M Then
            Throw New ArgumentException("Row length mismatch.")

        Else
            For i As Integer = 0 To a.M - 1
                If a.Values(i) > b.Values(i) Then
                    Return False
                End If
            Next
            Return True
        End If
    End Operator

End Class
End Namespace
