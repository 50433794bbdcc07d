' Holds a linear program as a working objective row, a list of ordinary constraint rows, a
' separate list of non-negativity rows and a reduced-cost row, and supports the steps that turn it
' into a tableau the simplex method can use. Constructors clone every input row, sort
' non-negativity rows away from the rest and seed the reduced-cost row from the objective, negated
' for maximization. Column operations such as adding slack or artificial columns, removing columns
' and splitting free variables edit every row together, so all rows keep one length. Once the rows
' form a canonical, standard-form tableau, CreateSolution or CreateSolutionToOriginal reads the
' basic variables from the unit columns and the optimal value from the reduced-cost row plus the
' objective's constants.
Imports Talmedor.Math.Fractions
Imports Talmedor.Math.Fractions.Enums
Imports Talmedor.Math.LinearAlgebra
Imports Talmedor.Math.LinearAlgebra.Enums
Imports Talmedor.Math.LinearAlgebra.Structs
Imports Talmedor.Math.Optimization.Enums

Namespace Math.Optimization
    ''' <summary>
    ''' Inherits the _FractionFormat and _MatrixFormat fields from MatrixBase; the format setters
    ''' below push them into every owned row and record them for rows created later.
    ''' </summary>
    Public Class LinearProgram
        Inherits MatrixBase

        ''' <summary>
        ''' Ordinary constraints only; rows flagged as non-negativity constraints go to the next
        ''' list. Their order is the row order of A and B, which MoveConstraintRow and
        ''' SortRowsToCanonical rearrange.
        ''' </summary>
        Private ReadOnly _constraints As New List(Of LpRow)
        ''' <summary>
        ''' A column counts as sign-restricted when some row here has a 1 in it (see
        ''' GetNoNonNegativityVariables). The form checks compare the number of rows here with the
        ''' objective length.
        ''' </summary>
        Private ReadOnly _nonNegativityConstraints As New List(Of LpRow)

        ''' <summary>
        ''' Keeps the objective as given, constants included; its type and ConstantValue set the
        ''' sign and offset of the optimal value, and its length minus its constants is the number
        ''' of original variables.
        ''' </summary>
        Private _originalObjectiveFunction As ObjectiveRow
        ''' <summary>
        ''' Working copy with the constants removed, so its length matches the constraint rows; the
        ''' reference never changes, but column operations edit its contents in place.
        ''' </summary>
        Private ReadOnly _objectiveFunction As ObjectiveRow
        ''' <summary>
        ''' Reduced-cost row of the tableau; its Solution entry is read as the objective value when
        ''' a solution is created.
        ''' </summary>
        Private _reducedCostCoefficients As RccRow
        ''' <summary>
        ''' Nothing until CreateSolution or CreateSolutionToOriginal succeeds, and set back to
        ''' Nothing when the program is not both canonical and in standard form.
        ''' </summary>
        Private _solution As SolutionRow
        ''' <summary>
        ''' Objective value of the created solution with the constants added back; Nothing while
        ''' there is no solution.
        ''' </summary>
        Private _optimalValue As LFraction


        ''' <summary>
        ''' Goes through the full constructor, which clones every row again, so the copy shares no
        ''' row objects with this instance. The working objective holds no constants, so the copy
        ''' takes a clone of this instance's original objective.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Dim copy As New LinearProgram(_objectiveFunction, _constraints, _reducedCostCoefficients, _
                                             _nonNegativityConstraints, _solution, _optimalValue, _FractionFormat, _MatrixFormat)
            copy._originalObjectiveFunction = _originalObjectiveFunction.Clone()
            Return copy
        End Function

        ''' <summary>
        ''' Returns the live list, so changes made through it bypass the length check in
        ''' AddConstraint.
        ''' </summary>
        Public ReadOnly Property Constraints As List(Of LpRow)
            Get
                Return _constraints
            End Get
        End Property

        Public ReadOnly Property NonNegativityConstraints As List(Of LpRow)
            Get
                Return _nonNegativityConstraints
            End Get
        End Property

        Public ReadOnly Property ObjectiveFunction As ObjectiveRow
            Get
                Return _objectiveFunction
            End Get
        End Property
        Public Property ReducedCostCoefficients As RccRow
            Get
                Return _reducedCostCoefficients
            End Get
            Set(value As RccRow)
                If _reducedCostCoefficients <> value Then
                    _reducedCostCoefficients = value
                Else
                    Exit Property
                End If
            End Set
        End Property

        Public Property Solution As SolutionRow
            Get
                Return _solution
            End Get
            Set(value As SolutionRow)
                If _solution = value Then
                    Exit Property
                End If

                _solution = value
            End Set
        End Property
        Public Property OptimalValue As LFraction
            Get
                Return _optimalValue
            End Get
            Set(value As LFraction)
                If _optimalValue = value Then
                    Exit Property
                End If

                _optimalValue = value
            End Set
        End Property

        Public ReadOnly Property SolutionStr As String
            Get
                ' Nothing here means no solution was built: either none was requested yet, or the
                ' tableau failed the canonical and standard-form check.
                If _solution Is Nothing Then Return "Infeasible"
                Return _solution.ToString
            End Get
        End Property

        ''' <summary>
        ''' Builds a fresh matrix on every access from clones of the constraint rows, so editing the
        ''' result never changes the program; loops that read A once per pass rebuild it on each
        ''' pass.
        ''' </summary>
        Public ReadOnly Property A As Matrix
            Get
                If _constraints Is Nothing Then Return Nothing
                Dim m As New Matrix
                For Each lp As LpRow In _constraints
                    m.AddRow(lp.ARow.Clone, -1)
                Next

                ' Constructors need at least one constraint, but RemoveConstraint can empty the
                ' list, and then this yields Nothing instead of an empty matrix.
                If m.Rows.Count = 0 Then
                    Return Nothing
                End If

                ' Formats come from the first row; the format setters keep all rows on the same
                ' formats.
                m.FractionFormat = _constraints(0).ARow.FractionFormat
                m.MatrixFormat = _constraints(0).ARow.MatrixElementFormat
                Return m
            End Get
        End Property
        ''' <summary>
        ''' Right-hand sides in constraint order, so B.Values(r) pairs with row r of A.
        ''' </summary>
        Public ReadOnly Property B As Column
            Get
                If _constraints Is Nothing Then Return Nothing
                Dim c As New Column(0UI)
                For Each lp As LpRow In _constraints
                    c.Values.Add(lp.B)
                Next

                If c.Values.Count = 0 Then
                    Return Nothing
                End If

                c.FractionFormat = _constraints(0).ARow.FractionFormat
                c.MatrixElementFormat = _constraints(0).ARow.MatrixElementFormat
                Return c
            End Get
        End Property
        Public ReadOnly Property IsCanonical As Boolean
            Get
                Return IsCanonicalInternal()
            End Get
        End Property
        Public ReadOnly Property IsSlackForm As Boolean
            Get
                Return IsSlackFormInternal()
            End Get
        End Property
        Public ReadOnly Property IsStandardForm As Boolean
            Get
                Return IsStandardFormInternal()
            End Get
        End Property
        Public ReadOnly Property IsNegativeB As Boolean
            Get
                Return IsBNegative()
            End Get
        End Property
        Public ReadOnly Property IsArtificialProblem As Boolean
            Get
                Return IsArtificialProblemInternal()
            End Get
        End Property
        Public ReadOnly Property AreArtificialVariablesZero As Boolean
            Get
                Return AreArtificialVariablesZeroInternal()
            End Get
        End Property

#Region "Constructors"
        ''' <summary>
        ''' Core constructor. Every other constructor builds on it except the one that takes nnRows
        ''' as its third argument. Inputs are cloned and never kept.
        ''' </summary>
        Public Sub New(ByRef objFunction As ObjectiveRow, ByRef lpRows As List(Of LpRow))
            If objFunction Is Nothing Then Throw New ArgumentNullException("objFunction", String.Format("The objective function cannot be Nothing."))
            If lpRows Is Nothing Then Throw New ArgumentNullException("lpRows", String.Format("The lpRows list cannot be Nothing."))

            Dim mA As Int32

            ' All constraint rows must have the same length; the first row sets that length, and
            ' an empty list is rejected.
            If lpRows.Count > 0 Then
                mA = lpRows(0).ARow.M
                For Each constraintRow In lpRows
                    If constraintRow.ARow.M <> mA Then Throw New ArgumentException(String.Format("The lpRows list contains different sized rows: {0} and {1}", constraintRow.ARow.M.ToString(), mA.ToString()))
                Next
            Else
                Throw New ArgumentException("The linear program needs atleast one constraint.", "lpRows")
            End If

            ' Constant terms in the objective are not variables. For example, an objective of
            ' length 4 with 1 constant needs constraint rows of length 3.
            If mA <> objFunction.ObjectiveFunction.M - objFunction.ConstantsCount Then Throw New ArgumentException(String.Format("The lpRows and objective function have different sizes: {0} and {1}", mA.ToString, objFunction.ObjectiveFunction.M.ToString))

            ' The original is cloned before the constants are stripped, so it still has them when
            ' CreateSolution adds ConstantValue back.
            _objectiveFunction = objFunction.Clone()
            _originalObjectiveFunction = _objectiveFunction.Clone()

            If _objectiveFunction.ContainsConstants Then
                _objectiveFunction.RemoveConstants()
            End If

            ' Non-negativity rows passed among the constraints are moved to their own list.
            For Each lp In lpRows
                If Not lp.IsNonNegativityConstraint Then
                    _constraints.Add(lp.Clone())
                Else
                    _nonNegativityConstraints.Add(lp.Clone())
                End If
            Next

            ' The reduced-cost row starts as the cost vector for minimization and its negation for
            ' maximization, with an objective value of 0; for example, maximize 3x + 2y gives (-3,
            ' -2 | 0).
            If _objectiveFunction.ObjectiveType = ObjectiveTypes.Minimization Then
                _reducedCostCoefficients = New RccRow(_objectiveFunction.ObjectiveFunction, New LFraction(0))
            Else
                _reducedCostCoefficients = New RccRow(-_objectiveFunction.ObjectiveFunction, New LFraction(0))
            End If

            ' Pushes the inherited current formats into the new rows; the overloads below then
            ' apply the formats the caller asked for.
            SetFractionFormat(_FractionFormat)
            SetMatrixToStringFormat(_MatrixFormat)
        End Sub
        Public Sub New(ByRef objFunction As ObjectiveRow, ByRef lpRows As List(Of LpRow), ByVal fillNonNegativity As Boolean)
            Me.New(objFunction, lpRows)
            ' Adds one row x_i >= 0 for each column of A, after any non-negativity rows taken from
            ' lpRows.
            If fillNonNegativity Then CreateNonNegativityConstraints()
        End Sub
        Public Sub New(ByRef objFunction As ObjectiveRow, ByRef lpRows As List(Of LpRow), ByVal fractionFormat As FractionFormats, ByVal matrixFormat As MatrixFormats, Optional ByVal fillNonNegativity As Boolean = False)
            Me.New(objFunction, lpRows, fillNonNegativity)

            SetFractionFormat(fractionFormat)
            SetMatrixToStringFormat(matrixFormat)
        End Sub
        ''' <summary>
        ''' Keeps only the rows of nnRows flagged as non-negativity, and replaces the seeded
        ''' reduced-cost row with a clone of rcc, so a tableau in the middle of a solve can be
        ''' rebuilt.
        ''' </summary>
        Public Sub New(ByRef objFunction As ObjectiveRow, ByRef lpRows As List(Of LpRow), ByRef rcc As RccRow, ByRef nnRows As List(Of LpRow), ByVal fractionFormat As FractionFormats, ByVal matrixFormat As MatrixFormats)
            Me.New(objFunction, lpRows)

            For Each lp In nnRows
                If lp.IsNonNegativityConstraint Then
                    _nonNegativityConstraints.Add(lp.Clone())
                End If
            Next

            _reducedCostCoefficients = rcc.Clone
            SetFractionFormat(fractionFormat)
            SetMatrixToStringFormat(matrixFormat)
        End Sub
        ''' <summary>
        ''' Standalone constructor that repeats the core checks and also requires all nnRows to
        ''' share one length. Rows from both lists are sorted by their flag, so a non-negativity row
        ''' in lpRows or an ordinary row in nnRows still lands in the matching list.
        ''' </summary>
        Public Sub New(ByRef objFunction As ObjectiveRow, ByRef lpRows As List(Of LpRow), ByRef nnRows As List(Of LpRow), Optional fractionFormat As FractionFormats = FractionFormats.IntegerFraction, Optional matrixFormat As MatrixFormats = MatrixFormats.Equation)
            If objFunction Is Nothing Then Throw New ArgumentNullException("objFunction", String.Format("The objective function cannot be Nothing."))
            If lpRows Is Nothing Then Throw New ArgumentNullException("lpRows", String.Format("The lpRows list cannot be Nothing."))
            If nnRows Is Nothing Then Throw New ArgumentNullException("nnRows", String.Format("The nnRows list cannot be Nothing."))

            Dim mA As Int32

            If lpRows.Count > 0 Then
                mA = lpRows(0).ARow.M
                For Each constraintRow In lpRows
                    If constraintRow.ARow.M <> mA Then Throw New ArgumentException(String.Format("The lpRows list contains different sized rows: {0} and {1}", constraintRow.ARow.M.ToString(), mA.ToString()))
                Next
            Else
                Throw New ArgumentException("The linear program needs atleast one constraint.", "lpRows")
            End If

            Dim mNn As UInt32
            If nnRows.Count > 0 Then
                mNn = nnRows(0).ARow.M
                For Each nnRow In nnRows
                    If nnRow.ARow.M <> mNn Then Throw New ArgumentException(String.Format("The non- negativity constraint list contains different sized rows: {0} and {1}", nnRow.ARow.M.ToString(), mNn.ToString()))
                Next
            End If

            If mA <> objFunction.ObjectiveFunction.M - objFunction.ConstantsCount Then Throw New ArgumentException(String.Format("The lpRows and objective function have different sizes: {0} and {1}", mA.ToString, objFunction.ObjectiveFunction.M.ToString))

            _objectiveFunction = objFunction.Clone()
            _originalObjectiveFunction = _objectiveFunction.Clone()

            If _objectiveFunction.ContainsConstants Then
                _objectiveFunction.RemoveConstants()
            End If

            For Each lp In lpRows
                If Not lp.IsNonNegativityConstraint Then
                    _constraints.Add(lp.Clone())
                Else
                    _nonNegativityConstraints.Add(lp.Clone())
                End If
            Next

            For Each nnlp In nnRows
                If Not nnlp.IsNonNegativityConstraint Then
                    _constraints.Add(nnlp.Clone())
                Else
                    _nonNegativityConstraints.Add(nnlp.Clone())
                End If
            Next

            If _objectiveFunction.ObjectiveType = ObjectiveTypes.Minimization Then
                _reducedCostCoefficients = New RccRow(_objectiveFunction.ObjectiveFunction, New LFraction(0))
            Else
                _reducedCostCoefficients = New RccRow(-_objectiveFunction.ObjectiveFunction, New LFraction(0))
            End If

            SetFractionFormat(fractionFormat)
            SetMatrixToStringFormat(matrixFormat)
        End Sub
        ''' <summary>
        ''' Used by Clone; also restores the solution and optimal value, either of which may be
        ''' Nothing and then stays unset.
        ''' </summary>
        Public Sub New(ByRef objFunction As ObjectiveRow, ByRef lpRows As List(Of LpRow), ByRef rcc As RccRow, ByRef nnRows As List(Of LpRow), ByRef solRow As SolutionRow, ByRef optimal As LFraction, ByVal fractionFormat As FractionFormats, ByVal matrixFormat As MatrixFormats)
            Me.New(objFunction, lpRows)

            For Each lp In nnRows
                If lp.IsNonNegativityConstraint Then
                    _nonNegativityConstraints.Add(lp.Clone())
                End If
            Next

            _reducedCostCoefficients = rcc.Clone
            If solRow IsNot Nothing Then _solution = solRow.Clone
            If optimal IsNot Nothing Then _optimalValue = optimal.Clone

            SetFractionFormat(fractionFormat)
            SetMatrixToStringFormat(matrixFormat)
        End Sub
#End Region

#Region "Sub"
        ''' <summary>
        ''' Each new row is a unit row for one column with a zero right-hand side and &gt;=, meaning
        ''' x_i &gt;= 0; the rows are appended after any that already exist.
        ''' </summary>
        Private Sub CreateNonNegativityConstraints()
            For i As Int64 = 0 To A.M - 1
                _nonNegativityConstraints.Add(New LpRow(New Row(A.M, i, _FractionFormat, _MatrixFormat), New LFraction(0, _FractionFormat), ConstraintTypes.GreaterThanOrEqualTo))
            Next
        End Sub
        ''' <summary>
        ''' Moves one constraint to position moveTo and shifts the rows in between by one place;
        ''' both indexes must name existing rows.
        ''' </summary>
        Public Sub MoveConstraintRow(ByVal index As UInt32, ByVal moveTo As UInt32)
            If index > _constraints.Count - 1 Then
                Throw New ArgumentException(String.Format("Index out of bounds; '{0}' vs max '{1}'.", index.ToString(), (_constraints.Count - 1).ToString()))
            ElseIf moveTo > _constraints.Count - 1 Then
                Throw New ArgumentException(String.Format("Index out of bounds; '{0}' vs max '{1}'.", moveTo.ToString(), (_constraints.Count - 1).ToString()))
            End If

            If index = moveTo Then Return

            ' Moving down: the copy is inserted after the target, so the source index is unchanged
            ' by the insert. Example: rows [r0,r1,r2,r3], index 1, moveTo 3 gives
            ' [r0,r1,r2,r3,r1], and removing index 1 leaves [r0,r2,r3,r1].
            If index < moveTo Then
                _constraints.Insert(moveTo + 1, _constraints(index))
                _constraints.RemoveAt(index)
            ElseIf index > moveTo Then
                ' Moving up: inserting at moveTo pushes the source one place right, hence
                ' RemoveAt(index + 1). Example: [r0,r1,r2], index 2, moveTo 0 gives [r2,r0,r1,r2]
                ' and then [r2,r0,r1].
                _constraints.Insert(moveTo, _constraints(index))
                _constraints.RemoveAt(index + 1)
            End If
        End Sub
#End Region

#Region "Functions"

        ''' <summary>
        ''' True when every constraint row r has some column of A that is a unit vector with its 1
        ''' in row r, so an identity sub-matrix exists with its columns anywhere. Example: rows (1,
        ''' 2, 0) and (0, 3, 1) pass through columns 0 and 2.
        ''' </summary>
        Private Function IsCanonicalInternal() As Boolean

            For r As Int32 = 0 To _constraints.Count - 1
                Dim indexer As Int32 = -1
                Dim ok As Boolean = False
                For c As Int64 = 0 To A.M - 1
                    ' IsNaturalBasis reports through indexer the row that holds the 1; unit
                    ' columns for other rows are skipped.
                    If Not A.Columns(c).IsNaturalBasis(indexer) OrElse indexer <> r Then Continue For
                    ok = True
                    Exit For
                Next
                If Not ok Then Return False
            Next

            Return True
        End Function
        ''' <summary>
        ''' Needs one non-negativity row per objective column and every constraint written as &lt;=.
        ''' </summary>
        Private Function IsSlackFormInternal() As Boolean
            If _objectiveFunction.ObjectiveFunction.M <> _nonNegativityConstraints.Count Then
                Return False
            End If

            For Each lp In _constraints
                If lp.ConstrainedTo <> ConstraintTypes.LessThanOrEqualTo Then
                    Return False
                End If
            Next

            Return True
        End Function
        ''' <summary>
        ''' Same count check as IsSlackFormInternal, but every constraint must be an equality;
        ''' CreateSolution requires this.
        ''' </summary>
        Private Function IsStandardFormInternal() As Boolean
            If _objectiveFunction.ObjectiveFunction.M <> _nonNegativityConstraints.Count Then
                Return False
            End If

            For Each lp In _constraints
                If lp.ConstrainedTo <> ConstraintTypes.Equal Then
                    Return False
                End If
            Next

            Return True
        End Function
        Private Function IsBNegative() As Boolean

            For Each bValue As LFraction In B.Values
                If bValue < 0 Then Return True
            Next

            Return False
        End Function
        ''' <summary>
        ''' A single column marked artificial is enough; UpdateReducedCostCoefficientsRow uses this
        ''' to choose the phase-one costs.
        ''' </summary>
        Private Function IsArtificialProblemInternal() As Boolean

            For Each v In _objectiveFunction.Variables
                If v = VariableTypes.Artificial Then Return True
            Next

            Return False
        End Function
        ''' <summary>
        ''' Returns False only when an artificial column is a unit vector whose row has a non-zero
        ''' right-hand side, that is, when an artificial variable is basic at a non-zero value.
        ''' Artificial columns that are not unit vectors are ignored.
        ''' </summary>
        Private Function AreArtificialVariablesZeroInternal() As Boolean
            Dim rInd As Int32 = -1
            For i As Int32 = 0 To _objectiveFunction.Variables.Count - 1
                If _objectiveFunction.Variables(i) <> VariableTypes.Artificial OrElse Not A.Columns(i).IsNaturalBasis(rInd) OrElse _constraints(rInd).B = 0 Then Continue For
                Return False
            Next

            Return True
        End Function

#End Region

#Region "Column stuff"
        'add and remove complete columns (with artificial, slack, etc. variables)
        Public Sub AddColumn(ByVal value As LFraction, ByVal index As UInt32, ByVal varType As VariableTypes)
            ' index names the constraint row that receives value, not a column; the new column
            ' always goes at the end and is zero in every other row.
            If index > _constraints.Count - 1 Then Throw New ArgumentOutOfRangeException("index")

            Dim val As LFraction = value.Clone
            val.Format = _FractionFormat
            For i As Int32 = 0 To _constraints.Count - 1
                If i = index Then
                    _constraints(i).AddElement(val, varType)
                Else
                    _constraints(i).AddElement(New LFraction(0, _FractionFormat), varType)
                End If
            Next

            ' The working objective gets a 1 for the new variable, and the reduced-cost and
            ' solution rows get a 0, so every row grows by one column together.
            _objectiveFunction.AddElement(New LFraction(1, _FractionFormat), varType)
            _reducedCostCoefficients.AddElement(New LFraction(0, _FractionFormat))
            If _solution IsNot Nothing Then _solution.AddElement(New LFraction(0, _FractionFormat), varType)

            ' Existing non-negativity rows gain a zero first. A row for the new column is then
            ' added; the objective has already grown, so M - 1 is the new column's index.
            For i As Int32 = 0 To _nonNegativityConstraints.Count - 1
                _nonNegativityConstraints(i).AddElement(New LFraction(0, _FractionFormat), varType)
            Next

            _nonNegativityConstraints.Add(New LpRow(New Row(_objectiveFunction.ObjectiveFunction.M, _objectiveFunction.ObjectiveFunction.M - 1, _FractionFormat, _MatrixFormat), New LFraction(0, _FractionFormat), ConstraintTypes.GreaterThanOrEqualTo, _objectiveFunction.Variables.ToArray))
        End Sub
        ''' <summary>
        ''' Works like the overload above but inserts at column cIndex and shifts later columns
        ''' right; cIndex must name an existing column.
        ''' </summary>
        Public Sub AddColumn(ByVal cIndex As UInt32, ByVal value As LFraction, ByVal index As UInt32, ByVal varType As VariableTypes)
            If index > _constraints.Count - 1 Then Throw New ArgumentOutOfRangeException("index")
            If cIndex > _objectiveFunction.ObjectiveFunction.M - 1 Then Throw New ArgumentOutOfRangeException("cIndex")

            Dim val As LFraction = value.Clone
            val.Format = _FractionFormat
            For i As Int32 = 0 To _constraints.Count - 1
                If i = index Then
                    _constraints(i).InsertElement(val, cIndex, varType)
                Else
                    _constraints(i).InsertElement(New LFraction(0, _FractionFormat), cIndex, varType)
                End If
            Next

            _objectiveFunction.InsertElement(New LFraction(1, _FractionFormat), cIndex, varType)
            _reducedCostCoefficients.InsertElement(New LFraction(0, _FractionFormat), cIndex)
            If _solution IsNot Nothing Then _solution.InsertElement(New LFraction(0, _FractionFormat), cIndex, varType)

            For i As Int32 = 0 To _nonNegativityConstraints.Count - 1
                _nonNegativityConstraints(i).InsertElement(New LFraction(0, _FractionFormat), cIndex, varType)
            Next

            ' The new column's non-negativity row goes to the end of the list, even though its
            ' column sits at cIndex.
            _nonNegativityConstraints.Add(New LpRow(New Row(_objectiveFunction.ObjectiveFunction.M, cIndex, _FractionFormat, _MatrixFormat), New LFraction(0, _FractionFormat), ConstraintTypes.GreaterThanOrEqualTo, _objectiveFunction.Variables.ToArray))
        End Sub

        ''' <summary>
        ''' Drops column index from every row. The non-negativity row that belonged to that column
        ''' becomes all zero and is removed below.
        ''' </summary>
        Public Sub RemoveColumn(ByVal index As UInt32)
            If index > _objectiveFunction.ObjectiveFunction.M - 1 Then Throw New ArgumentOutOfRangeException("index")

            For Each lp In _constraints
                lp.RemoveElement(index)
            Next

            For Each nnlp In _nonNegativityConstraints
                nnlp.RemoveElement(index)
            Next

            _objectiveFunction.RemoveElement(index)
            _reducedCostCoefficients.RemoveElement(index)

            If _solution IsNot Nothing Then _solution.RemoveElement(index)

            ' Only the first all-zero row is removed, which matches the single row of the dropped
            ' column.
            For i As Int32 = 0 To _nonNegativityConstraints.Count - 1
                If Not _nonNegativityConstraints(i).ARow = SpecialElements.RowZero Then Continue For
                _nonNegativityConstraints.RemoveAt(i)
                Exit For
            Next
        End Sub
        ''' <summary>
        ''' Replaces the free variable of column colIndex (0-based) by the difference x' - x'' of two
        ''' non-negative ones: the column stays as x' and its negation is inserted right after it as
        ''' x'', which gets its own non-negativity row. Later columns move right by one.
        ''' </summary>
        Public Sub SubstituteFreeVariable(ByVal colIndex As UInt32)
            If colIndex > _objectiveFunction.ObjectiveFunction.M - 1 Then Throw New ArgumentOutOfRangeException("colIndex")
            Dim c As Int32 = CInt(colIndex)
            Dim newIndex As Int32 = c + 1
            Dim varType As VariableTypes = _objectiveFunction.Variables(c)

            For Each lp In _constraints
                ' Each constraint gets the negated coefficient, so a*x' + (-a)*x'' keeps the row's
                ' meaning; for example, (3, 5, 7) with colIndex 1 becomes (3, 5, -5, 7).
                lp.InsertElement(-lp.ARow.Values(c), newIndex, varType)
            Next

            ' The objective and reduced-cost coefficients are negated in the same way, and the
            ' solution gets a 0 for x''.
            _objectiveFunction.InsertElement(-_objectiveFunction.ObjectiveFunction.Values(c), newIndex, varType)
            _reducedCostCoefficients.InsertElement(-_reducedCostCoefficients.ReducedCostCoefficients.Values(c), newIndex)
            If _solution IsNot Nothing Then _solution.InsertElement(New LFraction(0, _FractionFormat), newIndex, varType)

            ' Existing non-negativity rows grow by one zero column before the new row is built at
            ' the new length.
            For Each nnlp In _nonNegativityConstraints
                nnlp.InsertElement(New LFraction(0, _FractionFormat), newIndex, varType)
            Next

            ' Inserted at position newIndex, which keeps the rows in column order when there is
            ' one row per column; when there are fewer rows than that, it goes to the end.
            _nonNegativityConstraints.Insert(System.Math.Min(newIndex, _nonNegativityConstraints.Count), New LpRow(New Row(_objectiveFunction.ObjectiveFunction.M, CUInt(newIndex), _FractionFormat, _MatrixFormat), New LFraction(0, _FractionFormat), ConstraintTypes.GreaterThanOrEqualTo, _objectiveFunction.Variables.ToArray))
        End Sub
#End Region

#Region "Constraint stuff"
        ''' <summary>
        ''' The new row needs one variable per column of A. It is cloned and always placed among the
        ''' ordinary constraints, even when it is flagged as non-negativity.
        ''' </summary>
        Public Sub AddConstraint(ByRef constraint As LpRow)
            If constraint.Variables.Count <> A.M Then Throw New ArgumentOutOfRangeException()
            _constraints.Add(constraint.Clone)
        End Sub
        ''' <summary>
        ''' There is no bounds check here; List.RemoveAt throws ArgumentOutOfRangeException for an
        ''' index outside the list.
        ''' </summary>
        Public Sub RemoveConstraint(ByVal index As Int32)
            _constraints.RemoveAt(index)
        End Sub
#End Region

#Region "Get stuff"
        ''' <summary>
        ''' Lists the 1-based columns that no non-negativity row covers, as Element(i, i); a row
        ''' covers column i when its value there is exactly 1. Example: 3 columns with rows only for
        ''' columns 1 and 3 gives [Element(2, 2)].
        ''' </summary>
        Private Function GetNoNonNegativityVariables() As List(Of Element)
            Dim output As New List(Of Element)
            For i As UInt32 = 1 To _objectiveFunction.ObjectiveFunction.M
                Dim found As Boolean = False
                For Each [of] In _nonNegativityConstraints
                    ' Every non-negativity row must be at least as long as the objective.
                    If [of].ARow.M < i Then Throw New ArgumentOutOfRangeException
                    If [of].ARow.Values(i - 1) = 1 Then
                        found = True
                        Exit For
                    End If
                Next

                If Not found Then output.Add(New Element(i, i))
            Next

            Return output
        End Function
        ''' <summary>
        ''' Starts from the columns with no sign restriction and drops each one that a
        ''' single-variable constraint restricts; what is left has no bound of either kind.
        ''' </summary>
        Public Function GetFreeVariables() As List(Of Element)
            Dim output As List(Of Element) = GetNoNonNegativityVariables()

            For Each lp In _constraints
                Dim indexer As Int32 = -1
                If lp.IsSingleVariableConstraint(indexer) Then
                    For Each [of] In output
                        If [of].ColumnIndex = indexer Then
                            output.Remove([of])
                            Exit For
                        End If
                    Next
                End If
            Next

            Return output
        End Function
        ''' <summary>
        ''' Opposite split to GetFreeVariables: returns the unrestricted columns that a
        ''' single-variable constraint does bound, each at most once because a match is removed from
        ''' input.
        ''' </summary>
        Public Function GetSubstituteVariables() As List(Of Element)
            Dim input As List(Of Element) = GetNoNonNegativityVariables()
            Dim output As New List(Of Element)

            For Each lp In _constraints
                Dim indexer As Int32 = -1
                If lp.IsSingleVariableConstraint(indexer) Then
                    For Each [of] In input
                        If [of].ColumnIndex = indexer Then
                            output.Add([of])
                            input.Remove([of])
                            Exit For
                        End If
                    Next
                End If
            Next

            Return output
        End Function
        ''' <summary>
        ''' Returns a 1-based (row, column) pair for each artificial column that is currently a unit
        ''' vector; artificial columns without that shape are skipped.
        ''' </summary>
        Public Function GetArtificialVariables() As List(Of Element)
            Dim output As New List(Of Element)

            For i As Int32 = 0 To _objectiveFunction.Variables.Count - 1
                If _objectiveFunction.Variables(i) <> VariableTypes.Artificial Then Continue For

                Dim rIndex As Int32 = -1
                If A.Columns(i).IsNaturalBasis(rIndex) Then output.Add(New Element(rIndex + 1, i + 1))
            Next

            Return output
        End Function
        ''' <summary>
        ''' Walks rows 0, 1, 2 and so on, and for each finds the first column of A that is a unit
        ''' vector with its 1 in that row, returning 1-based (row, column) pairs. It stops at the
        ''' first row with no such column, so the result covers only the rows before that one.
        ''' </summary>
        Public Function GetNaturalBases() As List(Of Element)

            Dim output As New List(Of Element)

            For i As Int32 = 0 To _objectiveFunction.Variables.Count - 1
                Dim indexer As Int32 = -1
                Dim ok As Boolean = False
                For c As Int64 = 0 To A.M - 1
                    If Not A.Columns(c).IsNaturalBasis(indexer) OrElse indexer <> i Then Continue For
                    output.Add(New Element(i + 1, c + 1))
                    ok = True
                    Exit For
                Next

                If Not ok Then Return output
            Next

            Return output
        End Function
#End Region

#Region "Create solution"
        ''' <summary>
        ''' Reads a basic solution from a canonical, standard-form tableau: each unit column takes
        ''' the right-hand side of the row that holds its 1, and all other columns stay 0.
        ''' </summary>
        Public Sub CreateSolution()
            If Not IsCanonical OrElse Not IsStandardForm Then
                _solution = Nothing
                _optimalValue = Nothing
                Return
            End If
            Dim rIndex As Int32 = -1
            _solution = New SolutionRow(New Row(A.M), _objectiveFunction.Variables.ToArray, _FractionFormat)
            Dim done As New List(Of UInt32)
            ' Columns are scanned from last to first and each row is used once, so when two
            ' columns are unit vectors for the same row, the later column becomes basic. Example:
            ' columns 1 and 4 both unit in row 0 with B(0) = 6 gives column 4 the value 6 and
            ' leaves column 1 at 0.
            For i As Int64 = _objectiveFunction.ObjectiveFunction.M - 1 To 0 Step -1
                If A.Columns(i).IsNaturalBasis(rIndex) AndAlso Not done.Contains(rIndex) Then
                    _solution.Solution.Values(i) = B.Values(rIndex)
                    done.Add(rIndex)
                End If
            Next

            ' The reduced-cost row was seeded with negated costs for maximization, so its Solution
            ' entry is taken as is there and negated for minimization; the objective's constants
            ' are then added. Example: minimization with Solution -10 and constant 2 gives 12.
            If _originalObjectiveFunction.ObjectiveType = ObjectiveTypes.Maximization Then
                _optimalValue = _reducedCostCoefficients.Solution.Clone
            Else
                _optimalValue = -_reducedCostCoefficients.Solution.Clone
            End If

            _optimalValue += _originalObjectiveFunction.ConstantValue
        End Sub
        ''' <summary>
        ''' Same as CreateSolution but limited to the original variables (objective length minus
        ''' constants). It scans them first to last, so the earliest unit column for a row wins;
        ''' slack and added columns are left out.
        ''' </summary>
        Public Sub CreateSolutionToOriginal()
            If Not IsCanonical OrElse Not IsStandardForm Then
                _solution = Nothing
                _optimalValue = Nothing
                Return
            End If
            Dim rIndex As Int32 = -1
            _solution = New SolutionRow(New Row(_originalObjectiveFunction.ObjectiveFunction.M - _originalObjectiveFunction.ConstantsCount), _originalObjectiveFunction.GetVariablesWithoutConstants, _FractionFormat)
            Dim done As New List(Of UInt32)
            For i As Int64 = 0 To _originalObjectiveFunction.ObjectiveFunction.M - _originalObjectiveFunction.ConstantsCount - 1
                If A.Columns(i).IsNaturalBasis(rIndex) AndAlso Not done.Contains(rIndex) Then
                    _solution.Solution.Values(i) = B.Values(rIndex)
                    done.Add(rIndex)
                End If
            Next

            If _originalObjectiveFunction.ObjectiveType = ObjectiveTypes.Maximization Then
                _optimalValue = _reducedCostCoefficients.Solution.Clone
            Else
                _optimalValue = -_reducedCostCoefficients.Solution.Clone
            End If

            _optimalValue += _originalObjectiveFunction.ConstantValue
        End Sub

        ''' <summary>
        ''' Does nothing while no solution exists.
        ''' </summary>
        Public Sub SetSolutionFormat(ByVal format As MatrixFormats)
            If _solution Is Nothing Then Return
            _solution.SetMatrixToStringFormat(format)
        End Sub
#End Region

#Region "Simplex stuff"

        ''' <summary>
        ''' Rebuilds the cost row from scratch. In an artificial (phase-one) program only artificial
        ''' columns cost 1 and the objective value is reset to 0; otherwise normal columns take
        ''' their objective coefficient, negated for maximization, and columns of any other type
        ''' keep 0.
        ''' </summary>
        Public Sub UpdateReducedCostCoefficientsRow()
            For i As Int32 = 0 To _reducedCostCoefficients.ReducedCostCoefficients.Values.Count - 1
                _reducedCostCoefficients.ReducedCostCoefficients.Values(i) = New LFraction(0, _FractionFormat)
            Next

            If IsArtificialProblem Then
                For i As Int32 = 0 To _objectiveFunction.Variables.Count - 1
                    If _objectiveFunction.Variables(i) <> VariableTypes.Artificial Then Continue For
                    _reducedCostCoefficients.ReducedCostCoefficients.Values(i) = New LFraction(1, _FractionFormat)
                Next
                _reducedCostCoefficients.Solution = New LFraction(0, _FractionFormat)
                Return
            End If

            ' This branch leaves the Solution entry as it was.
            If _objectiveFunction.ObjectiveType = ObjectiveTypes.Minimization Then
                For i As Int32 = 0 To _objectiveFunction.Variables.Count - 1
                    If _objectiveFunction.Variables(i) <> VariableTypes.Normal Then Continue For
                    _reducedCostCoefficients.ReducedCostCoefficients.Values(i) = _objectiveFunction.ObjectiveFunction.Values(i)
                Next
            Else
                For i As Int32 = 0 To _objectiveFunction.Variables.Count - 1
                    If _objectiveFunction.Variables(i) <> VariableTypes.Normal Then Continue For
                    _reducedCostCoefficients.ReducedCostCoefficients.Values(i) = -_objectiveFunction.ObjectiveFunction.Values(i)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Reorders the constraints so that the unit column of original variable i has its 1 in row
        ''' i, stopping at the first original column that is not a unit vector. Example: if column 0
        ''' is a unit vector in row 2, row 2 moves to position 0 and rows 0 and 1 shift down.
        ''' </summary>
        Public Sub SortRowsToCanonical()
            For i As Int64 = 0 To _originalObjectiveFunction.ObjectiveFunction.M - _originalObjectiveFunction.ConstantsCount - 1
                Dim rIndex As Int32 = -1
                If Not A.Columns(i).IsNaturalBasis(rIndex) Then Exit For
                If rIndex = i Then Continue For
                MoveConstraintRow(rIndex, i)
            Next
        End Sub
#End Region

        ''' <summary>
        ''' Sets the fraction format on every owned row and value, then stores it in the inherited
        ''' field that rows created later use.
        ''' </summary>
        Public Overrides Sub SetFractionFormat(ByVal format As FractionFormats)

            For Each lp In _constraints
                lp.FractionFormat = format
            Next
            For Each lp In _nonNegativityConstraints
                lp.FractionFormat = format
            Next
            _objectiveFunction.FractionFormat = format
            _reducedCostCoefficients.FractionFormat = format
            If _solution IsNot Nothing Then _solution.FractionFormat = format
            If _optimalValue IsNot Nothing Then _optimalValue.Format = format

            _FractionFormat = format
        End Sub
        ''' <summary>
        ''' Applies the matrix format to the constraint, non-negativity and solution rows and
        ''' records it for rows created later.
        ''' </summary>
        Public Overrides Sub SetMatrixToStringFormat(ByVal format As MatrixFormats)

            For Each lp In _constraints
                lp.MatrixElementFormat = format
            Next
            For Each lp In _nonNegativityConstraints
                lp.MatrixElementFormat = format
            Next

            If _solution IsNot Nothing Then _solution.SetMatrixToStringFormat(format)

            _MatrixFormat = format
        End Sub

        ''' <summary>
        ''' Objective, constraints and reduced-cost row, one per line; the non-negativity rows
        ''' appear only in ToStringEquation.
        ''' </summary>
        Public Overrides Function ToStringMatrix() As String
            Dim res As String = String.Empty
            res += ObjectiveFunction.ToString() & vbNewLine
            For Each lp In _constraints
                res += lp.ToString() & vbNewLine
            Next
            res += _reducedCostCoefficients.ToString()
            Return res
        End Function
        Public Overrides Function ToStringNoBrackets() As String
            Return ToStringEquation()
        End Function
        Public Overrides Function ToStringEquation() As String
            Dim res As String = String.Empty
            res += ObjectiveFunction.ToString() & vbNewLine
            For Each lp In _constraints
                res += lp.ToString() & vbNewLine
            Next
            For Each lp In _nonNegativityConstraints
                res += lp.ToString() & vbNewLine
            Next
            res += _reducedCostCoefficients.ToString()
            Return res
        End Function
        ''' <summary>
        ''' Same as ToStringMatrix without the objective line.
        ''' </summary>
        Public Overrides Function ToStringDraw() As String
            Dim res As String = String.Empty
            For Each lp In _constraints
                res += lp.ToString() & vbNewLine
            Next
            res += _reducedCostCoefficients.ToString()
            Return res
        End Function
        Public Overrides Function ToStringShortEquation() As String
            Dim res As String = String.Empty
            res += ObjectiveFunction.ToString() & vbNewLine
            For Each lp In _constraints
                res += lp.ToString() & vbNewLine
            Next
            res += _reducedCostCoefficients.ToString()
            Return res
        End Function
        Public Overrides Function ToStringSolution() As String

            If _solution Is Nothing Then Return "Infeasible"
            Return _solution.ToString()
        End Function

        ''' <summary>
        ''' Compares the constraint and non-negativity rows in order, then the objective and
        ''' reduced-cost rows; solution, optimal value and the original objective are not part of
        ''' the comparison. The same rows in a different order make two programs unequal.
        ''' </summary>
        Public Shared Operator =(ByVal left As LinearProgram, ByVal right As LinearProgram) As Boolean
            If left Is Nothing And right Is Nothing Then Return True
            If (left Is Nothing And right IsNot Nothing) OrElse (left IsNot Nothing And right Is Nothing) Then Return False
            If left.Constraints.Count <> right.Constraints.Count OrElse left.NonNegativityConstraints.Count <> right.NonNegativityConstraints.Count Then Return False

            For i As Int32 = 0 To left.Constraints.Count - 1
                If left.Constraints(i) <> right.Constraints(i) Then Return False
            Next
            For i As Int32 = 0 To left.NonNegativityConstraints.Count - 1
                If left.NonNegativityConstraints(i) <> right.NonNegativityConstraints(i) Then Return False
            Next

            If left.ObjectiveFunction <> right.ObjectiveFunction Then Return False
            If left.ReducedCostCoefficients <> right.ReducedCostCoefficients Then Return False

            Return True
        End Operator
        Public Shared Operator <>(ByVal left As LinearProgram, ByVal right As LinearProgram) As Boolean
            Return Not (left = right)
        End Operator
        ''' <summary>
        ''' Compares against a flat list that must hold the constraints first and then the
        ''' non-negativity rows, in that order; objective and cost rows are not compared.
        ''' </summary>
        Public Shared Operator =(ByVal left As LinearProgram, ByVal right As IList(Of LpRow)) As Boolean
            If left Is Nothing And right Is Nothing Then Return True
            If (left Is Nothing And right IsNot Nothing) OrElse (left IsNot Nothing And right Is Nothing) Then Return False
            If left.Constraints.Count + left.NonNegativityConstraints.Count <> right.Count Then Return False

            For i As Int32 = 0 To left.Constraints.Count - 1
                If left.Constraints(i) <> right(i) Then Return False
            Next
            For i As Int32 = 0 To left.NonNegativityConstraints.Count - 1
                If left.NonNegativityConstraints(i) <> right(i + left.Constraints.Count) Then Return False
            Next

            Return True
        End Operator
        Public Shared Operator <>(ByVal left As LinearProgram, ByVal right As IList(Of LpRow)) As Boolean
            Return Not (left = right)
        End Operator
        Public Shared Operator =(ByVal left As IList(Of LpRow), ByVal right As LinearProgram) As Boolean
            Return right = left
        End Operator
        Public Shared Operator <>(ByVal left As IList(Of LpRow), ByVal right As LinearProgram) As Boolean
            Return Not (right = left)
        End Operator
    End Class
End Namespace
