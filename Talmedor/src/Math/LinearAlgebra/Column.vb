' Represents a column vector of LFraction entries, kept in the Values list inherited from
' MatrixElement, and gives it constructors plus arithmetic and comparison operators. The
' constructors fill that list in several ways: with zeroes, with a single one, with zeroes
' followed by ones, from parsed text, from a Row's entries, or from supplied Long or LFraction
' values. Each constructor passes the element type and any formats to the base class. Every
' operator that returns a Column first builds a zero column of matching length, overwrites its
' entries by index, then copies the fraction and matrix formats from the Column operand. Column
' times Row yields a Matrix, Column times Column yields a single LFraction, and comparisons work
' entry by entry.
Imports Talmedor.Math.Fractions.Enums
Imports Talmedor.Math.Fractions
Imports Talmedor.Math.LinearAlgebra.Enums

Namespace Math.LinearAlgebra

    ''' <summary>
    ''' Marked serializable, so an instance can be written by .NET serializers that honour this
    ''' attribute, together with the entries held in Values.
    ''' </summary>
    <Serializable()>
    Public Class Column
        Inherits MatrixElement

#Region "Properties"

        ''' <summary>
        ''' Length of the column, read from the count of the Values list; every dimension check in
        ''' the operators compares this value, so it always reflects the current number of entries.
        ''' </summary>
        Public ReadOnly Property N As UInt32
            Get
                Return Values.Count
            End Get
        End Property

        ''' <summary>
        ''' Transpose: builds a new Row from this column through the Row(Column) constructor, so
        ''' each read returns a fresh Row object.
        ''' </summary>
        Public ReadOnly Property T As Row
            Get
                Return New Row(Me)
            End Get
        End Property

#End Region

#Region "Constructors"

