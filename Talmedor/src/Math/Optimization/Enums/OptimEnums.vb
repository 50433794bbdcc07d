' Enums for linear optimisation: constraint relations, objective direction, strengthening
' technique, variable roles and solver phases. Phases are numbered in the order a run can pass
' through them, from Start at 1 to Dual at 13.
Namespace Math.Optimization.Enums

#Region "Enums"

#Region "ConstraintTypes Enum"

    ''' <summary>
    ''' Unset is zero, the default, and the three relations are single bits 1, 2 and 4.
    ''' </summary>
    Public Enum ConstraintTypes
        Unset = 0
        [Equal] = 1
        LessThanOrEqualTo = 2
        GreaterThanOrEqualTo = 4
    End Enum

#End Region

#Region "ObjectiveTypes Enum"

    Public Enum ObjectiveTypes
        Minimization = 1
        Maximization = 2
    End Enum

#End Region

#Region "StrengtheningTechniques Enum"

    Public Enum StrengtheningTechniques
        T = 1
        [Strong] = 2
    End Enum

#End Region

#Region "VariableTypes Enum"

    ''' <summary>
    ''' Variable roles are sequential codes 1 to 7, so each value is one role, not a mix.
    ''' </summary>
    Public Enum VariableTypes
        Normal = 1
        [Constant] = 2
        [Slack] = 3
        [Surplus] = 4
        [Artificial] = 5
        [ReducedCostCoefficient] = 6
        Solution = 7
    End Enum

#End Region

#Region "LinearProgramPhases Enum"

    ''' <summary>
    ''' Phase codes grouped by stage: standard-form conversion, the two phases, outcomes, Gomory
    ''' cuts and the dual steps.
    ''' </summary>
    Public Enum LinearProgramPhases
        Start = 1

        ConversionToStandard = 2

        Phase1 = 3
        Phase1RevertToOriginal = 4
        Phase2 = 5

        SolutionFeasible = 6
        SolutionInfeasible = 7

        SolutionUnbounded = 8

        GomoryCut = 9
        GomoryCutInfeasible = 10
        GomoryCutFeasible = 11

        DualStart = 12
        Dual = 13
    End Enum

#End Region

#End Region

End Namespace
