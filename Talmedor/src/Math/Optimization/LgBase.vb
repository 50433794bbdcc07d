' Models linear-program constraint rows and a history of solver snapshots. LpRow holds a
' coefficient row, a right-hand side and a relation, and its arithmetic operators return new rows:
' scaling or dividing by a negative number flips ≤ and ≥ so the inequality stays true. LpState
' clones a LinearProgram on construction, together with either a pivot result or a Gomory cut row,
' so later edits to the program do not change the recorded step. LpStateList collects these states
' in the order they are added and concatenates their reports.
Imports Talmedor.Math.Fractions
Imports Talmedor.Math.LinearAlgebra
Imports Talmedor.Math.Optimization.Enums
Namespace Math.Optimization

    ''' <summary>
    '''  Describes a row in a linear (optimization) program
    ''' </summary>
    ''' <seealso cref="LinearProgram"/>
    Public Class LpRow
        Inherits RowTyped

#Region "Properties"
        ''' <summary>
        ''' Builds the copy through the full constructor, which clones ARow and B and copies the
        ''' variable types into a new array, so the clone shares no row data with this instance.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Return New LpRow(Me.ARow.Clone, Me.B.Clone, Me.ConstrainedTo, Me.Variables.ToArray, Me._FractionFormat, Me._MatrixElementFormat)
        End Function
        ''' <summary>
        ''' The vector a of the row
        ''' </summary>
        Public Property ARow As Row
        ''' <summary>
        ''' The result of the row
        ''' </summary>
        Public Property B As LFraction
        ''' <summary>
        ''' What does the row constraint
        ''' </summary>
        Public Property ConstrainedTo As ConstraintTypes
        ''' <summary>
        ''' Is the row a non-negative constraint
        ''' </summary>
        Public ReadOnly Property IsNonNegativityConstraint As Boolean
            Get
                ' A row that is only partly built, or whose relation is Unset, is never treated as
                ' a non-negativity constraint.
                If ARow Is Nothing OrElse B Is Nothing OrElse ConstrainedTo = ConstraintTypes.Unset Then Return False
                ' True only for the form row ≥ 0 where ARow.IsNaturalBasis holds, e.g. a row for
                ' x3 ≥ 0; the same coefficients with B = 1 or with ≤ give False.
                If ConstrainedTo = ConstraintTypes.GreaterThanOrEqualTo AndAlso B = 0 AndAlso ARow.IsNaturalBasis Then Return True

                Return False
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <param name="a">A Review is part of the coefficient matrix A</param>
        ''' <param name="bVal">The sum of aij*xj = bVal</param>
        Public Sub New(ByVal a As Row, ByVal bVal As LFraction, ByVal constraint As ConstraintTypes)
            ' The base is sized from the coefficient count of a, so the row length and the base
            ' row agree from the start.
            MyBase.New(a.M)

            ' a and bVal are cloned so that later changes by the caller cannot alter this row, and
            ' changes here cannot reach the caller's objects.
            Me.ARow = a.Clone
            Me.B = bVal.Clone

            Me.ConstrainedTo = constraint
            ' With no format given, the formats come from the coefficient row, and B is
            ' reformatted to match so every printed value uses one style.
            _FractionFormat = ARow.FractionFormat
            _MatrixElementFormat = ARow.MatrixElementFormat
            Me.B.Format = ARow.FractionFormat

        End Sub

        ''' <param name="a">A Review is part of the coefficient matrix A</param>
        ''' <param name="bVal">The sum of aij*xj = bVal</param>
        ''' <param name="format">Format fractions as...</param>
        Public Sub New(ByVal a As Row, ByVal bVal As LFraction, ByVal constraint As ConstraintTypes, ByVal format As Fractions.Enums.FractionFormats, ByVal mFormat As LinearAlgebra.Enums.MatrixFormats)
            ' ARow and B must be assigned before SetFractionFormat runs, because that method
            ' writes to both and would fail on Nothing.
            MyBase.New(CInt(a.M), format)

            Me.ARow = a.Clone
            Me.B = bVal.Clone
            Me.ConstrainedTo = constraint

            SetFractionFormat(format)
            SetMatrixToStringFormat(mFormat)
        End Sub

        Public Sub New(ByVal a As Row, ByVal bVal As LFraction, ByVal constraint As ConstraintTypes, ByVal varTypes As VariableTypes())
            ' The variable types come from varTypes rather than from the row length, so the caller
            ' must pass one type per coefficient to keep Variables aligned with ARow.Values.
            MyBase.New(varTypes)

            Me.ARow = a.Clone
            Me.B = bVal.Clone
            Me.ConstrainedTo = constraint

            _FractionFormat = ARow.FractionFormat
            _MatrixElementFormat = ARow.MatrixElementFormat
            Me.B.Format = ARow.FractionFormat
        End Sub

        Public Sub New(ByVal a As Row, ByVal bVal As LFraction, ByVal constraint As ConstraintTypes, ByVal varTypes As VariableTypes(), ByVal format As Fractions.Enums.FractionFormats, ByVal mFormat As LinearAlgebra.Enums.MatrixFormats)
            ' Same ordering rule as the other formatted constructor: assign ARow and B first, then
            ' apply the formats that touch them.
            MyBase.New(varTypes, format)

            Me.ARow = a.Clone
            Me.B = bVal.Clone
            Me.ConstrainedTo = constraint

            SetFractionFormat(format)
            SetMatrixToStringFormat(mFormat)
        End Sub

#End Region

#Region "Methods"
        ''' <summary>
        ''' Change the format fractions will be printed as
        ''' </summary>
        Public Overrides Sub SetFractionFormat(format As Fractions.Enums.FractionFormats)
            ' The format is pushed to the coefficients, to B and to the stored field, so ToString
            ' output and later clones or operator results all use the same format.
            ARow.SetFractionFormat(format)
            B.Format = format
            _FractionFormat = format
        End Sub

        Public Overrides Sub SetMatrixToStringFormat(format As LinearAlgebra.Enums.MatrixFormats)
            _MatrixElementFormat = format
            ' Writes the backing field of ARow directly; the row object itself is changed in
            ' place, not replaced.
            _ARow.MatrixElementFormat = format
        End Sub

        ''' <summary>
        ''' Returns a "non-fancy" string version
        ''' </summary>
        Public Overrides Function ToStringMatrix() As String
            Return ToStringNoBrackets()
        End Function

        ''' <summary>
        ''' Returns a "non-fancy" string version
        ''' </summary>
        Public Overrides Function ToStringNoBrackets() As String
            ' Prints the coefficients separated by single spaces, then " | " and B; if the
            ' fractions print as plain integers, coefficients 1, -2, 3 with B = 4 give "1 -2 3 |
            ' 4".
            Dim s As String = String.Empty
            For i As Int64 = 0 To ARow.M - 1
                If i = ARow.M - 1 Then
                    s &= String.Format("{0}", ARow.Values(i).ToString)
                Else
                    s &= String.Format("{0} ", ARow.Values(i).ToString)
                End If
            Next
            s &= String.Format(" | {0}", B.ToString)
            Return s
        End Function

        ''' <summary>
        ''' Returns an "equation/terms like" string representation
        ''' </summary>
        Public Overrides Function ToStringEquation() As String
            Dim s As String = String.Empty
            ' One counter per variable type, all starting at zero, is shared across the whole loop
            ' and passed to DetermineVariableType on each call, so it is rebuilt for every call of
            ' this method.
            Dim tempParameters As New Dictionary(Of VariableTypes, UInteger) From {{VariableTypes.Normal, 0}, {VariableTypes.Artificial, 0}, {VariableTypes.Slack, 0}, {VariableTypes.Surplus, 0}, {VariableTypes.ReducedCostCoefficient, 0}, {VariableTypes.Solution, 0}, {VariableTypes.Constant, 0}}
            For i As Int64 = 0 To ARow.M - 1
                ' The first coefficient is printed with its own sign and no "+", so a row never
                ' starts with a leading "+ ".
                If i = 0 Then
                    s &= String.Format("{0}{1} ", ARow.Values.Item(0).ToString, DetermineVariableType(i, tempParameters))
                ElseIf i = ARow.M - 1 Then
                    ' Later coefficients are shown as "+ v" or "- |v|", so -3 becomes "- 3"
                    ' instead of "+ -3"; only the last term has no trailing space.
                    s &= String.Format("{0}{1}", IIf(ARow.Values(i) >= 0, "+ " & ARow.Values(i).ToString, "- " & (-ARow.Values(i)).ToString), DetermineVariableType(i, tempParameters))
                Else
                    s &= String.Format("{0}{1} ", IIf(ARow.Values(i) >= 0, "+ " & ARow.Values(i).ToString, "- " & (-ARow.Values(i)).ToString), DetermineVariableType(i, tempParameters))

                End If
            Next

            ' An Unset relation matches no case, so only the left-hand side is returned, without
            ' B.
            Select Case ConstrainedTo
                Case ConstraintTypes.Equal
                    s &= String.Format(" = {0}", B.ToString)
                Case ConstraintTypes.GreaterThanOrEqualTo
                    s &= String.Format(" {1} {0}", B.ToString, "≥"c)
                Case ConstraintTypes.LessThanOrEqualTo
                    s &= String.Format(" {1} {0}", B.ToString, "≤"c)
            End Select
            Return s
        End Function

        ''' <summary>
        ''' Returns a row in a table-like string format
        ''' </summary>
        Public Overrides Function ToStringDraw() As String
            Return ToStringNoBrackets()
        End Function

        ''' <summary>
        ''' Same as ToStringEquation
        ''' </summary>
        Public Overrides Function ToStringShortEquation() As String
            Return ToStringEquation()
        End Function

        Public Overrides Function ToStringSolution() As String
            Return ToStringNoBrackets()
        End Function

        Public Overrides Sub InsertElement(value As LFraction, index As Integer, type As VariableTypes)
            If index < 0 Then
                ' A negative index appends. Values and Variables are changed together so that
                ' index i in both still refers to the same variable.
                ARow.Values.Add(value.Clone)
                Variables.Add(type)
            Else
                ARow.Values.Insert(index, value.Clone)
                Variables.Insert(index, type)
            End If

        End Sub
        Public Overrides Sub AddElement(value As LFraction, type As VariableTypes)
            ' The value is cloned so that the caller's fraction is not shared with this row.
            ARow.Values.Add(value.Clone)
            Variables.Add(type)
        End Sub

        Public Overrides Sub RemoveElement(index As Integer)
            ' Removes the coefficient and its variable type at the same index, which keeps the two
            ' lists the same length.
            ARow.Values.RemoveAt(index)
            Variables.RemoveAt(index)
        End Sub

        ''' <summary>
        ''' Returns whether or not a row contains only 1 variable.
        ''' </summary>
        ''' <param name="varIndex">Set to the index of the variable, if true is returned, else = -1.</param>
        Public Function IsSingleVariableConstraint(Optional ByRef varIndex As Integer = -1) As Boolean
            ' varFound starts False, so the first nonzero coefficient is recorded and a second one
            ' ends the search.
            Dim varFound As Boolean
            For i As Integer = 0 To ARow.Values.Count - 1
                ' Zero coefficients are skipped, so [0, 5, 0] gives True with varIndex = 1, while
                ' [1, 0, 2] gives False with varIndex = -1.
                If ARow.Values.Item(i) = 0 Then
                    Continue For
                ElseIf varFound = False Then
                    varIndex = i
                    varFound = True
                Else
                    varIndex = -1
                    Return False
                End If
            Next
            ' Also reached when every coefficient is zero; True is then returned and varIndex
            ' keeps whatever value the caller passed in.
            Return True
        End Function
#End Region

#Region "Operators"
        ' -b if b < 0 then b * (-1)
        Public Shared Operator *(a As Integer, b As LpRow) As LpRow
            ' Multiplying an inequality by a negative number reverses it, e.g. -1 * (x + y ≤ 4)
            ' gives -x - y ≥ -4. Equal and Unset rows keep their relation, and a factor of zero
            ' keeps the relation as well.
            If a < 0 Then
                If b.ConstrainedTo = ConstraintTypes.GreaterThanOrEqualTo Then
                    Return New LpRow(a * b.ARow, a * b.B, ConstraintTypes.LessThanOrEqualTo, b.Variables.ToArray, b._FractionFormat, b._MatrixElementFormat)
                ElseIf b.ConstrainedTo = ConstraintTypes.LessThanOrEqualTo Then
                    Return New LpRow(a * b.ARow, a * b.B, ConstraintTypes.GreaterThanOrEqualTo, b.Variables.ToArray, b._FractionFormat, b._MatrixElementFormat)
                End If
            End If
            Return New LpRow(a * b.ARow, a * b.B, b.ConstrainedTo, b.Variables.ToArray, b._FractionFormat, b._MatrixElementFormat)
        End Operator

        Public Shared Operator *(a As LpRow, b As Integer) As LpRow
            ' Delegates to the Integer-first form so the sign flip is handled in one place.
            Return b * a
        End Operator
        Public Shared Operator *(a As UInteger, b As LpRow) As LpRow
            ' An unsigned factor can never be negative, so the relation is kept. The factor is
            ' widened to Long so that it can multiply the LFraction B.
            Return New LpRow(a * b.ARow, CLng(a) * b.B, b.ConstrainedTo, b.Variables.ToArray, b._FractionFormat, b._MatrixElementFormat)
        End Operator

        Public Shared Operator *(a As LpRow, b As UInteger) As LpRow
            Return b * a
        End Operator

        Public Shared Operator *(a As Long, b As LpRow) As LpRow
            ' Same flip rule as the Integer case, for Long factors.
            If a < 0 Then
                If b.ConstrainedTo = ConstraintTypes.GreaterThanOrEqualTo Then
                    Return New LpRow(a * b.ARow, a * b.B, ConstraintTypes.LessThanOrEqualTo, b.Variables.ToArray, b._FractionFormat, b._MatrixElementFormat)
                ElseIf b.ConstrainedTo = ConstraintTypes.LessThanOrEqualTo Then
                    Return New LpRow(a * b.ARow, a * b.B, ConstraintTypes.GreaterThanOrEqualTo, b.Variables.ToArray, b._FractionFormat, b._MatrixElementFormat)
                End If
            End If

            Return New LpRow(a * b.ARow, a * b.B, b.ConstrainedTo, b.Variables.ToArray, b._FractionFormat, b._MatrixElementFormat)
        End Operator

        Public Shared Operator *(a As LpRow, b As Long) As LpRow
            Return b * a
        End Operator
        Public Shared Operator *(a As LFraction, b As LpRow) As LpRow
            ' Same flip rule for fractional factors, e.g. (-1/2) * (2x ≥ 6) gives -x ≤ -3.
            If a < 0 Then
                If b.ConstrainedTo = ConstraintTypes.GreaterThanOrEqualTo Then
                    Return New LpRow(a * b.ARow, a * b.B, ConstraintTypes.LessThanOrEqualTo, b.Variables.ToArray, b._FractionFormat, b._MatrixElementFormat)
                ElseIf b.ConstrainedTo = ConstraintTypes.LessThanOrEqualTo Then
                    Return New LpRow(a * b.ARow, a * b.B, ConstraintTypes.GreaterThanOrEqualTo, b.Variables.ToArray, b._FractionFormat, b._MatrixElementFormat)
                End If
            End If

            Return New LpRow(a * b.ARow, a * b.B, b.ConstrainedTo, b.Variables.ToArray, b._FractionFormat, b._MatrixElementFormat)
        End Operator

        Public Shared Operator *(a As LpRow, b As LFraction) As LpRow
            Return b * a
        End Operator
        Public Shared Operator /(a As LpRow, b As Integer) As LpRow
            ' Dividing by a negative number reverses ≤ and ≥ just as multiplying does, e.g. (2x ≤
            ' 8) / -2 gives -x ≥ -4.
            If b < 0 Then
                If a.ConstrainedTo = ConstraintTypes.GreaterThanOrEqualTo Then
                    Return New LpRow(a.ARow / b, a.B / b, ConstraintTypes.LessThanOrEqualTo, a.Variables.ToArray, a._FractionFormat, a._MatrixElementFormat)
                ElseIf a.ConstrainedTo = ConstraintTypes.LessThanOrEqualTo Then
                    Return New LpRow(a.ARow / b, a.B / b, ConstraintTypes.GreaterThanOrEqualTo, a.Variables.ToArray, a._FractionFormat, a._MatrixElementFormat)
                End If
            End If

            Return New LpRow(a.ARow / b, a.B / b, a.ConstrainedTo, a.Variables.ToArray, a._FractionFormat, a._MatrixElementFormat)
        End Operator

        Public Shared Operator /(a As LpRow, b As UInteger) As LpRow
            ' An unsigned divisor is never negative, so the relation is kept; it is widened to
            ' Long only for the division of B.
            Return New LpRow(a.ARow / b, a.B / CLng(b), a.ConstrainedTo, a.Variables.ToArray, a._FractionFormat, a._MatrixElementFormat)
        End Operator
        Public Shared Operator /(a As LpRow, b As Long) As LpRow
            ' Same flip rule as the Integer divisor, for Long divisors.
            If b < 0 Then
                If a.ConstrainedTo = ConstraintTypes.GreaterThanOrEqualTo Then
                    Return New LpRow(a.ARow / b, a.B / b, ConstraintTypes.LessThanOrEqualTo, a.Variables.ToArray, a._FractionFormat, a._MatrixElementFormat)
                ElseIf a.ConstrainedTo = ConstraintTypes.LessThanOrEqualTo Then
                    Return New LpRow(a.ARow / b, a.B / b, ConstraintTypes.GreaterThanOrEqualTo, a.Variables.ToArray, a._FractionFormat, a._MatrixElementFormat)
                End If
            End If

            Return New LpRow(a.ARow / b, a.B / b, a.ConstrainedTo, a.Variables.ToArray, a._FractionFormat, a._MatrixElementFormat)
        End Operator

        Public Shared Operator /(a As LpRow, b As LFraction) As LpRow
            ' Same flip rule for fractional divisors.
            If b < 0 Then
                If a.ConstrainedTo = ConstraintTypes.GreaterThanOrEqualTo Then
                    Return New LpRow(a.ARow / b, a.B / b, ConstraintTypes.LessThanOrEqualTo, a.Variables.ToArray, a._FractionFormat, a._MatrixElementFormat)
                ElseIf a.ConstrainedTo = ConstraintTypes.LessThanOrEqualTo Then
                    Return New LpRow(a.ARow / b, a.B / b, ConstraintTypes.GreaterThanOrEqualTo, a.Variables.ToArray, a._FractionFormat, a._MatrixElementFormat)
                End If
            End If

            Return New LpRow(a.ARow / b, a.B / b, a.ConstrainedTo, a.Variables.ToArray, a._FractionFormat, a._MatrixElementFormat)
        End Operator

        Public Shared Operator -(a As LpRow, b As LpRow) As LpRow
            ' Subtracting two inequalities is only allowed when both use the same relation;
            ' otherwise ArgumentException is thrown. The result takes a's variable types and
            ' formats.
            If a.ConstrainedTo <> b.ConstrainedTo Then Throw New ArgumentException("Both rows need to have the same (in-)equality constaints.")
            Return New LpRow(a.ARow - b.ARow, a.B - b.B, a.ConstrainedTo, a.Variables.ToArray, a._FractionFormat, a._MatrixElementFormat)
        End Operator

        Public Shared Operator +(a As LpRow, b As LpRow) As LpRow
            ' Adding requires matching relations, e.g. (x ≤ 2) + (y ≤ 3) gives x + y ≤ 5. Mixed ≤
            ' and ≥ rows throw ArgumentException.
            If a.ConstrainedTo <> b.ConstrainedTo Then Throw New ArgumentException("Both rows need to have the same (in-)equality constaints.")
            Return New LpRow(a.ARow + b.ARow, a.B + b.B, a.ConstrainedTo, a.Variables.ToArray, a._FractionFormat, a._MatrixElementFormat)
        End Operator
        Public Shared Operator -(a As LpRow) As LpRow
            ' Implemented as multiplication by -1, so negating a ≤ row yields a ≥ row.
            Return -1 * a
        End Operator

        Public Shared Operator =(a As LpRow, b As LpRow) As Object
            ' Equality compares only coefficients, B and relation; variable types and formats are
            ' not compared, and the result is returned as a boxed Boolean.
            If a.ARow = b.ARow AndAlso a.B = b.B AndAlso a.ConstrainedTo = b.ConstrainedTo Then Return True Else Return False
        End Operator
        Public Shared Operator <>(a As LpRow, b As LpRow) As Object
            Return Not a = b
        End Operator

#End Region


    End Class


    ''' <summary>
    ''' Creates an instance to hold the information regarding a certain state of the linear program.
    ''' </summary>
    ''' <remarks>If other information is required/wanted this class needs to be extended.</remarks>
    Public Class LpState

        ''' <summary>
        ''' Set only by the cut constructor; in a pivot-step state it stays Nothing.
        ''' </summary>
        Private ReadOnly _cut As LpRow