#Region "NULL ROW/COLUMN"

        ''' <summary>
        ''' Zero column of length n using the base class's default fraction format. The loop bound
        ''' is computed as CLng(n) - 1, so n = 0 gives -1 and the loop runs no times, instead of
        ''' subtracting from an unsigned value.
        ''' </summary>
        Sub New(ByVal n As UInt32)
            MyBase.New(MatrixElementTypes.Column)

            'Empty column
            For i As Long = 0 To CLng(n) - 1
                _Values.Add(
                    New LFraction(0, _FractionFormat)
                )
            Next
        End Sub

        ''' <summary>
        ''' Same zero column, but the given formats go to the base constructor and each zero is
        ''' created with fractionFormat directly, e.g. n = 3 gives (0; 0; 0) in that format.
        ''' </summary>
        Sub New(ByVal n As UInt32,
                ByVal fractionFormat As FractionFormats,
                ByVal columnFormat As MatrixFormats)
            MyBase.New(MatrixElementTypes.Column,
                       columnFormat,
                       fractionFormat)

            'Empty column
            For i As Long = 0 To CLng(n) - 1
                _Values.Add(
                    New LFraction(0, fractionFormat)
                )
            Next
        End Sub

#End Region

#Region "0...01...0 ROW/COLUMN"

        ''' <summary>
        ''' Unit column: length n with a 1 at the zero-based index one and 0 everywhere else, e.g. n
        ''' = 4, one = 2 gives (0; 0; 1; 0).
        ''' </summary>
        Sub New(ByVal n As UInt32,
                ByVal one As UInt32)
            MyBase.New(MatrixElementTypes.Column)

            ' Valid indices run from 0 to n - 1, so one = n is the smallest value that throws.
            If one > n - 1 Then
                Throw New ArgumentException(
                    String.Format("'{0}' is outside the bounds of the Column; max length is '{1}'",
                                  NameOf(one),
                                  n)
                )
            Else
                'Empty column
                For i As Long = 0 To n - 1
                    ' i is a Long and one is a UInt32; the comparison widens both, so exactly one
                    ' position receives the 1.
                    If i = one Then
                        _Values.Add(
                            New LFraction(1, _FractionFormat)
                        )
                    Else
                        _Values.Add(
                            New LFraction(0, _FractionFormat)
                        )
                    End If
                Next

            End If
        End Sub

        ''' <summary>
        ''' Builds a column of nrOfZeroes zeroes followed by nrOfOnes ones, in that order, with the
        ''' base class's default fraction format.
        ''' </summary>
        Sub New(ByVal n As UInt32,
                         ByVal nrOfZeroes As UInt32,
                         ByVal nrOfOnes As UInt32)
            MyBase.New(MatrixElementTypes.Column)

            ' The two counts together may not exceed n, e.g. n = 5, nrOfZeroes = 2, nrOfOnes = 3
            ' passes and yields (0; 0; 1; 1; 1), while nrOfOnes = 4 throws; the entries added
            ' number nrOfZeroes + nrOfOnes.
            If nrOfOnes + nrOfZeroes > n Then
                Throw New ArgumentException(
                    String.Format("'{0} + {1}' is outside the bounds of the Column; max length is '{2}'",
                                  NameOf(nrOfZeroes),
                                  NameOf(nrOfOnes),
                                  n)
                )
            Else
                'Empty column
                For i As Long = 0 To nrOfZeroes - 1
                    _Values.Add(
                        New LFraction(0, _FractionFormat)
                    )
                Next

                ' Ones are appended only after all zeroes, so the block of ones sits at the end of
                ' the list.
                For i As Long = 0 To nrOfOnes - 1
                    _Values.Add(
                        New LFraction(1, _FractionFormat)
                    )
                Next

            End If
        End Sub

        ''' <summary>
        ''' Formatted variant of the zeroes-then-ones constructor; the formats go to the base and
        ''' every entry is created with fractionFormat.
        ''' </summary>
        Sub New(ByVal n As UInt32,
                         ByVal nrOfZeroes As UInt32,
                         ByVal nrOfOnes As UInt32,
                         ByVal fractionFormat As FractionFormats,
                         ByVal columnFormat As MatrixFormats)
            MyBase.New(MatrixElementTypes.Column,
                       columnFormat,
                       fractionFormat)

            ' Same bound as the unformatted overload: nrOfZeroes + nrOfOnes must be at most n.
            If nrOfOnes + nrOfZeroes > n Then
                Throw New ArgumentException(
                    String.Format("'{0} + {1}' is outside the bounds of the Column; max length is '{2}'",
                                  NameOf(nrOfZeroes),
                                  NameOf(nrOfOnes),
                                  n)
                )
            Else
                'Empty column
                For i As Long = 0 To nrOfZeroes - 1
                    _Values.Add(
                        New LFraction(0, fractionFormat)
                    )
                Next

                For i As Long = 0 To nrOfOnes - 1
                    _Values.Add(
                        New LFraction(1, fractionFormat)
                    )
                Next

            End If
        End Sub

#End Region

#Region "ROW/COLUMN MADE FROM STRING"

        ''' <summary>
        ''' Parses a semicolon-separated list of fractions into the column, reading each piece with
        ''' the base class's default fraction format.
        ''' </summary>
        Sub New(ByVal strRep As String)
            MyBase.New(MatrixElementTypes.Column)

            'Validation
            '-PARAM-
            If String.IsNullOrWhiteSpace(strRep) Then
                ' Null, empty and whitespace-only input is rejected before cleanup, so
                ' CleanUpStrRep is never handed such a string.
                Throw New ArgumentException(
                        "String representation Is invalid: null or empty or only whitespaces.",
                        NameOf(strRep)
                )
            ElseIf strRep.Contains(",") Then
                ' Entries of a column are separated by ';' (see the Split below), so any ',' is
                ' refused before cleanup and parsing begin.
                Throw New ArgumentException(
                        "String representation Is invalid: it contains ',' which would suggest a row element.",
                        NameOf(strRep)
                )
            End If

            '--Processing--
            'Clean up
            strRep = CleanUpStrRep(strRep)

            'split
            Dim eElements() As String = strRep.Split(";"c)

            'Temp LFraction
            Dim vTemp As LFraction = Nothing

            'check and attempt to add each to our value list
            For Each strElem As String In eElements
                'Null check
                If String.IsNullOrWhiteSpace(strElem) Then
                    ' Each piece from the split must hold text; e.g. a cleaned string '1;;2'
                    ' splits into '1', '' and '2' and throws on the empty middle piece, so no
                    ' partially filled column is returned.
                    Throw New Exception("Encountered an invalid Column representation: null or nothing or whitespaces.")
                End If

                'Check if it can be parsed...
                If LFraction.TryParse(strElem,
                                          vTemp,
                                          _FractionFormat
                                      ) Then
                    'We have a valid LFraction representation that should be member of this column
                    _Values.Add(vTemp)

                Else
                    ' A piece that LFraction.TryParse cannot read aborts construction with a
                    ' general Exception naming that piece, not an ArgumentException, so callers
                    ' catching only ArgumentException miss it.
                    Throw New Exception(
                        String.Format("Cannot parse '{0}' to type LFraction.",
                                      strElem)
                    )
                End If

            Next

        End Sub

        ''' <summary>
        ''' Formatted variant of the string constructor; pieces are parsed with the given
        ''' fractionFormat instead of the base default, and the validation and splitting are
        ''' otherwise identical.
        ''' </summary>
        Sub New(ByVal strRep As String,
                ByVal fractionFormat As FractionFormats,
                ByVal columnFormat As MatrixFormats)
            MyBase.New(MatrixElementTypes.Column,
                       columnFormat,
                       fractionFormat)

            'Validation
            '-PARAM-
            If String.IsNullOrWhiteSpace(strRep) Then
                ' Checked on the raw argument, before the cleanup call, exactly as in the
                ' unformatted overload.
                Throw New ArgumentException(
                        "String representation Is invalid: null or empty or only whitespaces.",
                        NameOf(strRep)
                )
            ElseIf strRep.Contains(",") Then
                Throw New ArgumentException(
                        "String representation Is invalid: it contains ',' which would suggest a row element.",
                        NameOf(strRep)
                )
            End If

            '--Processing--
            'Clean up
            strRep = CleanUpStrRep(strRep)

            'split
            Dim eElements() As String = strRep.Split(";"c)

            'Temp LFraction
            Dim vTemp As LFraction = Nothing

            'check and attempt to add each to our value list
            For Each strElem As String In eElements
                'Null check
                If String.IsNullOrWhiteSpace(strElem) Then
                    ' A trailing ';' in the cleaned string, e.g. '1;2;', also yields an empty last
                    ' piece and throws here.
                    Throw New Exception("Encountered an invalid Column representation: null or nothing or whitespaces.")
                End If

                'Check if it can be parsed...
                If LFraction.TryParse(strElem,
                                          vTemp,
                                          fractionFormat
                                      ) Then
                    'We have a valid LFraction representation that should be member of this column
                    _Values.Add(vTemp)

                Else
                    ' Parsing uses the fractionFormat argument, so each entry is produced by
                    ' TryParse with that format rather than the base default.
                    Throw New Exception(
                        String.Format("Cannot parse '{0}' to type LFraction.",
                                      strElem)
                    )
                End If

            Next

        End Sub

