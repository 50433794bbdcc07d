Imports Talmedor.Math.Fractions.Enums

Namespace Math.LinearAlgebra
    ''' <summary>
    ''' A Matrix Base containing a lot of shared code.
    ''' </summary>
    Public MustInherit Class MatrixBase
        Implements ICloneable
        ''' <summary>
        ''' The current formatting of the matrix.
        ''' </summary>
        Protected _FractionFormat As FractionFormats = FractionFormats.SubScriptIntegerFraction
        ''' <summary>
        ''' The current <see cref="Enums.MatrixFormats">formatting of the matrix</see>
        ''' </summary>
        Protected _MatrixFormat As Enums.MatrixFormats = Enums.MatrixFormats.Equation

        ''' <summary>
        ''' The current formatting of the matrix.
        ''' </summary>
        Public Property FractionFormat() As FractionFormats
            Get
                Return _FractionFormat
            End Get
            Set (value As FractionFormats)
                ' SetFractionFormat runs only when the value changes. Setting the current format
                ' again does not push it to the elements.
                If _FractionFormat <> value Then
                    _FractionFormat = value
                    Me.SetFractionFormat(_FractionFormat)
                End If
            End Set
        End Property

        ''' <summary>
        ''' The current <see cref="Enums.MatrixFormats">formatting of the matrix</see>.
        ''' </summary>
        Public Property MatrixFormat() As Enums.MatrixFormats
            Get
                Return _MatrixFormat
            End Get
            Set(value As Enums.MatrixFormats)
                ' SetMatrixToStringFormat runs only when the format changes.
                If _MatrixFormat <> value Then
                    _MatrixFormat = value
                    Me.SetMatrixToStringFormat(value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Sets the fraction format of this matrix.
        ''' </summary>
        ''' <param name="format">The <see cref="FractionFormats">Fraction format</see>.</param>
        Public MustOverride Sub SetFractionFormat(format As FractionFormats)

        ''' <summary>
        ''' Sets the <see cref="Enums.MatrixFormats">format of the matrix</see>.
        ''' </summary>
        ''' <param name="format">The <see cref="Enums.MatrixFormats">Matrix string representation format</see>.</param>
        Public MustOverride Sub SetMatrixToStringFormat(format As Enums.MatrixFormats)

        Public Sub New()
            ' do nothing
        End Sub

        Public Sub New(matrixFormat As Enums.MatrixFormats, Optional fractionFormat As FractionFormats = FractionFormats.SubScriptIntegerFraction)
            Me._MatrixFormat = matrixFormat
            Me._FractionFormat = fractionFormat
        End Sub

        Public Sub New(fractionFormat As FractionFormats)
            Me._FractionFormat = fractionFormat
        End Sub

        ''' <summary>
        ''' Cleans up the string to get only the 'raw' matrix string representation.
        ''' </summary>
        ''' <param name="strRep">The unclean input string.</param>
        ''' <returns>The cleaned string representation.</returns>
        ''' <remarks>Example: From '[ 1, 2; 3, 4 ]' to '1, 2; 3, 4'.</remarks>
        Protected Function CleanUpStrRep(strRep As String) As String
            ' The last '[' and the last ']' are the ones removed.
            Dim first As Integer = strRep.LastIndexOf("[", StringComparison.Ordinal)
            Dim last As Integer = strRep.LastIndexOf("]", StringComparison.Ordinal)

            If first = -1 And last <> -1 Then
                strRep = strRep.Remove(last, 1)
            ElseIf first <> -1 And last = -1 Then
                strRep = strRep.Remove(first, 1)
            ElseIf first <> -1 And last <> -1 Then
                strRep = strRep.Remove(first, 1)
                ' Removing the '[' shifts every later character left by one, which the - 1
                ' accounts for. This holds when the ']' comes after the '['. Example: "[ 1, 2 ]"
                ' loses index 0, then index 6.
                strRep = strRep.Remove(last - 1, 1)
            End If

            strRep = strRep.Trim()
            ' Replace makes a single pass, so a run of four spaces becomes two, not one.
            strRep = strRep.Replace("  ", " ")

            Return strRep
        End Function

        Public MustOverride Function ToStringMatrix() As String
        Public MustOverride Function ToStringNoBrackets() As String
        Public MustOverride Function ToStringEquation() As String
        Public MustOverride Function ToStringDraw() As String
        Public MustOverride Function ToStringShortEquation() As String
        Public MustOverride Function ToStringSolution() As String

        Public MustOverride Function Clone() As Object Implements ICloneable.Clone

        Public Overrides Function ToString() As String
            Dim strValue As String

            ' Formats without a case of their own fall back to the equation form.
            Select Case _MatrixFormat
                Case Enums.MatrixFormats.Equation
                    strValue = ToStringEquation()
                Case Enums.MatrixFormats.Draw
                    strValue = ToStringDraw()
                Case Enums.MatrixFormats.NoBrackets
                    strValue = ToStringNoBrackets()
                Case Enums.MatrixFormats.MatrixRepresentation
                    strValue = ToStringMatrix()
                Case Enums.MatrixFormats.Solution
                    strValue = ToStringSolution()
                Case Enums.MatrixFormats.ShortEquation
                    strValue = ToStringShortEquation()
                Case Else
                    strValue = ToStringEquation()
            End Select

            Return strValue
        End Function
    End Class

    ''' <summary>
    ''' The base class for a row and a column. Contains shared code for rows and columns.
    ''' </summary>
    Public MustInherit Class MatrixElement
        Implements ICloneable
        Private ReadOnly _elementType As Enums.MatrixElementTypes
        Protected ReadOnly _Values As New List(Of Fractions.LFraction)
        Protected _FractionFormat As FractionFormats = FractionFormats.SubScriptIntegerFraction
        Protected _MatrixElementFormat As Enums.MatrixFormats = Enums.MatrixFormats.Equation

        ''' <summary>
        ''' Creates a copy of the current element.
        ''' </summary>
        ''' <returns>The cloned element.</returns>
        Public Overridable Function Clone() As Object Implements ICloneable.Clone
            ' The copy is built from the bracketed text form and this element's current formats,
            ' not from the value list directly.
            If _elementType = Enums.MatrixElementTypes.Row Then _
                Return New Row(ToStringMatrix(), Me.FractionFormat, MatrixElementFormat) _
            Else _
                Return New Column(ToStringMatrix(), Me.FractionFormat, MatrixElementFormat)
        End Function

        ''' <summary>
        ''' The values of the current (row/column)-vector.
        ''' </summary>
        Public ReadOnly Property Values() As List(Of Fractions.LFraction)
            Get
                Return Me._Values
            End Get
        End Property

        ''' <summary>
        ''' The fraction format for every member of the list.
        ''' </summary>
        Public Property FractionFormat() As FractionFormats
            Get
                Return _FractionFormat
            End Get
            Set(value As FractionFormats)
                ' The values are updated only when the format actually changes.
                If Me._FractionFormat <> value Then
                    Me._FractionFormat = value
                    Me.SetFractionFormat(Me._FractionFormat)
                End If
            End Set
        End Property

        Public Property MatrixElementFormat() As Enums.MatrixFormats
            Get
                Return _MatrixElementFormat
            End Get
            Set(value As Enums.MatrixFormats)
                ' Only the stored format changes; the values are not touched.
                If _MatrixElementFormat <> value Then
                    _MatrixElementFormat = value
                End If
            End Set
        End Property

        Public Sub New(ByVal elementType As Enums.MatrixElementTypes)
            _elementType = elementType
        End Sub

        Public Sub New(ByVal elementType As Enums.MatrixElementTypes, elementFormat As Enums.MatrixFormats, Optional fractionFormat As FractionFormats = FractionFormats.SubScriptIntegerFraction)
            _elementType = elementType
            Me._MatrixElementFormat = elementFormat
            Me._FractionFormat = fractionFormat
        End Sub

        Public Sub New(ByVal elementType As Enums.MatrixElementTypes, fractionFormat As FractionFormats)
            _elementType = elementType
            Me._FractionFormat = fractionFormat
        End Sub

        Public Overrides Function ToString() As String
            Dim strValue As String

            ' The element version has no ShortEquation case, so that format, like any unknown one,
            ' falls back to the bracketed matrix form.
            Select Case Me.MatrixElementFormat
                Case Enums.MatrixFormats.MatrixRepresentation
                    strValue = ToStringMatrix()
                Case Enums.MatrixFormats.Draw
                    strValue = ToStringDraw()
                Case Enums.MatrixFormats.NoBrackets
                    strValue = ToStringNoBrackets()
                Case Enums.MatrixFormats.Equation
                    strValue = ToStringEquation()
                Case Enums.MatrixFormats.Solution
                    strValue = ToStringSolution()
                Case Else
                    strValue = ToStringMatrix()
            End Select

            Return strValue
        End Function

        Public Function ToStringNoBrackets() As String
            ' str starts as Nothing, so an empty element returns Nothing rather than an empty
            ' string.
            Dim str As String = Nothing

            For i As Integer = 0 To Me.Values.Count - 1
                If i = 0 Then
                    str = str & Values.Item(i).ToString()
                Else
                    ' Rows separate values with ", " and columns with "; ". This matches the text
                    ' form the Row and Column constructors receive in Clone.
                    If _elementType = Enums.MatrixElementTypes.Row Then
                        str = str & ", " & Values.Item(i).ToString()
                    Else
                        str = str & "; " & Values.Item(i).ToString()
                    End If

                End If
            Next

            Return str
        End Function

        Public Function ToStringDraw() As String
            Dim str As String = Nothing

            For i As Integer = 0 To Me.Values.Count - 1
                If _elementType = Enums.MatrixElementTypes.Row Then
                    If i = 0 Then _
                        str = str & vbTab & Values.Item(i).ToString() _
                    Else _
                        str = str & vbTab & vbTab & Values.Item(i).ToString()
                Else
                    If i = Me.Values.Count - 1 Then
                        str = str & vbTab & Values.Item(i).ToString()
                    Else
                        str = str & vbTab & Values.Item(i).ToString() & vbNewLine
                    End If
                End If
            Next

            Return str
        End Function

        Public Function ToStringEquation() As String
            Dim str As String = String.Empty
            For i As Integer = 0 To Me.Values.Count - 1
                If _elementType = Enums.MatrixElementTypes.Row Then
                    If i = 0 Then
                        str += String.Format("{0}x{1} ", Values.Item(0).ToString(), MathFunctions.ConvertToSubScript(i + 1))
                    ElseIf i = Me.Values.Count - 1 Then
                        ' Negative values are written as "- " plus their magnitude and zero as "+
                        ' 0". IIf evaluates both branches, so the negation is always computed.
                        ' Example: a row [2, -3, 1] reads "2x1 - 3x2 + 1x3", with the indices in
                        ' subscript.
                        str += String.Format("{0}x{1}", IIf(Values.Item(i) >= 0, "+ " & Values.Item(i).ToString(), "- " & (-Values.Item(i)).ToString()), MathFunctions.ConvertToSubScript(i + 1))
                    Else
                        str += String.Format("{0}x{1} ", IIf(Values.Item(i) >= 0, "+ " & Values.Item(i).ToString(), "- " & (-Values.Item(i)).ToString()), MathFunctions.ConvertToSubScript(i + 1))
                    End If
                Else
                    If i = Me.Values.Count - 1 Then
                        str += String.Format("{0}x{1}", Values.Item(i).ToString(), MathFunctions.ConvertToSubScript(i + 1))
                    Else
                        str += String.Format("{0}x{1}; ", Values.Item(i).ToString(), MathFunctions.ConvertToSubScript(i + 1))
                    End If
                End If
            Next

            Return str
        End Function

        Public Function ToStringSolution() As String
            Dim str As String = String.Empty
            For i As Integer = 0 To Me.Values.Count - 1
                If i = Me.Values.Count - 1 Then
                    str += String.Format("x{1}={0}", Values.Item(i).ToString(), MathFunctions.ConvertToSubScript(i + 1))
                Else
                    str += String.Format("x{1}={0}, ", Values.Item(i).ToString(), MathFunctions.ConvertToSubScript(i + 1))
                End If
            Next

            Return str
        End Function

        Public Function ToStringMatrix() As String
            ' Variables
            Dim str As String = "["

            For i As Integer = 0 To Me.Values.Count() - 1
                If i = 0 Then
                    str = str & " " & Values.Item(i).ToString()
                Else

                    If _elementType = Enums.MatrixElementTypes.Row Then
                        str = str & ", " & Values.Item(i).ToString()
                    Else
                        str = str & "; " & Values.Item(i).ToString()
                    End If

                End If
            Next
            str += " ]"

            Return str
        End Function

        Public Sub SetFractionFormat(format As FractionFormats)
            ' Only values already in the list get the format. Values added later keep their own.
            For Each l As Fractions.LFraction In _Values
                l.Format = format
            Next
        End Sub

        ''' <summary>
        ''' Cleans up the string to get only the 'raw' matrix string representation.
        ''' </summary>
        ''' <param name="strRep">The unclean input string.</param>
        ''' <returns>The cleaned string representation.</returns>
        ''' <remarks>Example: From '[ 1, 2; 3, 4 ]' to '1, 2; 3, 4'.</remarks>
        Protected Function CleanUpStrRep(strRep As String) As String
            Dim first As Integer = strRep.LastIndexOf("[", StringComparison.Ordinal)
            Dim last As Integer = strRep.LastIndexOf("]", StringComparison.Ordinal)

            If first = -1 And last <> -1 Then
                strRep = strRep.Remove(last, 1)
            ElseIf first <> -1 And last = -1 Then
                strRep = strRep.Remove(first, 1)
            ElseIf first <> -1 And last <> -1 Then
                strRep = strRep.Remove(first, 1)
                strRep = strRep.Remove(last - 1, 1)
            End If

            strRep = strRep.Trim()
            strRep = strRep.Replace("  ", " ")

            Return strRep
        End Function

        ''' <summary>
        ''' A basis has only a single component different from zero, namely 1.
        ''' </summary>
        ''' <param name="index">Contains the index at which a 1 (One) is positioned in the element or -1 if it is not a basis. </param>
        ''' <returns><c>True</c> if it is a basis.</returns>
        Public Function IsNaturalBasis(Optional ByRef index As Integer = -1) As Boolean
            ' Example: [0, 1, 0] gives True with index 1. [1, 1], [1, 2] and all zeros give False
            ' with index -1.
            Dim oneExists As Boolean = False

            For i As Integer = 0 To _Values.Count - 1
                If _Values(i) = 1 Then
                    If oneExists Then
                        ' One already exists -> this can't be a natural basis.
                        index = -1
                        Return False
                    Else
                        ' We found the first one.
                        index = i
                        oneExists = True
                    End If
                ElseIf _Values(i) <> 0 Then
                    ' Any other value but 0 -> this can't be a natural basis.
                    index = -1
                    Return False
                End If
            Next

            If oneExists Then
                Return True
            Else
                index = -1
                Return False
            End If
        End Function

        ''' <summary>
        ''' A surplus basis has only a single component different from zero, namely -1.
        ''' </summary>
        ''' <param name="index">Contains the index at which a -1 (Minus One) is positioned in the element or -1 if it is not a basis. </param>
        ''' <returns><c>True</c> if it is a basis.</returns>
        Public Function IsSurplusBasis(Optional ByRef index As Integer = -1) As Boolean
            ' Example: [0, -1] gives True with index 1. [-1, 1] gives False with index -1.
            Dim oneExists As Boolean = False

            For i As Integer = 0 To _Values.Count - 1
                If _Values(i) = -1 Then
                    If oneExists Then
                        ' Minus one already exists -> this can't be a surplus basis.
                        index = -1
                        Return False
                    Else
                        ' We found the first minus one.
                        index = i
                        oneExists = True
                    End If
                ElseIf _Values(i) <> 0 Then
                    ' Any other value but 0 -> this can't be a surplus basis.
                    index = -1
                    Return False
                End If
            Next

            If oneExists Then
                Return True
            Else
                index = -1
                Return False
            End If
        End Function

        ''' <summary>
        ''' Determines the zero index first nonzero element.
        ''' </summary>
        ''' <param name="startIndex">The starting index at which the search begins.</param>
        ''' <returns>The index at which the first non-zero member lies, or -1 if none found.</returns>
        ''' <exception cref="Exception"/>
        Public Function FirstNonZeroIndex(Optional startIndex As UInt32 = 0) As Integer
            ' A start beyond the last index throws instead of returning -1. The result is the
            ' absolute index, not an offset from startIndex.
            If startIndex > _Values.Count - 1 Then
                Throw _
                    New Exception(String.Format("Starting Index '{0}' is out of bounds '{1}'.", startIndex,
                                                _Values.Count - 1))
            Else
                For i As UInt32 = startIndex To _Values.Count - 1
                    If _Values(i) <> 0 Then
                        Return CInt(i)
                    End If
                Next

                Return -1
            End If
        End Function
    End Class

    Public Class MatrixOperations
        ''' <summary>
        ''' Decomposes a n x n matrix into a LU-decomposition matrix.
        ''' </summary>
        ''' <param name="a">The n x n input matrix.</param>
        ''' <param name="l">The n x n output matrix.</param>
        ''' <param name="u">The n x n output matrix.</param>
        ''' <returns>Returns <c>True</c> when successfull, <c>False</c> when not.</returns>
        Public Shared Function LUDecomposition(a As Matrix, ByRef l As Matrix, ByRef u As Matrix) As Boolean
            ' Determine the size of the matrix. We assume we will get a n x n matrix here.
            Dim m As Matrix = CType(a.Clone(), Matrix)

            ' Assign the appropriate values to the l and u matrix, so we can set the elements
            ' individually. Also make sure we start out with an identity matrix for l,
            ' as we will be building a doolittle-form decomposition.
            l = New Matrix(a.N, Talmedor.Math.LinearAlgebra.Enums.SpecialElements.Unity, a.FractionFormat, a.MatrixFormat)
            ' This is Doolittle form without pivoting: L gets a unit diagonal and U takes the
            ' pivots. Example: for [[2, 1], [4, 3]], u(1,2) = 1 and l(2,1) = 4/2 = 2. Then m(2,2)
            ' = 3 - 2*1 = 1, so u(2,2) = 1.
            u = New Matrix(a.N, a.FractionFormat, a.MatrixFormat)

            ' Calculate the values. In each round we set one row of the u matrix. 
            For i As UInteger = 1 To a.N
                Dim maink As Fractions.LFraction = m.GetElement(i, i)

                ' We cannot divide by zero. Thus, if the main key is zero, we will get a division by zero. Therefore
                ' we cannot proceed.
                If maink = 0 Then Return False

                u.SetElement(i, i, maink)

                For j As Int64 = i + 1 To a.N
                    Dim value As Fractions.LFraction = m.GetElement(i, CUInt(j))
                    u.SetElement(i, CUInt(j), value)

                    Dim il As Fractions.LFraction = m.GetElement(CUInt(j), i) / maink
                    l.SetElement(CUInt(j), i, il)
                Next

                ' This updates the trailing submatrix of m to the remaining part after row i is
                ' eliminated. The next round reads its pivot from it.
                For j As Int64 = i + 1 To a.N
                    For h As Int64 = i + 1 To a.N
                        Dim mjn As Fractions.LFraction = m.GetElement(CUInt(j), CUInt(h)) - l.GetElement(CUInt(j), i) _
                                                         * u.GetElement(i, CUInt(h))
                        m.SetElement(CUInt(j), CUInt(h), mjn)
                    Next
                Next
            Next

            Return True
        End Function

        ''' <summary>
        ''' Decomposes a n x n matrix into a LUP-decomposition matrix using partial-pivoting.
        ''' </summary>
        ''' <param name="a">The n x n input matrix.</param>
        ''' <param name="l">The n x n output matrix.</param>
        ''' <param name="u">The n x n output matrix.</param>
        ''' <param name="p">The n x n output matrix.</param>
        ''' <returns>Returns <c>True</c> when successfull, <c>False</c> when not.</returns>
        Public Shared Function LUPDecomposition(a As Matrix, ByRef l As Matrix, ByRef u As Matrix, ByRef p As Matrix) _
            As Boolean
            Dim m As Matrix = CType(a.Clone(), Matrix)
            l = New Matrix(a.N, Talmedor.Math.LinearAlgebra.Enums.SpecialElements.Unity, a.FractionFormat, a.MatrixFormat)
            u = New Matrix(a.N, a.FractionFormat, a.MatrixFormat)
            p = New Matrix(a.N, a.FractionFormat, a.MatrixFormat)

            Dim pHelper As New List(Of UInteger)

            'Initialize Pi
            For i As UInteger = 1 To a.N
                pHelper.Add(i)
            Next

            For i As UInteger = 1 To a.N
                Dim p2 As Fractions.LFraction = New Fractions.LFraction(0L, a.FractionFormat)

                'Find Pivot element
                Dim swapRow As UInteger

                ' The pivot is the entry of largest absolute value at or below the diagonal. The
                ' strict comparison keeps the first such row on ties.
                For k As UInteger = i To a.N
                    Dim absValue As Fractions.LFraction = MathFunctions.Abs(m.GetElement(k, i))

                    If absValue > p2 Then
                        p2 = absValue
                        swapRow = k
                    End If
                Next

                ' Every candidate in this column is zero, so the matrix is singular and no
                ' decomposition with a nonzero pivot exists.
                If p2 = 0 Then
                    Return False
                End If

                'Swap row i with swapRow (swapRow always greater than i)
                If i <> swapRow Then
                    Dim swap As UInteger

                    ' pHelper(i - 1) holds the original row number now at position i. Swapping its
                    ' entries keeps it in step with the rows of m.
                    swap = pHelper(CInt(i) - 1)
                    pHelper(CInt(i) - 1) = pHelper(CInt(swapRow) - 1)
                    pHelper(CInt(swapRow) - 1) = swap

                    m.SwapRows(i, swapRow)
                End If

                'Elimination
                For j As UInteger = i + 1 To a.N
                    m.SetElement(j, i, m.GetElement(j, i) / m.GetElement(i, i))

                    For x As UInteger = i + 1 To a.N
                        m.SetElement(j, x, m.GetElement(j, x) - m.GetElement(j, i) * m.GetElement(i, x))
                    Next
                Next
            Next

            'Create p-matrix
            For i As UInteger = 1 To a.N
                ' Row i of p has its 1 in column pHelper(i), so (p * b)(i) = b(pHelper(i)). That
                ' applies the same row order to b that was applied to m.
                p.SetElement(i, pHelper(CInt(i) - 1), New Fractions.LFraction(1, a.FractionFormat))
            Next

            ' Below the diagonal, m holds the multipliers, which go to L. The diagonal and above
            ' go to U, and L keeps the unit diagonal it was created with.
            For i As UInteger = 1 To a.N
                For j As UInteger = 1 To a.N
                    If i > j Then
                        l.SetElement(i, j, m.GetElement(i, j))
                    Else
                        u.SetElement(i, j, m.GetElement(i, j))

                    End If
                Next
            Next

            Return True
        End Function

        ''' <summary>
        ''' Performs a Gaussian elimiation on the matrix.
        ''' </summary>
        ''' <param name="a">The n x m input matrix.</param>
        ''' <param name="startIndex">(Optional) The index at which the operation is to start.</param>
        ''' <param name="range">(Optional) The range in which the operation is performed.</param>
        ''' <returns>The new matrix.</returns>
        ''' <remarks>The elimination is performed from top to bottom. This implies that only the lower-
        ''' triangular elements are addressed.</remarks>
        ''' <exception>If the starting index or the range for the operation lie outside of the matrix,
        ''' an exception is thrown.</exception>
        Public Shared Function GaussianElimination(ByRef a As Matrix, Optional startIndex As Integer = -1,
                                                   Optional range As UInteger = 0) As Matrix
            ' Prepare the parameters for the process.
            Dim cols As UInteger = 0
            Dim opRange As UInteger = a.M

            If startIndex >= a.M Then
                Throw _
                    New Exception(String.Format("GaussianElimination: StartIndex out of bounds; {0} is outside of {1}",
                                                startIndex, a.M))
            End If

            If startIndex + range > a.M Then
                Throw _
                    New Exception(String.Format(
                        "GaussianElimination: Range of operation out of bounds; {0} to {1} is outside of max {2}",
                        startIndex, range, a.M))
            End If

            ' opRange defaults to every column. With only startIndex it runs to the last column,
            ' and an explicit range always wins.
            If startIndex <> -1 Then
                cols = CUInt(startIndex)
            End If

            If range <> 0 Then
                opRange = range
            ElseIf startIndex <> -1 Then
                opRange = CUInt(a.M - startIndex)
            End If

            ' Algorithm start.
            ' Set pivot element (h)
            Dim h As UInteger = 0
            ' h is the row that receives the next pivot. Rows above h already hold pivots and are
            ' never changed again in this loop.
            Dim k As UInteger = a.N

            ' k = number of rows (a.N)
            For it As UInteger = cols To cols + opRange - 1
                ' Once every row holds a pivot, the remaining columns cannot yield another, so the
                ' loop stops early.
                If h > k - 1 Then
                    Exit For
                End If

                If a.Columns(it) = Enums.SpecialElements.ColumnZero Then _
                    Continue For

                ' The search starts at row h so that pivot rows above it are not reused. -1 means
                ' the column has no nonzero entry at or below h.
                Dim idx As Integer = a.Columns(it).FirstNonZeroIndex(h)
                If idx = -1 Then Continue For

                ' Swap rows if necessary
                If idx <> h Then a.MoveRow(CUInt(idx), h)

                ' This implementation was changed from simple assignment to a dictionary to make handling of special cases
                ' (e.g. elimination of a zero-element etc.) easier.
                Dim h2 As New Dictionary(Of UInteger, Row)

                ' Generate modification matrix
                Dim p2 As Row
                ' If the pivot is already 1, p2 is row h itself and row h is not replaced.
                ' Otherwise row h is scaled so that its pivot becomes 1.
                If a(h).Values(CInt(it)) = 1 Then
                    ' Avoid multiplicaiton with 1 by default.
                    p2 = a(h)
                Else
                    ' Prepare the element to look like p2 = 1*a(h) to avoid type conversion problems.
                    p2 = a(h)/a(h).Values(CInt(it))
                    h2.Add(h, p2)
                End If

                ' Only rows below h are reduced. Rows with a zero in this column are skipped and
                ' stay unchanged.
                For j As UInteger = h + 1 To k - 1
                    Dim l2 As Fractions.LFraction = a(j).Values(CInt(it))

                    If l2 = 0 Then _
                        Continue For

                    ' Avoid zero elimination or multiplication with 1.
                    If l2 = 1 Then _
                        h2.Add(j, a(j) - p2) _
                    Else _
                        h2.Add(j, a(j) - l2*p2)
                Next

                ' Replace and increment the pivot element for the next round.
                a.ReplaceRows(h2)
                h += 1
            Next

            Return a
        End Function

        ''' <summary>
        ''' Performs Gauss-Jordan reduction on the matrix.
        ''' </summary>
        ''' <param name="a">The n x m input matrix.</param>
        ''' <param name="startIndex">(Optional) The index at which the operation is to start.</param>
        ''' <param name="range">(Optional) The range in which the operation is performed.</param>
        ''' <returns>The new matrix.</returns>
        ''' <remarks>The elimination is performed on all rows except the pivot row, so that the elements above
        ''' and below each pivot are addressed.</remarks>
        ''' <exception>If the starting index or the range for the operation lie outside of the matrix,
        ''' an exception is thrown.</exception>
        Public Shared Function GaussJordanReduction(ByRef a As Matrix, Optional startIndex As Integer = -1,
                                                    Optional range As UInteger = 0) As Matrix
            ' Prepare the parameters for the process.
            Dim cols As UInteger = 0
            Dim opRange As UInteger = a.M

            If startIndex >= a.M Then
                Throw _
                    New Exception(String.Format("GaussJordanReduction: StartIndex out of bounds; {0} is outside of {1}",
                                                startIndex, a.M))
            End If

            If startIndex + range > a.M Then
                Throw _
                    New Exception(String.Format(
                        "GaussJordanReduction: Range of operation out of bounds; {0} to {1} is outside of max {2}",
                        startIndex, range, a.M))
            End If

            If startIndex <> -1 Then
                cols = CUInt(startIndex)
            End If

            If range <> 0 Then
                opRange = range
            Else
                If startIndex <> -1 Then
                    opRange = CUInt(a.M - startIndex)
                End If
            End If

            ' Algorithm start.
            ' Set pivot element (h)
            Dim h As UInteger = 0
            Dim k As UInteger = a.N

            ' k = number of rows (a.N)
            For it As UInteger = cols To cols + opRange - 1
                If h > k - 1 Then
                    Exit For
                End If

                If a.Columns(it) = Enums.SpecialElements.ColumnZero Then _
                    Continue For

                Dim idx As Integer = a.Columns(it).FirstNonZeroIndex(h)
                If idx = -1 Then
                    Continue For
                End If

                ' Swap rows if necessary
                If idx <> h Then a.MoveRow(CUInt(idx), h)

                Dim h2 As New Dictionary(Of UInteger, Row)

                ' Avoid multiplicaiton with 1 by default.
                Dim p2 As Row
                If a(h).Values(CInt(it)) = 1 Then
                    p2 = a(h)
                Else
                    p2 = a(h)/a(h).Values(CInt(it))
                    h2.Add(h, p2)
                End If

                ' Unlike GaussianElimination, every row except the pivot row is reduced, so each
                ' pivot column ends as a unit column. This gives the reduced row echelon form.
                For j As UInteger = 0 To k - 1
                    If j = h Then _
                        Continue For

                    Dim l2 As Fractions.LFraction = a(j).Values(CInt(it))

                    If l2 = 0 Then _
                        Continue For

                    ' Avoid zero elimination or multiplication with 1.
                    If l2 = 1 Then _
                        h2.Add(j, a(j) - p2) _
                    Else _
                        h2.Add(j, a(j) - l2*p2)
                Next
                a.ReplaceRows(h2)
                h += 1
            Next

            Return a
        End Function

        ''' <summary>
        ''' Performs a forward substitution on the supplied matrix.
        ''' </summary>
        ''' <param name="l">The n x n input matrix.</param>
        ''' <param name="b">The n-dimensional input column vector.</param>
        ''' <param name="z">The n-dimensional output column vector.</param>
        ''' <returns>Returns <c>True</c> when successfull, <c>False</c> when not.</returns>
        ''' <remarks>The substitution algortim starts to calculate the variables from the top to the bottom,
        ''' substituting the values as needded, starting with the first variable.</remarks>
        Public Shared Function ForwardSubstitution(l As Matrix, b As Column, ByRef z As Column) As Boolean
            ' The check fails for any matrix that is not lower triangular; z is then not assigned.
            If l <> Enums.SpecialElements.LowerTriangular Then Return False

            ' First fix the matrix and the column vector as needed.
            z = New Column(l.N, l.FractionFormat, l.MatrixFormat)

            ' Start substituting variables. 
            For i As UInteger = 1 To l.N
                ' We can initialize the new matrix with the values of b.
                z.Values(CInt(i) - 1) = b.Values(CInt(i) - 1)

                ' z(i) = (b(i) - sum of l(i,j)*z(j) for j < i) / l(i,i). Example: L = [[1, 0], [2,
                ' 1]] and b = [3, 8] give z = [3, 2].
                For j As Int64 = 1 To i - 1
                    z.Values(CInt(i) - 1) = z.Values(CInt(i) - 1) - l.GetElement(i, CUInt(j))*z.Values(CInt(j - 1))
                Next

                ' Divide by the diagonal factor.
                z.Values(CInt(i) - 1) = z.Values(CInt(i) - 1)/l.GetElement(i, i)
            Next

            Return True
        End Function

        ''' <summary>
        ''' Performs a backward substitution on the supplied matrix.
        ''' </summary>
        ''' <param name="u">The n x n input matrix.</param>
        ''' <param name="z">The n-dimensional input column vector.</param>
        ''' <param name="x">The n-dimensional output column vector.</param>
        ''' <returns>Returns <c>True</c> when successfull, <c>False</c> when not.</returns>
        ''' <remarks>The substitution algortim starts to calculate the variables from the bottom to the top,
        ''' substituting the values as needded, starting with the last variable.</remarks>
        Public Shared Function BackwardSubstitution(u As Matrix, z As Column, ByRef x As Column) As Boolean
            ' The check fails for any matrix that is not upper triangular; x is then not assigned.
            If u <> Enums.SpecialElements.UpperTriangular Then Return False

            ' First fix the matrix and the column vector as needed.
            x = New Column(u.N, u.FractionFormat, u.MatrixFormat)

            ' Start substituting variables. 
            For i As Integer = u.N To 1 Step -1
                ' We can initialize the new matrix with the values of z.
                x.Values(i - 1) = z.Values(i - 1)

                For j As UInteger = i + 1 To u.N
                    x.Values(i - 1) = x.Values(i - 1) - u.GetElement(CType(i, UInt32), j)*x.Values(CInt(j - 1))
                Next

                ' Divide by the diagonal factor.
                x.Values(i - 1) = x.Values(i - 1)/u.GetElement(CType(i, UInt32), CType(i, UInt32))
            Next

            Return True
        End Function

        ''' <summary>
        ''' Tries to convert the supplied matrix to its inverse form, if possible, by using Gauss-Jordan
        ''' elimination on an identity matrix.
        ''' </summary>
        ''' <param name="a">The input matrix.</param>
        ''' <param name="i">(Optional) The output matrix, containing the inverse of the input matrix. This field is
        ''' only filled in if the conversion is successfull.</param>
        ''' <returns>Returns <c>True</c> if the matrix can be inverted, <c>False</c> if not.</returns>
        Public Shared Function TryDetermineInverse(a As Matrix, Optional ByRef i As Matrix = Nothing) As Boolean
            ' The whole mechanism works on appending an identity matrix first. This is then fed into the 
            ' Gauss-Jordan reduction. If successfull, we only return the appended part and scrap the
            ' unit matrix. If not, we return False.

            ' Determine the values.
            Dim ident = CType(a.Clone(), Matrix)
            ' The clone gets the identity appended on the right, giving [A | I]. When A is
            ' invertible, reduction turns this into [I | A^-1].
            ident.AddColumns(CType(New Matrix(a.N, Enums.SpecialElements.Unity, a.FractionFormat, a.MatrixFormat), Matrix).Columns, -1)

            ' Gauss-Jordan reduction on the ident.
            Dim red As Matrix = GaussJordanReduction(ident)

            ' Double check for every column we have a basis. If not, abort.
            Dim basis As New List(Of Column)
            ' Each of the first N columns must reduce to a unit vector; otherwise A is singular
            ' and i is left unassigned.
            For j As Int64 = 0 To a.N - 1
                Dim col As Column = red.Columns(CUInt(j))
                Dim idx As Integer = -1
                If Not col.IsNaturalBasis(idx) OrElse idx <> j Then _
                    Return False
            Next

            ' Now we can actually create the inverse by copying the appended columns away.
            For j As Int64 = a.N To 2*a.N - 1
                basis.Add(red.Columns(CUInt(j)))
            Next

            i = New Matrix(basis, a.FractionFormat, a.MatrixFormat)

            Return True
        End Function

        ' Utility functions
        ''' <summary>
        ''' Creates a LUP decomposition, then multiplies the main diagonals of L and U to get the determinant.
        ''' </summary>
        ''' <param name="a">The input matrix.</param>
        ''' <param name="d">The output determinant.</param>
        ''' <returns>Returns <c>True</c> if the determinant has been calculated, <c>False</c> if not.</returns>
        Public Shared Function TryDetermineDeterminant(a As Matrix, ByRef d As Fractions.LFraction) As Boolean
            ' We need to perform the following steps:
            ' 1. LUP Decomposition
            ' 2. Multiply the main diagonal elements of L and U and then multiply by (-1 ^ row-swaps(P)) 

            Dim l As Matrix = Nothing
            Dim u As Matrix = Nothing
            Dim p As Matrix = Nothing
            Dim fl As New Fractions.LFraction(1, a.FractionFormat)

            If LUPDecomposition(a, l, u, p) Then
                ' The LUP decomposition returns a Doolittle-Form (Unit-Diagonal Matrix). Thus we do need
                ' to determine the product of the L-Matrix only if it isn't unity.
                If l <> Enums.SpecialElements.UnitLowerTriangular _
                    Then fl = MultiplyMainDiagonalElements(l)

                Dim fu As Fractions.LFraction = MultiplyMainDiagonalElements(u)
                ' An even number of swaps gives sign +1 and an odd number gives -1.
                Dim op As Int64 = CountSwaps(p)

                If MathFunctions.IsEven(op) _
                    Then op = 1 _
                Else _
                    op = -1

                d = op * fl * fu
                Return True
            Else
                ' A zero pivot column makes the matrix singular. d is then left unassigned instead
                ' of being set to 0.
                Return False
            End If
        End Function

        ''' <summary>
        ''' Placeholder for calculating the rank of the supplied matrix. 
        ''' </summary>
        ''' <param name="a">The matrix that is to be analyzed.</param>
        ''' <returns>(UInteger) Always <see cref="UInt32.MaxValue"/>; the rank is not calculated.</returns>
        Public Shared Function DetermineRank(a As Matrix) As UInt32
            Return UInt32.MaxValue
        End Function

        ' Actual solving of linear systems.
        ''' <summary>
        ''' Solves a linear system using an LUP decomposition.
        ''' </summary>
        ''' <param name="a">The coefficient matrix.</param>
        ''' <param name="b">The value column vector.</param>
        ''' <param name="x">The output column vector..</param>
        ''' <returns>Returns <c>True</c> if a result has been found, <c>False</c> if not.</returns>
        Public Shared Function TrySolveLinearSystem(a As Matrix, b As Column, ByRef x As Column) As Boolean
            Dim l As Matrix = Nothing : Dim u As Matrix = Nothing : Dim p As Matrix = Nothing
            Dim z As Column = Nothing

            ' Perform an LUP-Decomposition.
            If Not LUPDecomposition(a, l, u, p) Then _
                Return False

            ' Back- and forward substitution
            If Not ForwardSubstitution(l, CType(p*b, Column), z) Then _
                Return False

            ' The last step must contain a solution vector.
            Return BackwardSubstitution(u, z, x)
        End Function

        Private Shared Function MultiplyMainDiagonalElements(a As Matrix) As Fractions.LFraction
            Dim p2 As New Fractions.LFraction(0L, a.FractionFormat)

            For i As UInteger = 1 To a.N
                ' The start value of 0 is replaced by the first diagonal element rather than
                ' multiplied with it.
                If p2 = 0 Then
                    p2 = a.GetElement(i, i)
                Else
                    p2 *= a.GetElement(i, i)
                End If
            Next

            Return p2
        End Function

        Private Shared Function CountSwaps(a As Matrix) As Int64
            Dim perm As New List(Of UInteger)

            ' perm(i - 1) receives the column of the 1 in row i, which rebuilds the permutation
            ' that the P matrix encodes.
            For i As UInteger = 1 To a.N
                For j As UInteger = 1 To a.M
                    If a.GetElement(i, j) = 1 _
                        Then perm.Add(j)
                Next
            Next

            Dim c As Int64 = 0

            ' Each swap puts at least one value in its home position, so a cycle of length k costs
            ' k - 1 swaps. Example: [2, 3, 1] becomes [3, 2, 1] and then [1, 2, 3], giving c = 2,
            ' an even permutation.
            For i As Integer = 0 To perm.Count - 1
                While perm(i) <> CUInt(i + 1)
                    Dim target As Integer = CInt(perm(i)) - 1
                    Dim swap As UInteger = perm(target)
                    perm(target) = perm(i)
                    perm(i) = swap
                    c += 1
                End While
            Next

            Return c
        End Function
    End Class
End Namespace