#Region "Properties"
        ''' <summary>
        ''' Describes the phase the linear program was in.
        ''' </summary>
        Public ReadOnly Property Phase As LinearProgramPhases

        ''' <summary>
        ''' Describes the number of the iteration.
        ''' </summary>
        Public ReadOnly Property Iteration As UInteger

        ''' <summary>
        ''' The state of the Linear Program (as a clone).
        ''' </summary>
        Public ReadOnly Property Tableau As LinearProgram

        ''' <summary>
        ''' Describes a Pivot Result
        ''' </summary>
        Public ReadOnly Property Pivot As Nullable(Of Structs.PivotResult)

        ''' <summary>
        ''' Describes a gomory cut
        ''' </summary>
        Public ReadOnly Property GomoryCut As LpRow
            Get
                Return _cut
            End Get
        End Property

        ''' <summary>
        ''' Stays -1 unless the cut constructor sets it, so -1 marks a state that carries no cut.
        ''' </summary>
        Public ReadOnly Property CutRowIndex As Integer = -1
#End Region


#Region "Constructor"
        ''' <summary> States are immutable, but the LP may be editted, this is why a clone of the LP is stored.</summary>
        Public Sub New(ByVal p As LinearProgramPhases, ByVal i As UInteger, ByRef lp As LinearProgram, Optional pi As Nullable(Of Structs.PivotResult) = Nothing)
            ' The program is cloned here so the snapshot stays fixed even if the caller keeps
            ' pivoting lp; Pivot may be Nothing for states that record no pivot.
            _Phase = p
            _Iteration = i
            _Tableau = lp.Clone
            _Pivot = pi
        End Sub

        Public Sub New(ByVal p As LinearProgramPhases, ByVal i As UInteger, ByRef lp As LinearProgram, ByRef cut As LpRow, ByVal rowIndex As UInteger)
            _Phase = p
            _Iteration = i
            ' A cut state clones both the program and the cut row; Pivot is left unset. The
            ' unsigned rowIndex is stored as an Integer.
            _Tableau = lp.Clone
            _cut = cut.Clone
            _CutRowIndex = rowIndex
        End Sub
#End Region

#Region "Methods"
        Public Function ToStringComplete() As String
            Dim tempString As String = String.Empty

            ' Feasible and infeasible end states print only a one-line verdict; the tableau is not
            ' printed for them.
            If (Phase = LinearProgramPhases.SolutionFeasible OrElse Phase = LinearProgramPhases.GomoryCutFeasible) Then
                tempString &= String.Format("Feasible solution after {0} iterations.", Iteration)
                tempString &= vbNewLine
            ElseIf (Phase = LinearProgramPhases.SolutionInfeasible OrElse Phase = LinearProgramPhases.GomoryCutInfeasible) Then
                tempString &= String.Format("The linear program is infeasible.")
                tempString &= vbNewLine

            ElseIf Phase = LinearProgramPhases.GomoryCut Then

                ' A cut state reports the row index and the cut, then returns early, so the
                ' solution line at the end is never added for it.
                tempString &= String.Format("Created a Gomory Cut for row: {0}", _CutRowIndex)
                tempString &= vbNewLine

                If _cut IsNot Nothing Then
                    tempString &= _cut.ToString
                    tempString &= vbNewLine
                End If

                Return tempString
            Else

                ' Any other phase prints the phase, the iteration, the pivot when one was
                ' recorded, and the full tableau.
                tempString &= String.Format("Phase: {0} -- Iteration: {1}", Phase.ToString, Iteration)
                tempString &= vbNewLine

                If Pivot IsNot Nothing Then
                    tempString &= String.Format("{0} enters, {1} leaves:", Pivot.Value.EnteringVariable, Pivot.Value.LeavingVariable)
                    tempString &= vbNewLine
                End If

                tempString &= _Tableau.ToString
                tempString &= vbNewLine

            End If

            ' The solution line is added only when the cloned program holds both a solution and an
            ' optimal value.
            If Tableau.Solution IsNot Nothing AndAlso Tableau.OptimalValue IsNot Nothing Then
                tempString &= String.Format("{0} -- z={1}", Tableau.Solution.ToString, Tableau.OptimalValue)
                tempString &= vbNewLine
            End If
            Return tempString
        End Function

        Public Overrides Function ToString() As String
            ' Short label in the form "iteration - phase", e.g. "3 - GomoryCut".
            Return String.Format("{0} - {1}", _Iteration, _Phase.ToString)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Creates an instance to store the states of a linear program
    ''' </summary>
    Public Class LpStateList

#Region "Properties"
        ''' <summary>
        ''' What states were reached.
        ''' </summary>
        Public ReadOnly Property States As List(Of LpState)
#End Region

#Region "Constructor"
        Public Sub New()
            ' The list is created once here and never replaced; callers add to it only through
            ' Add.
            _States = New List(Of LpState)
        End Sub
#End Region

#Region "Methods"
        Public Function Count() As UInteger
            ' The Integer count is returned as UInteger.
            Return _States.Count
        End Function

        Public Sub Add(ByRef s As LpState)
            ' Nothing is silently ignored, so Count reflects only real states.
            If s IsNot Nothing Then _States.Add(s)
        End Sub

        Public Function ToStringComplete() As String
            Dim tempString As String = String.Empty
            For Each s As LpState In _States
                ' Each state's report is followed by an extra line break, which leaves a blank
                ' line between consecutive states.
                tempString &= s.ToStringComplete()
                tempString &= vbNewLine
            Next
            Return tempString
        End Function
        Public Overrides Function ToString() As String
            ' Summary only, e.g. "5 states"; use ToStringComplete for the full history.
            Return String.Format("{0} states", _States.Count)
        End Function
#End Region


    End Class

End Namespace