#End Region

#Region "Convertive"

        ''' <summary>
        ''' Converts a Row into a Column by copying its entries in order and keeping the row's
        ''' matrix element format; a Row of M entries becomes a Column with N = M.
        ''' </summary>
        Sub New(ByVal a As Row)
            MyBase.New(MatrixElementTypes.Column,
                       a.MatrixElementFormat)

            ' AddRange adds the row's entries to this column's own list rather than sharing the
            ' list, so later adding or removing entries in the row does not change this column's
            ' length.
            _Values.AddRange(a.Values)
        End Sub

#End Region

#End Region

#Region "VALUE LIST CONSTRUCTOR"

        ''' <summary>
        ''' Builds a column from Long values, turning each into an LFraction with fractionFormat,
        ''' e.g. {1, -2} gives (1; -2); both formats fall back to their defaults when omitted.
        ''' </summary>
        Sub New(ByVal val() As Long,
                Optional ByVal fractionFormat As FractionFormats = FractionFormats.SubScriptIntegerFraction,
                Optional ByVal columnFormat As MatrixFormats = MatrixFormats.Equation)
            MyBase.New(MatrixElementTypes.Column,
                       columnFormat,
                       fractionFormat)

            ' A Nothing array throws ArgumentNullException, while an empty array is accepted and
            ' gives a column with N = 0.
            If val Is Nothing Then
                Throw New ArgumentNullException(NameOf(val))
            Else
                'Place all Long values into the value list as Values
                'with our own FractionFormat
                For Each vval As Long In val
                    _Values.Add(
                        New LFraction(vval,
                                      fractionFormat)
                    )
                Next
            End If

        End Sub

        ''' <summary>
        ''' Takes LFraction entries as given and applies fractionFormat afterwards through the
        ''' FractionFormat property, after the list already holds them.
        ''' </summary>
        Sub New(ByVal val() As LFraction,
                Optional ByVal fractionFormat As FractionFormats = FractionFormats.SubScriptIntegerFraction,
                Optional ByVal columnFormat As MatrixFormats = MatrixFormats.Equation)
            MyBase.New(MatrixElementTypes.Column,
                       columnFormat,
                       FractionFormats.SubScriptIntegerFraction) 'This will be overwritten!

            ' Only Nothing is refused; an empty array gives N = 0.
            If val Is Nothing Then
                Throw New ArgumentNullException(NameOf(val))
            Else
                'Place all LFractions values into the value list as Values
                _Values.AddRange(val)

                'Format
                FractionFormat = fractionFormat

            End If

        End Sub

        ''' <summary>
        ''' Same as the Long array overload, but accepts any IEnumerable(Of Long); the sequence is
        ''' enumerated once while the entries are added.
        ''' </summary>
        Sub New(ByVal val As IEnumerable(Of Long),
                         Optional ByVal fractionFormat As FractionFormats = FractionFormats.SubScriptIntegerFraction,
                         Optional ByVal columnFormat As MatrixFormats = MatrixFormats.Equation)
            MyBase.New(MatrixElementTypes.Column,
                       columnFormat,
                       fractionFormat)

            If val Is Nothing Then
                Throw New ArgumentNullException(NameOf(val))
            Else
                'Place all Long values into the value list as Values
                'with our own FractionFormat
                For Each vval As Long In val
                    _Values.Add(
                        New LFraction(vval,
                                      fractionFormat)
                    )
                Next
            End If

        End Sub

        ''' <summary>
        ''' Same as the LFraction array overload, but accepts any sequence of LFraction; the
        ''' FractionFormat property is assigned only after AddRange has filled the list.
        ''' </summary>
        Sub New(ByVal val As IEnumerable(Of LFraction),
                         Optional ByVal fractionFormat As FractionFormats = FractionFormats.SubScriptIntegerFraction,
                         Optional ByVal columnFormat As MatrixFormats = MatrixFormats.Equation)
            MyBase.New(MatrixElementTypes.Column,
                       columnFormat,
                       FractionFormats.SubScriptIntegerFraction) 'This will be overwritten!

            If val Is Nothing Then
                Throw New ArgumentNullException(NameOf(val))
            Else
                'Place all LFractions values into the value list as Values
                _Values.AddRange(val)

                'Format
                FractionFormat = fractionFormat

            End If

        End Sub

