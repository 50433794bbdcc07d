Imports Talmedor.Math.Fractions
Imports Talmedor.Math.LinearAlgebra
Imports Talmedor.Math.Optimization
Imports Talmedor.Math.Optimization.Enums
Imports Xunit

Public Class FractionTests
    <Fact>
    Public Sub ArithmeticReducesAndKeepsTheSignOnTheNumerator()
        ' 1/2 + 1/3 = 3/6 + 2/6 = 5/6, which is already reduced.
        Dim sum = New LFraction(1, 2) + New LFraction(1, 3)
        Assert.Equal(5L, sum.Numerator)
        Assert.Equal(6L, sum.Denominator)
        ' 2/4 - 3/4 = -1/4.
        Dim diff = New LFraction(1, 2) - New LFraction(3, 4)
        Assert.True(diff = New LFraction(-1, 4))
        ' 2/-4 reduces to 1/-2, and the sign moves up to give -1/2.
        Assert.True(New LFraction(2, -4) = New LFraction(-1, 2))
        ' 6/12 reduces to 1/2.
        Assert.True(New LFraction(2, 3) * New LFraction(3, 4) = New LFraction(1, 2))
        ' Dividing by 1/4 multiplies by 4: 1/2 * 4 = 2.
        Assert.True(New LFraction(1, 2) / New LFraction(1, 4) = New LFraction(2))
        ' 9/12 > 8/12.
        Assert.True(New LFraction(3, 4) > New LFraction(2, 3))
        ' 7/2 = 3.5, whose integer part is 3.
        Assert.Equal(3L, New LFraction(7, 2).IntegerPart)
        ' Invert swaps numerator and denominator and keeps the sign on the numerator: -2/3 becomes
        ' -3/2.
        Assert.True(New LFraction(-2, 3).Invert() = New LFraction(-3, 2))
    End Sub

    <Fact>
    Public Sub ZeroTakesPartInSumsAndComparisons()
        Dim zero As New LFraction(0)
        Assert.True(zero + New LFraction(1, 2) = New LFraction(1, 2))
        Assert.True(New LFraction(1, 2) - New LFraction(1, 2) = zero)
        ' "0/5" parses to zero, and it equals LFraction(0) even though it is written with another
        ' denominator.
        Assert.True(New LFraction("0/5") = zero)
        Assert.True(New LFraction(-1, 2) < zero)
        ' Division by a zero fraction throws DivideByZeroException.
        Assert.Throws(Of DivideByZeroException)(Function() New LFraction(1, 2) / zero)
        ' The same with a whole number on either side.
        Assert.True(zero + 5L = New LFraction(5))
        Assert.True(3L - zero = New LFraction(3))
        Assert.True(zero > -1L)
        Assert.True(5L > New LFraction(1, 2))
    End Sub

    <Fact>
    Public Sub ParsesIntegersFractionsAndMixedNumbers()
        Assert.True(New LFraction("-7") = New LFraction(-7))
        ' Spaces around the numbers and the slash are ignored, and 6/8 reduces to 3/4.
        Assert.True(New LFraction(" 6 / 8 ") = New LFraction(3, 4))
        ' The minus applies to the whole mixed number: -(2 + 1/3) = -7/3, not -2 + 1/3.
        Assert.True(New LFraction("-2 1/3") = New LFraction(-7, 3))
        Dim result As LFraction = Nothing
        ' TryParse returns False for a zero denominator, for text that is not a number, and for a
        ' numerator with 20 digits, beyond Long's 19-digit range.
        Assert.False(LFraction.TryParse("5/0", result))
        Assert.False(LFraction.TryParse("abc", result))
        Assert.False(LFraction.TryParse("99999999999999999999/2", result))
        ' The constructor throws instead: ArgumentException for the malformed "1//2", and
        ' DivideByZeroException for "5/0".
        Assert.Throws(Of ArgumentException)(Function() New LFraction("1//2"))
        Assert.Throws(Of DivideByZeroException)(Function() New LFraction("5/0"))
    End Sub
End Class

