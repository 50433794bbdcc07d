' Converts linear programs between slack, standard and artificial forms and solves them in place
' with a tableau simplex, a dual simplex and Gomory cutting planes. Simplex with doInit first
' calls ConvertToStandardOrArtificialImmediate, runs phase one through SolveArtificialForm when
' artificial columns exist, and then pivots repeatedly. Each pivot is chosen by
' CalculatePivotBland, named by DetermineEnteringAndLeavingVariables and applied by Pivot, until
' no reduced cost is negative or a column is unbounded. GomoryCuttingPlane solves the relaxation
' with Simplex, then repeatedly appends a cut built from a fractional basic row and restores
' feasibility with DualSimplex. An optional LpStateList receives snapshots, and each new iteration
' number is taken from the last stored state.
Imports Talmedor.Math.LinearAlgebra
Imports Talmedor.Math.LinearAlgebra.Structs
Imports Talmedor.Math.Optimization.Enums
Imports Talmedor.Math.Optimization.Structs

Namespace Math.Optimization
    ''' <summary>
    ''' Represents a collection of tools for working with linear programs.
    ''' </summary>
    Public Class LpOperations
        ''' <summary>
        ''' Converts a maximization/minimization LP to slack form.
        ''' </summary>
        Public Shared Function ConvertToSlackForm(ByRef lp As LinearProgram) As Boolean
            ' A program already in standard or slack form is returned as is with True, and nothing
            ' is changed.
            If lp.IsStandardForm OrElse lp.IsSlackForm Then Return True
            lp.ObjectiveFunction.SetObjectiveType(ObjectiveTypes.Maximization)
            ' Equality rows are only recorded here and split after this loop, because inserting
            ' rows while iterating by index would shift the rows still to be visited.
            Dim equal As New List(Of UInteger)

            For i As Integer = 0 To lp.Constraints.Count - 1
                Select Case lp.Constraints(i).ConstrainedTo
                    Case ConstraintTypes.Equal
                        equal.Add(CUInt(i))
                    Case ConstraintTypes.GreaterThanOrEqualTo
                        ' Negating both sides turns a ≥ row into a ≤ row, e.g. x1 + x2 ≥ 3 becomes
                        ' -x1 - x2 ≤ -3.
                        lp.Constraints(i) = -lp.Constraints(i)
                    ' ≤ rows already fit slack form and are left unchanged.
                    Case ConstraintTypes.LessThanOrEqualTo
                    ' Any constraint type other than =, ≥ or ≤ stops the conversion with
                    ' NotImplementedException.
                    Case Else : Throw New System.NotImplementedException
                End Select
            Next

            ' When there is no equality constraint, the splitting step is skipped.
            If equal.Count <> 0 Then
                ' offset counts the rows inserted so far, and each insertion pushes later original
                ' rows down by one. With equalities at 1 and 3, splitting row 1 inserts a row at
                ' 2, so the original row 3 is then found at 3 + 1 = 4.
                Dim offset As UInt32 = 0
                For Each count As UInteger In equal
                    ' An equality a·x = b becomes two rows: a·x ≤ b, which is the original row
                    ' relabelled below, and -a·x ≤ -b, which is this negated clone.
                    Dim row As LpRow = -lp.Constraints(count + offset).Clone()
                    row.ConstrainedTo = ConstraintTypes.LessThanOrEqualTo
                    lp.Constraints(count + offset).ConstrainedTo = ConstraintTypes.LessThanOrEqualTo
                    ' The negated half goes directly after its source row, which is why offset
                    ' grows by exactly one per equality.
                    lp.Constraints.Insert(count + offset + 1, row)
                    offset = CUInt(offset + 1)
                Next
            End If

            ' Each free variable gets a new ≥ 0 row on its column and is passed to
            ' SubstituteFreeVariable. ColumnIndex is 1-based, hence the -1, and offset2 shifts
            ' every later free variable right by one per substitution already made.
            Dim freeVariables As List(Of Element) = lp.GetFreeVariables()
            Dim offset2 As UInteger = 0

            For Each var As Element In freeVariables
                lp.NonNegativityConstraints.Add(New LpRow(New Row(lp.ObjectiveFunction.ObjectiveFunction.M, CUInt(var.ColumnIndex - 1 + offset2)), New Fractions.LFraction(0), ConstraintTypes.GreaterThanOrEqualTo, lp.FractionFormat, lp.MatrixFormat))
                lp.SubstituteFreeVariable(CUInt(var.ColumnIndex - 1 + offset2))
                offset2 = CUInt(offset2 + 1)
            Next
            ' Every path that does not throw reports success.
            Return True
        End Function

        ''' <summary>
        ''' Converts the specified linear program to standard form.
        ''' </summary>
        Public Shared Function ConvertToStandardForm(ByRef lp As LinearProgram) As Boolean
            ' The conversion is skipped when the program is already in standard form.
            If lp.IsStandardForm Then Return True
            For i As Integer = 0 To lp.Constraints.Count - 1
                Select Case lp.Constraints(i).ConstrainedTo
                    Case ConstraintTypes.LessThanOrEqualTo
                        ' A ≤ row gets a +1 slack column in row i.
                        lp.AddColumn(New Fractions.LFraction(1), CUInt(i), VariableTypes.Slack)
                    Case ConstraintTypes.GreaterThanOrEqualTo
                        ' A ≥ row gets a -1 surplus column and is then negated, e.g. x1 + x2 ≥ 4 →
                        ' x1 + x2 - su = 4 → -x1 - x2 + su = -4. This gives the surplus a +1
                        ' coefficient at the cost of a negative right-hand side.
                        lp.AddColumn(New Fractions.LFraction(-1), CUInt(i), VariableTypes.Surplus)
                        lp.Constraints(i) = -lp.Constraints(i)
                End Select
                ' Every row, including one that was already an equality, ends up marked Equal.
                lp.Constraints(i).ConstrainedTo = ConstraintTypes.Equal
            Next
            Return True
        End Function

        ''' <summary>
        ''' Converts an LP to artificial form.
        ''' </summary>
        Public Shared Function ConvertToArtificialForm(ByRef lp As LinearProgram) As Boolean
            ' Only a program in standard form and not in slack form is accepted; otherwise False
            ' is returned with no change.
            If lp.IsSlackForm OrElse Not lp.IsStandardForm Then Return False
            ' A canonical program whose right-hand sides are all nonnegative already has a
            ' starting basis, so only the solution is built.
            If lp.IsStandardForm AndAlso lp.IsCanonical AndAlso Not lp.IsNegativeB Then
                lp.CreateSolution()
                Return True
            End If
            ' When the program is canonical but some right-hand sides are negative, only those
            ' rows are fixed. For example, a row with B = -3 is negated to B = 3 and gets its own
            ' +1 artificial column.
            If lp.IsStandardForm AndAlso lp.IsCanonical Then
                For i As Integer = 0 To lp.Constraints.Count - 1
                    If lp.Constraints(i).B < 0 Then
                        lp.Constraints(i) = -lp.Constraints(i)
                        lp.AddColumn(New Fractions.LFraction(1), CUInt(i), VariableTypes.Artificial)
                    End If
                Next
            Else
                ' Without a canonical basis, every row receives an artificial column.
                For i As Integer = 0 To lp.Constraints.Count - 1
                    lp.AddColumn(New Fractions.LFraction(1), CUInt(i), VariableTypes.Artificial)
                Next
            End If
            ' The reduced-cost row is rebuilt after the new columns exist and before the solution
            ' is derived from the tableau.
            lp.UpdateReducedCostCoefficientsRow()
            lp.CreateSolution()
            Return True
        End Function

        ''' <summary>
        ''' Converts the specified linear program to either canonical form, slack form, or artificial form at once.
        ''' </summary>
        Public Shared Function ConvertToStandardOrArtificialImmediate(ByRef lp As LinearProgram) As Boolean
            ' The objective type is set before any columns are added, so the reduced-cost row
            ' built later follows it.
            lp.ObjectiveFunction.SetObjectiveType(ObjectiveTypes.Maximization)
            Dim equal As New List(Of UInteger)

            For i As Integer = 0 To lp.Constraints.Count - 1
                ' Rows with a negative right-hand side are negated first, so every B is
                ' nonnegative before the Select classifies the row.
                If lp.Constraints(i).B < 0 Then lp.Constraints(i) = -lp.Constraints(i)
                Select Case lp.Constraints(i).ConstrainedTo
                    Case ConstraintTypes.Equal
                        equal.Add(CUInt(i))
                    Case ConstraintTypes.GreaterThanOrEqualTo
                        ' The surplus column has coefficient -1, so with B ≥ 0 it cannot start a
                        ' basis. The row is therefore also queued for an artificial column.
                        lp.AddColumn(New Fractions.LFraction(-1), CUInt(i), VariableTypes.Surplus)
                        equal.Add(CUInt(i))
                        lp.Constraints(i).ConstrainedTo = ConstraintTypes.Equal
                    Case ConstraintTypes.LessThanOrEqualTo
                        ' The +1 slack column, together with B ≥ 0, gives this row a starting
                        ' basis column, so no artificial is added for it.
                        lp.AddColumn(New Fractions.LFraction(1), CUInt(i), VariableTypes.Slack)
                        lp.Constraints(i).ConstrainedTo = ConstraintTypes.Equal
                    Case Else : Throw New System.NotImplementedException
                End Select
            Next

            ' One +1 artificial column is added per queued row, covering both original equalities
            ' and former ≥ rows, in row order.
            For Each i As UInteger In equal
                lp.AddColumn(New Fractions.LFraction(1), i, VariableTypes.Artificial)
            Next
            ' The reduced-cost row is rebuilt only when artificial columns were actually added.
            If equal.Count > 0 Then lp.UpdateReducedCostCoefficientsRow()

            Dim freeVariables As List(Of Element) = lp.GetFreeVariables()
            Dim offset As UInteger = 0

            For Each var As Element In freeVariables
                ' Unlike ConvertToSlackForm, the ≥ 0 row is inserted at the free column's position
                ' and carries the current variable-type array. The offset shifting works the same
                ' way.
                lp.NonNegativityConstraints.Insert(CInt(var.ColumnIndex - 1 + offset), New LpRow(New Row(lp.ObjectiveFunction.ObjectiveFunction.M, CUInt(var.ColumnIndex - 1 + offset)), New Fractions.LFraction(0), ConstraintTypes.GreaterThanOrEqualTo, lp.ObjectiveFunction.Variables.ToArray(), lp.FractionFormat, lp.MatrixFormat))
                lp.SubstituteFreeVariable(CUInt(var.ColumnIndex - 1 + offset))
                offset = CUInt(offset + 1)
            Next
            ' The solution is built from the final tableau, and True is returned on every path
            ' that does not throw.
            lp.CreateSolution()
            Return True
        End Function

        ''' <summary>
        ''' Solves an LP in artificial form.
        ''' </summary>
        Public Shared Function SolveArtificialForm(ByRef lp As LinearProgram, Optional ByVal states As LpStateList = Nothing) As Boolean
            ' A program with no artificial variables needs no phase one and counts as success.
            If Not lp.IsArtificialProblem Then Return True
            Dim artVars As List(Of Element) = lp.GetArtificialVariables()
            For Each a In artVars
                ' The row in which each artificial variable is basic (RowIndex is 1-based) is
                ' subtracted from the reduced-cost row before any pivoting.
                lp.ReducedCostCoefficients -= lp.Constraints(a.RowIndex - 1)
            Next
            If states IsNot Nothing Then
                Dim iteration As Integer = 1
                If states.Count <> 0 Then
                    ' The iteration number continues from the last recorded state, or is 1 for an
                    ' empty list.
                    iteration = states.States(states.Count - 1).Iteration + 1
                End If
                states.Add(New LpState(LinearProgramPhases.ConversionToStandard, iteration, lp))
            End If
            'Solve the artificial problem
            If Not Simplex(lp, False, states) OrElse lp.ReducedCostCoefficients.Solution <> 0 OrElse Not lp.AreArtificialVariablesZero Then
                ' Phase one runs Simplex with doInit False, which skips conversion and records
                ' Phase1 states. It counts as infeasible when Simplex reports unbounded, the
                ' phase-one objective value is nonzero, or an artificial variable is still
                ' nonzero.
                lp.Solution = Nothing 'The problem is infeasible
                Return False
            End If

            'remove the artificial variables
            For i As Integer = artVars.Count - 1 To 0 Step -1
                ' Removing from the end of the list deletes higher columns first when the list is
                ' in ascending column order, so the indices of the columns still to be removed
                ' stay valid.
                lp.RemoveColumn(CUInt(artVars(i).ColumnIndex - 1))
            Next
            ' With the artificial columns gone, the reduced-cost row is rebuilt and OptimalValue
            ' cleared before the rows are reordered.
            lp.UpdateReducedCostCoefficientsRow()
            lp.OptimalValue = Nothing
            lp.SortRowsToCanonical()

            'revert R0 back to original
            Dim natBases As List(Of Element) = lp.GetNaturalBases()
            For Each natBase In natBases
                ' For each basic natural column j in row i, subtracting (r_j / a_ij) times row i
                ' sets r_j to zero. For example, r_j = 3 with a_ij = 1 subtracts three times row
                ' i.
                lp.ReducedCostCoefficients -= lp.ReducedCostCoefficients.ReducedCostCoefficients.Values(natBase.ColumnIndex - 1) / CType(lp.Constraints.Item(natBase.RowIndex - 1).ARow.Values(natBase.ColumnIndex - 1), Global.Talmedor.Math.Fractions.LFraction) * lp.Constraints(natBase.RowIndex - 1)
            Next

            ' If the tableau is still not canonical, phase one fails without building a solution.
            If Not lp.IsCanonical Then Return False

            lp.CreateSolution()

            If states IsNot Nothing Then
                ' The default of 2 applies only when the list is empty.
                Dim iteration As Integer = 2
                If states.Count <> 0 Then
                    iteration = states.States(states.Count - 1).Iteration + 1
                End If
                states.Add(New LpState(LinearProgramPhases.Phase1RevertToOriginal, iteration, lp))
            End If

            Return True
        End Function

        ''' <summary>
        ''' Solves an LP using the simplex method.
        ''' </summary>
        Public Shared Function Simplex(ByRef lp As LinearProgram, Optional ByVal doInit As Boolean = True, Optional ByVal states As LpStateList = Nothing) As Boolean
            ' With doInit False the tableau must already hold a feasible basis; phase one calls
            ' Simplex this way.
            If doInit Then
                If states IsNot Nothing Then states.Add(New LpState(LinearProgramPhases.Start, 0, lp))

                If Not ConvertToStandardOrArtificialImmediate(lp) Then
                    If states IsNot Nothing Then states.Add(New LpState(LinearProgramPhases.SolutionInfeasible, 1, lp))
                    Return False
                End If

                If lp.IsArtificialProblem Then
                    ' A failed phase one is recorded as infeasible, and Simplex then stops without
                    ' pivoting.
                    If Not SolveArtificialForm(lp, states) Then
                        If states IsNot Nothing Then
                            Dim iteration As Integer = 1
                            If states.Count <> 0 Then iteration = states.States(states.Count - 1).Iteration + 1
                            states.Add(New LpState(LinearProgramPhases.SolutionInfeasible, iteration, lp))
                        End If
                        Return False
                    End If
                Else
                    ' A program that needs no artificial columns is recorded as converted at
                    ' iteration 0 and goes straight to phase two.
                    If states IsNot Nothing Then states.Add(New LpState(LinearProgramPhases.ConversionToStandard, 0, lp))
                End If
            End If

            Do
                Dim unbounded As Boolean
                ' Nothing is returned both at an optimum and when the program is unbounded; only
                ' the unbounded flag tells the two apart.
                Dim pivotElement As Element? = CalculatePivotBland(lp, unbounded)

                If Not pivotElement.HasValue Then
                    If unbounded Then
                        If states IsNot Nothing Then
                            Dim iteration As Integer = 1
                            If states.Count <> 0 Then iteration = states.States(states.Count - 1).Iteration + 1
                            states.Add(New LpState(LinearProgramPhases.SolutionUnbounded, iteration, lp))
                        End If
                        Return False
                    Else
                        ' Only the top-level call maps the result back to the original variables
                        ' and records a feasible solution. A phase-one call just leaves the loop.
                        If doInit Then
                            lp.CreateSolutionToOriginal()

                            If states IsNot Nothing Then
                                Dim iteration As Integer = 0
                                If states.Count <> 0 Then iteration = states.States(states.Count - 1).Iteration
                                states.Add(New LpState(LinearProgramPhases.SolutionFeasible, iteration, lp))
                            End If
                        End If
                        Exit Do
                    End If
                End If

                ' The variable names are taken before Pivot, because the leaving variable is found
                ' as the column that is basic in the pivot row, and the pivot changes that.
                Dim pivotResult As PivotResult = DetermineEnteringAndLeavingVariables(lp, pivotElement.Value)
                Pivot(lp, pivotElement.Value)
                lp.CreateSolution()

                If states IsNot Nothing Then
                    Dim phase As LinearProgramPhases = LinearProgramPhases.Phase2
                    ' A call with doInit False is labelled as phase one, and a normal call as
                    ' phase two.
                    If doInit = False Then phase = LinearProgramPhases.Phase1
                    Dim iteration As Integer = 1
                    If states.Count <> 0 Then iteration = states.States(states.Count - 1).Iteration + 1
                    states.Add(New LpState(phase, iteration, lp, pivotResult))
                End If
            Loop

            ' True is reached only after an optimal tableau has been found.
            Return True
        End Function

        ''' <summary>
        ''' Solves an LP using the dual simplex method.
        ''' </summary>
        Public Shared Function DualSimplex(ByRef lp As LinearProgram, Optional ByVal states As LpStateList = Nothing) As Boolean
            ' The dual method needs a program already in standard form and returns False
            ' otherwise.
            If Not lp.IsStandardForm Then Return False
            If states IsNot Nothing Then
                Dim iteration As Integer = 0
                ' The start snapshot reuses the last iteration number without incrementing it.
                If states.Count <> 0 Then iteration = states.States(states.Count - 1).Iteration
                states.Add(New LpState(LinearProgramPhases.DualStart, iteration, lp))
            End If

            Do
                Dim unbounded As Boolean
                ' The dual pivot is chosen by row first. When no right-hand side is negative the
                ' tableau is optimal; when a negative row has no negative coefficient, unbounded
                ' is set.
                Dim pivotElement As Element? = CalculatePivotBlandDual(lp, unbounded)

                If Not pivotElement.HasValue Then
                    If unbounded Then
                        If states IsNot Nothing Then
                            Dim iteration As Integer = 1
                            If states.Count <> 0 Then iteration = states.States(states.Count - 1).Iteration + 1
                            states.Add(New LpState(LinearProgramPhases.SolutionUnbounded, iteration, lp))
                        End If
                        Return False
                    Else
                        ' The optimal dual tableau is mapped back to the original variables, the
                        ' same way Simplex does it.
                        lp.CreateSolutionToOriginal()

                        If states IsNot Nothing Then
                            Dim iteration As Integer = 0
                            If states.Count <> 0 Then iteration = states.States(states.Count - 1).Iteration
                            states.Add(New LpState(LinearProgramPhases.SolutionFeasible, iteration, lp))
                        End If
                        Exit Do
                    End If
                End If

                Dim pivotResult As PivotResult = DetermineEnteringAndLeavingVariables(lp, pivotElement.Value)
                Pivot(lp, pivotElement.Value)
                lp.CreateSolution()

                If states IsNot Nothing Then
                    Dim iteration As Integer = 1
                    If states.Count <> 0 Then iteration = states.States(states.Count - 1).Iteration + 1
                    states.Add(New LpState(LinearProgramPhases.Dual, iteration, lp, pivotResult))
                End If
            Loop

            Return True
        End Function

        ''' <summary>
        ''' Solves an LP using the Gomory Cutting Plane Method
        ''' </summary>
        Public Shared Function GomoryCuttingPlane(ByRef lp As LinearProgram, Optional ByVal states As LpStateList = Nothing) As Boolean
            ' The continuous relaxation is solved first, and any failure there ends the method.
            If Not Simplex(lp, True, states) Then Return False

            Do
                Dim index As Integer = -1
                ' index receives the first basic variable whose value is fractional. It is -1 when
                ' the solution is integral or when no solution exists.
                If IsLpSolutionInteger(lp, index) Then Exit Do

                ' A False result with index -1 means there is no solution to cut, so the program
                ' is reported as infeasible.
                If index = -1 Then
                    If states IsNot Nothing Then
                        Dim iteration As Integer = 1
                        If states.Count <> 0 Then iteration = states.States(states.Count - 1).Iteration + 1
                        states.Add(New LpState(LinearProgramPhases.GomoryCutInfeasible, iteration, lp))
                    End If
                    Return False
                End If

                Dim cut As LpRow = CreateGomoryCut(lp, index)
                If states IsNot Nothing Then
                    Dim locationIndex As Integer = -1
                    ' locationIndex is the row in which the chosen column is basic, and it is
                    ' recorded 1-based in the snapshot.
                    If Not lp.A.Columns(index).IsNaturalBasis(locationIndex) Then Return False
                    Dim iteration As Integer = 1
                    If states.Count <> 0 Then iteration = states.States(states.Count - 1).Iteration
                    states.Add(New LpState(LinearProgramPhases.GomoryCut, iteration, lp, cut, locationIndex + 1))
                End If

                ' The cut becomes the last row, index A.N - 1. A -1 surplus is added, the row is
                ' made an equality and then negated, e.g. 1/2 x3 + 3/4 x4 ≥ 1/4 → -1/2 x3 - 3/4 x4
                ' + su = -1/4.
                lp.AddConstraint(cut)
                lp.AddColumn(New Fractions.LFraction(-1, lp.FractionFormat), lp.A.N - 1, VariableTypes.Surplus)
                lp.Constraints(lp.A.N - 1).ConstrainedTo = ConstraintTypes.Equal
                lp.Constraints(lp.A.N - 1) = -lp.Constraints(lp.A.N - 1)

                ' The negative right-hand side of the new row makes the tableau primal infeasible,
                ' and DualSimplex pivots it out while keeping optimality.
                If Not DualSimplex(lp, states) Then
                    If states IsNot Nothing Then
                        Dim iteration As Integer = 1
                        If states.Count <> 0 Then iteration = states.States(states.Count - 1).Iteration + 1
                        states.Add(New LpState(LinearProgramPhases.GomoryCutInfeasible, iteration, lp))
                    End If
                    Return False
                End If
            Loop
            Return True
        End Function

        ''' <summary>
        ''' Picks the entering column as the lowest-index negative reduced cost, and the leaving row
        ''' by the minimum ratio B / a over positive column entries. Strict &lt; keeps the earliest
        ''' row on ties: B = (4, 6) with a = (2, 3) gives ratios 2 and 2, so row 0. With no negative
        ''' reduced cost it returns Nothing and leaves unbounded untouched; with no positive entry
        ''' it sets unbounded.
        ''' </summary>
        Private Shared Function CalculatePivotBland(ByRef lp As LinearProgram, ByRef unbounded As Boolean) As Element?
            Dim col As Integer = -1
            For i As Int64 = 0 To lp.ReducedCostCoefficients.ReducedCostCoefficients.M - 1
                If lp.ReducedCostCoefficients.ReducedCostCoefficients.Values(CInt(i)) < 0 Then
                    col = CInt(i)
                    Exit For
                End If
            Next
            If col = -1 Then Return Nothing

            Dim row As Integer = -1
            Dim q As Fractions.LFraction = Nothing
            For j As Integer = 0 To lp.Constraints.Count - 1
                Dim con As LpRow = lp.Constraints(j)
                If con.ARow.Values(col) > 0 Then
                    Dim p As Fractions.LFraction = con.B / con.ARow.Values(col)
                    If q Is Nothing OrElse p < q Then
                        q = CType(p.Clone(), Global.Talmedor.Math.Fractions.LFraction)
                        row = j
                    End If
                End If
            Next

            If row = -1 Then
                unbounded = True
                Return Nothing
            End If

            Return New Element(row, col)
        End Function

        ''' <summary>
        ''' Uses the same ratio test as CalculatePivotBland, but enters the most negative reduced
        ''' cost, with the first one kept on ties. Costs (-1, -5, -5) choose column 1.
        ''' </summary>
        Private Shared Function CalculatePivotSteepestDescent(ByRef lp As LinearProgram, ByRef unbounded As Boolean) As Element?
            Dim col As Integer = -1
            Dim x As Fractions.LFraction = Nothing
            For i As Int64 = 0 To lp.ReducedCostCoefficients.ReducedCostCoefficients.M - 1
                If lp.ReducedCostCoefficients.ReducedCostCoefficients.Values(CInt(i)) < 0 Then
                    If x Is Nothing OrElse lp.ReducedCostCoefficients.ReducedCostCoefficients.Values(CInt(i)) < x Then
                        x = CType(lp.ReducedCostCoefficients.ReducedCostCoefficients.Values(CInt(i)).Clone(), Global.Talmedor.Math.Fractions.LFraction)
                        col = CInt(i)
                    End If
                End If
            Next
            If col = -1 Then Return Nothing

            Dim row As Integer = -1
            Dim q As Fractions.LFraction = Nothing
            For j As Integer = 0 To lp.Constraints.Count - 1
                Dim con As LpRow = lp.Constraints(j)
                If con.ARow.Values(col) > 0 Then
                    Dim p As Fractions.LFraction = con.B / con.ARow.Values(col)
                    If q Is Nothing OrElse p < q Then
                        q = CType(p.Clone(), Global.Talmedor.Math.Fractions.LFraction)
                        row = j
                    End If
                End If
            Next

            If row = -1 Then
                unbounded = True
                Return Nothing
            End If

            Return New Element(row, col)
        End Function

        ''' <summary>
        ''' Divides the pivot row by the pivot so the pivot becomes 1, then subtracts multiples of
        ''' it from every other row and from the reduced-cost row to clear the pivot column. Pivot 2
        ''' in [2, 4 | 6] gives [1, 2 | 3], and [3, 1 | 5] minus 3 × [1, 2 | 3] gives [0, -5 | -4].
        ''' </summary>
        Private Shared Sub Pivot(ByRef lp As LinearProgram, ByRef p As Element)
            lp.Constraints(p.RowIndex) = lp.Constraints(p.RowIndex) / lp.Constraints(p.RowIndex).ARow.Values(p.ColumnIndex)
            For j As Integer = 0 To lp.Constraints.Count - 1
                If j <> p.RowIndex Then
                    lp.Constraints(j) = lp.Constraints(j) - lp.Constraints(j).ARow.Values(p.ColumnIndex) / lp.Constraints(p.RowIndex).ARow.Values(p.ColumnIndex) * lp.Constraints(p.RowIndex)
                End If
            Next
            lp.ReducedCostCoefficients -= lp.ReducedCostCoefficients.ReducedCostCoefficients.Values(p.ColumnIndex) / lp.Constraints(p.RowIndex).ARow.Values(p.ColumnIndex) * lp.Constraints(p.RowIndex)
        End Sub

        ''' <summary>
        ''' Names each variable by its type and its 1-based position among columns of that type.
        ''' With types Normal, Normal, Slack, Slack, pivot column 3 enters as s₂. The leaving
        ''' variable is the column that is basic in the pivot row; if there is none, Nothing is
        ''' returned.
        ''' </summary>
        Private Shared Function DetermineEnteringAndLeavingVariables(ByRef lp As LinearProgram, ByVal p As Element) As PivotResult
            Dim enteringType As VariableTypes = lp.ObjectiveFunction.Variables(p.ColumnIndex)
            Dim enteringIndex As Integer = 0
            For i As Integer = 0 To lp.ObjectiveFunction.Variables.Count - 1
                If lp.ObjectiveFunction.Variables(i) = enteringType Then enteringIndex += 1
                If i = p.ColumnIndex Then Exit For
            Next

            Dim locationIndex As Integer = -1
            Dim currRowIndex As Integer = -1
            For j As Int64 = 0 To lp.A.M - 1
                If lp.A.Columns(CUInt(j)).IsNaturalBasis(currRowIndex) AndAlso currRowIndex = p.RowIndex Then
                    locationIndex = CInt(j)
                    Exit For
                End If
            Next
            If locationIndex = -1 Then Return Nothing

            Dim leavingType As VariableTypes = lp.ObjectiveFunction.Variables(locationIndex)
            Dim leavingIndex As Integer = 0
            For i As Integer = 0 To lp.ObjectiveFunction.Variables.Count - 1
                If lp.ObjectiveFunction.Variables(i) = leavingType Then leavingIndex += 1
                If i = locationIndex Then Exit For
            Next

            Return New PivotResult(GetVariableToStringTyped(leavingType, CUInt(leavingIndex)), GetVariableToStringTyped(enteringType, CUInt(enteringIndex)))
        End Function

        ''' <summary>
        ''' Maps a variable type and index to a display name with a subscript. Constant gives an
        ''' empty string and Solution gives z with no index; any other type falls back to the x
        ''' prefix.
        ''' </summary>
        Private Shared Function GetVariableToStringTyped(ByVal type As VariableTypes, ByVal index As UInteger) As String
            Select Case type
                Case VariableTypes.Normal : Return String.Format("x{0}", MathFunctions.ConvertToSubScript(index, ""))
                Case VariableTypes.Constant : Return String.Empty
                Case VariableTypes.Artificial : Return String.Format("a{0}", MathFunctions.ConvertToSubScript(index, ""))
                Case VariableTypes.Slack : Return String.Format("s{0}", MathFunctions.ConvertToSubScript(index, ""))
                Case VariableTypes.Surplus : Return String.Format("su{0}", MathFunctions.ConvertToSubScript(index, ""))
                Case VariableTypes.ReducedCostCoefficient : Return String.Format("r{0}", MathFunctions.ConvertToSubScript(index, ""))
                Case VariableTypes.Solution : Return String.Format("z")
            End Select
            Return String.Format("x{0}", MathFunctions.ConvertToSubScript(index, ""))
        End Function

        ''' <summary>
        ''' Chooses the first row with a negative right-hand side to leave. Among its negative
        ''' coefficients, the column with the largest ratio r / a enters, and strict &gt; keeps the
        ''' earliest column on ties. With r = (2, 3) and a = (-1, -3), the ratios are -2 and -1, so
        ''' the second column enters.
        ''' </summary>
        Private Shared Function CalculatePivotBlandDual(ByRef lp As LinearProgram, ByRef unbounded As Boolean) As Element?
            Dim row As Integer = -1
            For i As Integer = 0 To lp.Constraints.Count - 1
                If lp.Constraints(i).B < 0 Then
                    row = i
                    Exit For
                End If
            Next
            If row = -1 Then Return Nothing

            Dim col As Integer = -1
            Dim q As Fractions.LFraction = Nothing
            For j As Int64 = 0 To lp.A.M - 1
                Dim con As LpRow = lp.Constraints(row)
                If con.ARow.Values(CInt(j)) < 0 Then
                    Dim p As Fractions.LFraction = lp.ReducedCostCoefficients.ReducedCostCoefficients.Values(CInt(j)) / con.ARow.Values(CInt(j))
                    If q Is Nothing OrElse p > q Then
                        q = CType(p.Clone(), Global.Talmedor.Math.Fractions.LFraction)
                        col = CInt(j)
                    End If
                End If
            Next

            If col = -1 Then
                unbounded = True
                Return Nothing
            End If

            Return New Element(row, col)
        End Function

        ''' <summary>
        ''' A row is fractional when its right-hand side has a nonzero fractional numerator. The
        ''' column basic in that row is reported only if it is below the number of solution
        ''' variables; otherwise that row is passed over and the scan moves on.
        ''' </summary>
        Private Shared Function IsLpSolutionInteger(ByRef lp As LinearProgram, Optional ByRef index As Integer = -1) As Boolean
            If lp.Solution Is Nothing Then
                index = -1
                Return False
            End If

            For i As Integer = 0 To lp.Constraints.Count - 1
                If lp.Constraints(i).B.NumeratorFracPart <> 0 Then 'The element on the rhs is not an integer, check if it is a basis
                    Dim rowIndex As Integer = -1
                    For j As UInteger = 0 To lp.A.M - 1
                        If lp.A.Columns(j).IsNaturalBasis(rowIndex) AndAlso rowIndex = i Then
                            ' Columns at or beyond the number of solution variables are not reported
                            ' as fractional.
                            If j > lp.Solution.Variables.Count - 1 Then Exit For
                            index = CInt(j)
                            Return False
                        End If
                    Next
                End If
            Next

            index = -1
            Return True
        End Function

        ''' <summary>
        ''' Finds the row in which the given column is basic and builds the cut from it, or returns
        ''' Nothing if the column is not basic.
        ''' </summary>
        Private Shared Function CreateGomoryCut(ByRef lp As LinearProgram, ByVal variableIndex As Integer) As LpRow
            Dim locationIndex As Integer = -1
            If Not lp.A.Columns(CUInt(variableIndex)).IsNaturalBasis(locationIndex) Then Return Nothing
            Return CreateGomoryCut(lp.Constraints(locationIndex))
        End Function

        ''' <summary>
        ''' Works on a clone so the tableau row is kept. Each coefficient and the right-hand side
        ''' are replaced by their fractional parts, and the result is a ≥ cut.
        ''' </summary>
        Private Shared Function CreateGomoryCut(ByRef constraint As LpRow) As LpRow
            Dim gomoryconstraint As LpRow = CType(constraint.Clone(), LpRow)
            For i As Integer = 0 To gomoryconstraint.ARow.Values.Count - 1
                gomoryconstraint.ARow.Values(i) = CreateGomoryFraction(gomoryconstraint.ARow.Values(i))
            Next
            gomoryconstraint.B = CreateGomoryFraction(gomoryconstraint.B)
            gomoryconstraint.ConstrainedTo = ConstraintTypes.GreaterThanOrEqualTo
            Return gomoryconstraint
        End Function

        ''' <summary>
        ''' Returns the fractional part in [0, 1). 7/4 gives 3/4, -7/4 gives 1 - 3/4 = 1/4 (because
        ''' -7/4 = -2 + 1/4), and an integer gives 0.
        ''' </summary>
        Private Shared Function CreateGomoryFraction(ByVal f As Fractions.LFraction) As Fractions.LFraction
            If f.NumeratorFracPart = 0 Then
                Return New Fractions.LFraction(0, f.Format)
            ElseIf f > 0 Then
                Return New Fractions.LFraction(f.NumeratorFracPart, f.DenominatorFracPart, f.Format)
            Else
                Return 1 - New Fractions.LFraction(System.Math.Abs(f.NumeratorFracPart), f.DenominatorFracPart, f.Format)
            End If
        End Function

        ''' <summary>
        ''' Finds the row in which the given column is basic and builds the complement from it, or
        ''' returns Nothing if the column is not basic.
        ''' </summary>
        Private Shared Function CreateGomoryCutComplement(ByRef lp As LinearProgram, ByVal variableIndex As Integer) As LpRow
            Dim locationIndex As Integer = -1
            If Not lp.A.Columns(CUInt(variableIndex)).IsNaturalBasis(locationIndex) Then Return Nothing
            Return CreateGomoryCutComplement(lp.Constraints(locationIndex))
        End Function

        ''' <summary>
        ''' The complement floors every coefficient and the right-hand side of a cloned row and
        ''' makes it a ≤ row. 7/4 floors to 1 and -7/4 to -2.
        ''' </summary>
        Private Shared Function CreateGomoryCutComplement(ByRef constraint As LpRow) As LpRow
            Dim gomoryconstraintcomplement As LpRow = CType(constraint.Clone(), LpRow)
            For i As Integer = 0 To gomoryconstraintcomplement.ARow.Values.Count - 1
                gomoryconstraintcomplement.ARow.Values(i) = MathFunctions.Floor(gomoryconstraintcomplement.ARow.Values(i))
            Next
            gomoryconstraintcomplement.B = MathFunctions.Floor(gomoryconstraintcomplement.B)
            gomoryconstraintcomplement.ConstrainedTo = ConstraintTypes.LessThanOrEqualTo
            Return gomoryconstraintcomplement
        End Function

        ''' <summary>
        ''' Dispatches to the chosen strengthening; any other technique throws
        ''' NotImplementedException.
        ''' </summary>
        Private Shared Function StrengthenGomoryCut(ByRef gc As LpRow, Optional ByVal technique As StrengtheningTechniques = StrengtheningTechniques.T) As Boolean
            Select Case technique
                Case StrengtheningTechniques.T : Return StrengtheningT(gc)
                Case StrengtheningTechniques.Strong : Return StrengtheningStrong(gc)
                Case Else : Throw New System.NotImplementedException
            End Select
        End Function

        ''' <summary>
        ''' Applies only when the cut's right-hand side is below 1/2. t is the largest integer with
        ''' t·B &lt; 1: B = 1/3 gives 1/B = 3 and t = 2, while B = 2/7 gives 1/B = 7/2 and t = 3.
        ''' The cut is scaled by t and its fractional parts are taken again.
        ''' </summary>
        Private Shared Function StrengtheningT(ByRef gc As LpRow) As Boolean
            If Not (gc.B < 0.5) Then Return False
            Dim value As Fractions.LFraction = 1 / gc.B
            Dim t As Integer
            If value.NumeratorFracPart = 0 Then
                t = CInt(value.IntegerPart - 1)
            Else
                t = CInt(value.IntegerPart)
            End If
            gc = CreateGomoryCut(t * gc)
            Return True
        End Function

        ''' <summary>
        ''' Each nonzero coefficient is replaced using the cut's right-hand side, and zero
        ''' coefficients stay zero.
        ''' </summary>
        Private Shared Function StrengtheningStrong(ByRef gc As LpRow) As Boolean
            For i As Integer = 0 To gc.Variables.Count - 1
                If gc.ARow.Values(i) = 0 Then Continue For
                gc.ARow.Values(i) = CreateStrongCutFraction(gc.B, gc.ARow.Values(i))
            Next
            Return True
        End Function

        ''' <summary>
        ''' The caller passes the cut's right-hand side first and the coefficient second. With a =
        ''' 1/4 and b = 1/2, the result is min(1/4, 1/2 × (3/4) / (1/2)) = min(1/4, 3/4) = 1/4.
        ''' </summary>
        Private Shared Function CreateStrongCutFraction(a As Fractions.LFraction, b As Fractions.LFraction) As Fractions.LFraction
            Return MathFunctions.Min(a, b * ((1 - a) / (1 - b)))
        End Function
    End Class
End Namespace