#End Region

#Region "OPERATORS"

#Region "ARITHMETIC"
        '--OPERATOR OVERLOADS--

#Region "MULTIPLICATION"
        ''' <summary>
        ''' Outer product: row i of the resulting matrix holds a(i) * b(j) for each j, e.g. (1; 2) *
        ''' (3, 4) gives rows (3, 4) and (6, 8). The check below also requires the column's length
        ''' to equal the row's, and throws a general Exception otherwise.
        ''' </summary>
        Public Shared Operator *(ByVal a As Column,
                                 ByVal b As Row) As Matrix
            'Validation
            '-DIMENSIONS-
            If a.N <> b.M Then
                Throw New Exception(String.Format("Column and Row dimensions do not match: '{0}' != '{1}'.", a.N, b.M))
            End If

            '--Processing--
            Dim mRet As New Matrix(a.FractionFormat, a.MatrixElementFormat)

            'Create our rows
            Dim lrRows As New List(Of Row)

            'Cache loop condition
            With a 'Column
                ' The upper bound is computed in Long from the UInt32 length, so an empty column
                ' gives -1 and the loop is skipped instead of wrapping around.
                Dim lCache As Long = CLng(a.N) - 1

                'Loop
                For i As Long = 0 To lCache
                    ' A fresh row of length b.M is created per iteration; its entries are
                    ' overwritten by index below, so it must already hold b.M entries for
                    ' Values(j) to be valid.
                    Dim rTmp As New Row(b.M)

                    'Equalize FractionFormats so comparison will be valid
                    rTmp.FractionFormat = a.FractionFormat
                    ' Each row takes the column's formats, so every row added matches the formats
                    ' the matrix was created with from a.
                    rTmp.MatrixElementFormat = a.MatrixElementFormat

                    'Cache loop condition
                    With b '-Row-
                        Dim lCache2 As Long = CLng(b.M) - 1

                        'Loop again
                        For j As Long = 0 To lCache2
                            ' Inside the With block, .Values refers to b's entries, while
                            ' a.Values(i) stays the fixed factor for the whole row.
                            rTmp.Values(j) = a.Values(i) * .Values(j)

                        Next 'Over ARow
                    End With

                    'Add to row list
                    lrRows.Add(rTmp)

                Next 'Over this Column

            End With

            'Once done, add to matrix
            mRet.AddRows(lrRows)

            'Return the matrix
            Return mRet

        End Operator

        ''' <summary>
        ''' Dot product of two equal-length columns, returned as one LFraction, e.g. (1; 2; 3) * (4;
        ''' 5; 6) = 4 + 10 + 18 = 32; different lengths throw an ArgumentException.
        ''' </summary>
        Public Shared Operator *(ByVal a As Column,
                                 ByVal b As Column) As LFraction
            'Validation
            '-Dimensions-
            If a.N <> b.N Then
                Throw New ArgumentException(
                    String.Format("Column sizes do not match: '{0}' x '{1}'.",
                                  a.N,
                                  b.N)
                )
            End If

            '--Processing--
            Dim vRet As LFraction = Nothing

            'Number of elements handled
            Dim i As UInt32 = 0

            'Loop over and add each product to our return value
            For Each lfRow As LFraction In a.Values
                ' vRet starts as Nothing and each product is added to it; i is a separate counter
                ' that indexes b in step with the For Each over a.
                vRet += lfRow * b.Values(i)
                i += 1
            Next

            'Once complete, check format and change
            vRet.Format = b.FractionFormat

            'Return the answer
            Return vRet

        End Operator

        ''' <summary>
        ''' Scales every entry by an Integer, e.g. 3 * (1; -2) = (3; -6); the result starts as a
        ''' zero column of b's length and each entry is replaced.
        ''' </summary>
        Public Shared Operator *(ByVal a As Integer,
                                 ByVal b As Column) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = a * .Values(i)

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            ' Formats are copied from b after the loop, so the result shows b's fraction and
            ' matrix formats instead of the defaults the Column(n) constructor gave it.
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' Mirror of Integer * Column so the scalar may sit on either side; it still evaluates a *
        ''' entry, so both orders give the same entries.
        ''' </summary>
        Public Shared Operator *(ByVal b As Column,
                                 ByVal a As Integer) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = a * .Values(i)

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' UInteger counterpart of Integer scaling; entries and formats are handled the same way.
        ''' </summary>
        Public Shared Operator *(ByVal a As UInteger,
                                 ByVal b As Column) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = a * .Values(i)

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' Column * UInteger, computed entry by entry as a * entry like the other scalar orders.
        ''' </summary>
        Public Shared Operator *(ByVal b As Column,
                                 ByVal a As UInteger) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = a * .Values(i)

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' Multiplies each entry by one LFraction, e.g. (1/2) * (2; 4) = (1; 2); the result takes
        ''' b's formats, not the scalar's.
        ''' </summary>
        Public Shared Operator *(ByVal a As LFraction,
                                 ByVal b As Column) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = a * .Values(i)

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' Column * LFraction, the reversed order of the same scaling; entries are still computed
        ''' as a * entry.
        ''' </summary>
        Public Shared Operator *(ByVal b As Column,
                                 ByVal a As LFraction) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = a * .Values(i)

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator
#End Region

#Region "DIVISION"

        ''' <summary>
        ''' Divides every entry by an Integer, e.g. (2; 6) / 2 = (1; 3); nothing here checks the
        ''' divisor, so a zero divisor is left entirely to LFraction's division.
        ''' </summary>
        Public Shared Operator /(ByVal b As Column,
                                 ByVal a As Integer) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = .Values(i) / a

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' UInteger divisor version, with the same entry-by-entry division and format copy.
        ''' </summary>
        Public Shared Operator /(ByVal b As Column,
                                 ByVal a As UInteger) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = .Values(i) / a

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' Divides every entry by an LFraction, e.g. (1; 2) / (1/2) = (2; 4).
        ''' </summary>
        Public Shared Operator /(ByVal b As Column,
                                 ByVal a As LFraction) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = .Values(i) / a

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator
#End Region

#Region "ADDITION"
        ''' <summary>
        ''' Element-wise sum of equal-length columns, e.g. (1; 2) + (3; 4) = (4; 6). A length
        ''' mismatch throws a general Exception here, while subtraction and the ordering operators
        ''' throw ArgumentException, so a handler for ArgumentException alone does not catch this
        ''' one.
        ''' </summary>
        Public Shared Operator +(ByVal a As Column,
                                 ByVal b As Column) As Column
            'Validation
            '-Dimensions-
            If a.N <> b.N Then
                Throw New Exception(
                    String.Format("Column length mismatch: '{0}' vs '{1}'.",
                                  a.N,
                                  b.N)
                )
            End If
            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    ' a.Values(i) pairs with b's entry at the same index; the length check above
                    ' guarantees that a has index i.
                    RetVal.Values(i) = a.Values(i) + .Values(i)

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' Adds the scalar to every entry, not only one, e.g. 2 + (1; 3) = (3; 5).
        ''' </summary>
        Public Shared Operator +(ByVal a As Integer,
                                 ByVal b As Column) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = a + .Values(i)

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' Column + Integer; each entry is computed as entry + a.
        ''' </summary>
        Public Shared Operator +(ByVal b As Column,
                                 ByVal a As Integer) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = .Values(i) + a

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' UInteger version of scalar addition, adding a to each entry.
        ''' </summary>
        Public Shared Operator +(ByVal a As UInteger,
                                 ByVal b As Column) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = a + .Values(i)

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' Column + UInteger; same result as UInteger + Column, with the entry on the left.
        ''' </summary>
        Public Shared Operator +(ByVal b As Column,
                                 ByVal a As UInteger) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = .Values(i) + a

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' Adds one LFraction to every entry, e.g. 1/2 + (1; 2) = (3/2; 5/2).
        ''' </summary>
        Public Shared Operator +(ByVal a As LFraction,
                                 ByVal b As Column) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = a + .Values(i)

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' Column + LFraction, computed as entry + a for each position.
        ''' </summary>
        Public Shared Operator +(ByVal b As Column,
                                 ByVal a As LFraction) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = .Values(i) + a

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator
#End Region

#Region "NEGATION"

        ''' <summary>
        ''' Negation goes through the Integer * Column operator with -1, so it returns a new column
        ''' with a's formats, e.g. -(1; -2) = (-1; 2).
        ''' </summary>
        Public Shared Operator -(ByVal a As Column) As Column
            'No validation required

            '--Processing--
            'Multiply each element by -1
            Return (-1 * a)

        End Operator
#End Region

#Region "SUBTRACTION"

        ''' <summary>
        ''' Element-wise difference a - b of equal-length columns, e.g. (5; 1) - (2; 3) = (3; -2);
        ''' mismatched lengths throw ArgumentException.
        ''' </summary>
        Public Shared Operator -(ByVal a As Column,
                                 ByVal b As Column) As Column
            'Validation
            '-Dimensions-
            If a.N <> b.N Then
                Throw New ArgumentException(
                    String.Format("Column length mismatch: '{0}' vs '{1}'.",
                                  a.N,
                                  b.N)
                )
            End If

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = a.Values(i) - .Values(i)

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' Integer minus column subtracts each entry from the scalar, e.g. 5 - (1; 2) = (4; 3),
        ''' whereas Column - Integer gives (-4; -3) for the same numbers.
        ''' </summary>
        Public Shared Operator -(ByVal a As Integer,
                                 ByVal b As Column) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = a - .Values(i)

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' Column - Integer subtracts the scalar from each entry.
        ''' </summary>
        Public Shared Operator -(ByVal b As Column,
                                 ByVal a As Integer) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = .Values(i) - a

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' UInteger minus column: each result entry is a - entry.
        ''' </summary>
        Public Shared Operator -(ByVal a As UInteger,
                                 ByVal b As Column) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = a - .Values(i)

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' Column - UInteger: each result entry is entry - a.
        ''' </summary>
        Public Shared Operator -(ByVal b As Column,
                                 ByVal a As UInteger) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = .Values(i) - a

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' LFraction minus column, e.g. 1/2 - (1; 2) = (-1/2; -3/2).
        ''' </summary>
        Public Shared Operator -(ByVal a As LFraction,
                                 ByVal b As Column) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = a - .Values(i)

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator

        ''' <summary>
        ''' Column - LFraction: each result entry is entry - a.
        ''' </summary>
        Public Shared Operator -(ByVal b As Column,
                                 ByVal a As LFraction) As Column
            'No validation required

            '--Processing--
            Dim RetVal As New Column(b.N)

            With b
                'Cache loop condition
                Dim Cache As Long = CLng(b.N) - 1 'Dimension

                'Loop
                For i As Long = 0 To Cache
                    RetVal.Values(i) = .Values(i) - a

                Next
            End With

            'Return the answer
            RetVal.FractionFormat = b.FractionFormat
            RetVal.MatrixElementFormat = b.MatrixElementFormat
            Return RetVal

        End Operator