Public Class MatrixTests
    <Fact>
    Public Sub MultipliesTransposesAndSolves()
        ' Rows are separated by ';' and entries by ','.
        Dim a As New Matrix("[1, 2; 3, 4]")
        Dim b As New Matrix("[0, 1; 1, 0]")
        ' b swaps a's columns: a * b = [2, 1; 4, 3].
        Dim p = a * b
        ' GetElement counts from 1: (1,1) = 2 and (2,2) = 3.
        Assert.True(p.GetElement(1, 1) = New LFraction(2))
        Assert.True(p.GetElement(2, 2) = New LFraction(3))
        ' a.T = [1, 3; 2, 4], so entry (1,2) is 3.
        Assert.True(a.T.GetElement(1, 2) = New LFraction(3))
        Dim d As LFraction = Nothing
        Assert.True(MatrixOperations.TryDetermineDeterminant(a, d))
        ' 1*4 - 2*3 = -2.
        Assert.True(d = New LFraction(-2))
        Dim x As Column = Nothing
        ' Solves x + 2y = 5 and 3x + 4y = 11: x = 1 and y = 2 (1 + 4 = 5, 3 + 8 = 11).
        Assert.True(MatrixOperations.TrySolveLinearSystem(a, New Column("[5; 11]"), x))
        ' Values counts from 0, unlike GetElement.
        Assert.True(x.Values(0) = New LFraction(1))
        Assert.True(x.Values(1) = New LFraction(2))
        ' A 2x3 matrix times a 3-entry column gives a 2-entry column.
        Assert.Equal(2UI, (New Matrix("[1, 2, 3; 4, 5, 6]") * New Column("[1; 1; 1]")).N)
    End Sub

    <Fact>
    Public Sub GaussJordanReducesToTheIdentity()
        Dim a As New Matrix("[2, 4; 1, 3]")
        ' The determinant 2*3 - 4*1 = 2 is not zero, so the reduction reaches the identity.
        Dim r = MatrixOperations.GaussJordanReduction(a)
        Assert.True(r.GetElement(1, 1) = New LFraction(1))
        Assert.True(r.GetElement(1, 2) = New LFraction(0))
        Assert.True(r.GetElement(2, 2) = New LFraction(1))
        ' Indexing with 0UI reaches the same top-left entry that GetElement(1, 1) names.
        Assert.True(r(0UI).Values(0) = New LFraction(1))
    End Sub

    <Fact>
    Public Sub SingularMatricesHaveNoInverse()
        ' Both determinants are zero (1*4 - 2*2 and 1*1 - 1*1), so the overload without an output
        ' reports False.
        Assert.False(MatrixOperations.TryDetermineInverse(New Matrix("[1, 2; 2, 4]")))
        Assert.False(MatrixOperations.TryDetermineInverse(New Matrix("[1, 1; 1, 1]")))
        Dim i As Matrix = Nothing
        ' The inverse of diag(2, 4) is diag(1/2, 1/4).
        Assert.True(MatrixOperations.TryDetermineInverse(New Matrix("[2, 0; 0, 4]"), i))
        Assert.True(i.GetElement(2, 2) = New LFraction(1, 4))
    End Sub
End Class

Public Class LinearProgramTests
    ''' <summary>
    ''' This overload makes every variable non-negative.
    ''' </summary>
    Private Shared Function Lp(objective As String, type As ObjectiveTypes, ParamArray rows As (String, Long, ConstraintTypes)()) As LinearProgram
        Return Lp(True, objective, type, rows)
    End Function

    ''' <summary>
    ''' Each tuple is (coefficient row, right-hand side, constraint type).
    ''' </summary>
    Private Shared Function Lp(nonNegative As Boolean, objective As String, type As ObjectiveTypes, ParamArray rows As (String, Long, ConstraintTypes)()) As LinearProgram
        Dim constraints As New List(Of LpRow)
        For Each r In rows
            constraints.Add(New LpRow(New Row(r.Item1), New LFraction(r.Item2), r.Item3))
        Next
        Return New LinearProgram(New ObjectiveRow(New Row(objective), type), constraints, nonNegative)
    End Function

    <Fact>
    Public Sub SimplexFindsTheOptimumOfAMaximization()
        ' max 3x + 5y, x <= 4, 2y <= 12, 3x + 2y <= 18: x = 2, y = 6, value 36.
        Dim rows = {("[1, 0]", 4L, ConstraintTypes.LessThanOrEqualTo),
                    ("[0, 2]", 12L, ConstraintTypes.LessThanOrEqualTo),
                    ("[3, 2]", 18L, ConstraintTypes.LessThanOrEqualTo)}
        ' At x = 2, y = 6: 2 <= 4, 12 <= 12, 6 + 12 <= 18, and 3*2 + 5*6 = 36.
        Dim p = Lp("[3, 5]", ObjectiveTypes.Maximization, rows)
        Assert.True(LpOperations.Simplex(p))
        Assert.Equal("36", p.OptimalValue.ToString())
        ' Whole values print without a denominator, and variables print with subscript indices.
        Assert.Equal("x₁=2, x₂=6", p.Solution.ToString())
        ' A constant 10 in the objective is added to the optimum, also on a copy.
        Dim withConstant As New LinearProgram(New ObjectiveRow(New Row("[3, 5, 10]"), ObjectiveTypes.Maximization, {VariableTypes.Normal, VariableTypes.Normal, VariableTypes.Constant}), Lp("[3, 5]", ObjectiveTypes.Maximization, rows).Constraints, True)
        Assert.True(LpOperations.Simplex(withConstant))
        Dim copy = CType(withConstant.Clone(), LinearProgram)
        ' CreateSolution rebuilds the optimum on the clone, which must still include the constant.
        copy.CreateSolution()
        Assert.Equal("46", copy.OptimalValue.ToString())
    End Sub

    <Fact>
    Public Sub SimplexSolvesMinimizationWithGreaterThanRowsThroughPhaseOne()
        ' min 2x + 3y, x + y >= 4, x + 3y >= 6: x = 3, y = 1, value 9.
        Dim p = Lp("[2, 3]", ObjectiveTypes.Minimization,
                   ("[1, 1]", 4L, ConstraintTypes.GreaterThanOrEqualTo),
                   ("[1, 3]", 6L, ConstraintTypes.GreaterThanOrEqualTo))
        ' Greater-than rows give no ready starting basis, so a first phase is needed. At x = 3, y
        ' = 1: 4 >= 4, 3 + 3 >= 6, and 2*3 + 3*1 = 9.
        Assert.True(LpOperations.Simplex(p))
        Assert.True(p.OptimalValue = New LFraction(9))
    End Sub

    <Fact>
    Public Sub SimplexSplitsFreeVariables()
        ' min x + y, x + y >= -3, y >= 0, x free: x = -3, value -3.
        Dim p = Lp(False, "[1, 1]", ObjectiveTypes.Minimization,
                   ("[1, 1]", -3L, ConstraintTypes.GreaterThanOrEqualTo),
                   ("[0, 1]", 0L, ConstraintTypes.GreaterThanOrEqualTo))
        ' With nonNegative False, the row y >= 0 bounds y, leaving x as the one free variable.
        Assert.Single(p.GetFreeVariables())
        Assert.True(LpOperations.Simplex(p))
        ' x = -3, y = 0 gives -3 + 0.
        Assert.Equal("-3", p.OptimalValue.ToString())
    End Sub

    <Fact>
    Public Sub SimplexReportsUnboundedAndInfeasiblePrograms()
        ' x - y <= 1 lets x and y grow together without limit, so Simplex returns False.
        Dim unbounded = Lp("[1, 1]", ObjectiveTypes.Maximization, ("[1, -1]", 1L, ConstraintTypes.LessThanOrEqualTo))
        Assert.False(LpOperations.Simplex(unbounded))
        ' x + y <= 1 and x + y >= 3 cannot both hold.
        Dim infeasible = Lp("[1, 1]", ObjectiveTypes.Maximization,
                            ("[1, 1]", 1L, ConstraintTypes.LessThanOrEqualTo),
                            ("[1, 1]", 3L, ConstraintTypes.GreaterThanOrEqualTo))
        Assert.False(LpOperations.Simplex(infeasible))
    End Sub

    <Fact>
    Public Sub GomoryCutsLeadToAnIntegerOptimum()
        ' max x + y, 2x + 2y <= 3 (x, y integer): relaxation 3/2, integer optimum 1.
        Dim p = Lp("[1, 1]", ObjectiveTypes.Maximization, ("[2, 2]", 3L, ConstraintTypes.LessThanOrEqualTo))
        ' Collects each step's state so the phases used can be checked afterwards.
        Dim states As New LpStateList()
        Assert.True(LpOperations.GomoryCuttingPlane(p, states))
        Assert.True(p.OptimalValue = New LFraction(1))
        ' The run must record both a GomoryCut step and a Dual step on its way to the integer
        ' optimum.
        Assert.Contains(states.States, Function(s) s.Phase = LinearProgramPhases.GomoryCut)
        Assert.Contains(states.States, Function(s) s.Phase = LinearProgramPhases.Dual)
    End Sub
End Class