#End Region

#End Region

#Region "COMPARISON"

        '--RelationShip to SpecialElements
        Public Shared Operator =(ByVal a As Column,
                                 ByVal columnType As SpecialElements) As Boolean
            ' Compares against a kind of special element rather than another column; ColumnZero
            ' and ColumnNaturalBasis have cases, and every other value throws.
            Select Case columnType
                Case SpecialElements.ColumnZero

                    ' A zero column of the same length is built and compared with the Column =
                    ' Column operator, which looks only at entry values, not formats.
                    Return (a = New Column(a.N))

                Case SpecialElements.ColumnNaturalBasis
                    'Inspect which row is the natural basis row
                    Dim i As Integer = -1
                    ' IsNaturalBasis is called with i set to -1; its Boolean result is returned
                    ' directly and i is not read afterwards.
                    Return a.IsNaturalBasis(i)

                Case Else
                    Throw New ArgumentException(
                        "Special element column type not implemented.",
                        NameOf(columnType)
                    )

            End Select


        End Operator

        Public Shared Operator <>(ByVal a As Column,
                                 ByVal columnType As SpecialElements) As Boolean
            ' This operator has a case only for ColumnZero; any other kind, ColumnNaturalBasis
            ' included, reaches Case Else and throws.
            Select Case columnType
                Case SpecialElements.ColumnZero

                    ' Uses the Column <> Column operator against a fresh zero column of the same
                    ' length.
                    Return (a <> New Column(a.N))

                Case Else
                    Throw New ArgumentException(
                        "Special element column type not implemented.",
                        NameOf(columnType)
                    )

            End Select

        End Operator

        '--RelationShip to each other
        Public Shared Operator =(ByVal a As Column,
                                 ByVal b As Column) As Boolean
            '--Check dimensionality
            If a.N <> b.N Then
                ' A length mismatch gives False rather than an exception, unlike the ordering
                ' operators below.
                Return False
            End If

            '--Check each value
            For i As Long = 0 To a.N - 1
                ' Returns at the first differing entry, so later entries are not inspected.
                If a.Values(i) <> b.Values(i) Then
                    Return False
                End If
            Next

            'If we made it here, this is a match
            Return True

        End Operator

        ''' <summary>
        ''' Defined as the exact negation of Column = Column, so columns of different lengths give
        ''' True.
        ''' </summary>
        Public Shared Operator <>(ByVal a As Column,
                                 ByVal b As Column) As Boolean
            'Discrete change
            If a = b Then Return False Else Return True

        End Operator

        ''' <summary>
        ''' Strict greater-than holds only when every entry of a exceeds the matching entry of b.
        ''' This is a partial order: for (1; 3) and (2; 2), neither a &gt; b nor a &lt; b is true.
        ''' </summary>
        Public Shared Operator >(ByVal a As Column,
                                 ByVal b As Column) As Boolean
            'Validation
            '-Dimensions-
            If a.N <> b.N Then
                ' Ordering needs equal lengths and throws ArgumentException, while = simply
                ' returns False.
                Throw New ArgumentException(
                    String.Format("Column length mismatch: '{0}' vs '{1}'.",
                                  a.N,
                                  b.N)
                )
            End If

            'Loop and check
            For i As Integer = 0 To a.N - 1
                ' One entry that is equal or smaller is enough to return False, e.g. (3; 2) > (1;
                ' 2) is False because the second entries are equal.
                If a.Values(i) <= b.Values(i) Then
                    Return False
                End If
            Next
            Return True
        End Operator

        ''' <summary>
        ''' Strict less-than: every entry of a must be below b's entry at the same index.
        ''' </summary>
        Public Shared Operator <(ByVal a As Column,
                                 ByVal b As Column) As Boolean
            'Validation
            '-Dimensions-
            If a.N <> b.N Then
                Throw New ArgumentException(
                    String.Format("Column length mismatch: '{0}' vs '{1}'.",
                                  a.N,
                                  b.N)
                )
            End If

            'Loop and check
            For i As Integer = 0 To a.N - 1
                If a.Values(i) >= b.Values(i) Then
                    Return False
                End If
            Next
            Return True
        End Operator

        ''' <summary>
        ''' a &gt;= b requires each entry of a to be at least b's, e.g. (3; 2) &gt;= (1; 2) is True
        ''' although neither a &gt; b nor a = b holds for that pair.
        ''' </summary>
        Public Shared Operator >=(ByVal a As Column,
                                 ByVal b As Column) As Boolean
            'Validation
            '-Dimensions-
            If a.N <> b.N Then
                Throw New ArgumentException(
                    String.Format("Column length mismatch: '{0}' vs '{1}'.",
                                  a.N,
                                  b.N)
                )
            End If

            'Loop and check
            For i As Integer = 0 To a.N - 1
                If a.Values(i) < b.Values(i) Then
                    Return False
                End If
            Next
            Return True
        End Operator

        ''' <summary>
        ''' a &lt;= b requires each entry of a to be at most b's entry at the same index; mismatched
        ''' lengths throw, unlike =.
        ''' </summary>
        Public Shared Operator <=(ByVal a As Column,
                                 ByVal b As Column) As Boolean
            'Validation
            '-Dimensions-
            If a.N <> b.N Then
                Throw New ArgumentException(
                    String.Format("Column length mismatch: '{0}' vs '{1}'.",
                                  a.N,
                                  b.N)
                )
            End If

            'Loop and check
            For i As Integer = 0 To a.N - 1
                If a.Values(i) > b.Values(i) Then
                    Return False
                End If
            Next
            Return True
        End Operator

#End Region

#End Region

    End Class

End Namespace
