Option Explicit On
Option Strict On
Imports Talmedor.Math.Fractions
Imports Talmedor.Math.LinearAlgebra

Namespace Math.Optimization
    ''' <summary>
    ''' represents a row of an optimization problem
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ObjectiveRow
        Inherits RowTyped

        ''' <summary>
        ''' The copy gets its own array of variable types and the current fraction format. The
        ''' constructor also clones the objective function, so the copy and this row can be edited
        ''' independently.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Return New ObjectiveRow(CType(Me._objectiveFunction.Clone, Row), Me._objectiveType, Me.Variables.ToArray, Me._FractionFormat)
        End Function
#Region "variables and properties"

        ''' <summary>
        ''' Position i of this row's Values belongs to position i of Variables. Every insert, add
        ''' and remove below changes both lists together to keep them aligned.
        ''' </summary>
        Private _objectiveFunction As Row

        ''' <summary>
        ''' Gets the row represent the objective function
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ObjectiveFunction() As Row
            Get
                Return Me._objectiveFunction
            End Get
        End Property

        Private _objectiveType As Enums.ObjectiveTypes

        ''' <summary>
        ''' Determines if the objective function is looking for the min or max.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ObjectiveType() As Enums.ObjectiveTypes
            Get
                Return Me._objectiveType
            End Get
        End Property

        ''' <summary>
        ''' Determines if the ObjectiveFunction contains constant values.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ContainsConstants() As Boolean
            Get
                Dim va As Enums.VariableTypes
                ' Returns on the first constant found. A row with no elements or no constants
                ' gives False.
                For Each va In Me._Variables
                    If va = Enums.VariableTypes.Constant Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Gets the amount of constants inside the objective row.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ConstantsCount() As UInt32
            Get
                ' Counts positions typed Constant, so the result is never larger than the number
                ' of variable types.
                Dim al As UInt32 = 0UI
                Dim va As Enums.VariableTypes
                For Each va In Me._Variables
                    If va = Enums.VariableTypes.Constant Then
                        al += 1UI
                    End If
                Next
                Return al
            End Get
        End Property

        ''' <summary>
        ''' Number of positions that are not constants, e.g. 5 values of which 2 are constants gives
        ''' 3. This matches the length returned by GetVariablesWithoutConstants.
        ''' </summary>
        Public ReadOnly Property M() As UInt32
            Get
                Return Me._objectiveFunction.M - Me.ConstantsCount
            End Get
        End Property

        ''' <summary>
        ''' Gets the sum of the constants' values.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ConstantValue() As LFraction
            Get
                ' Starts from zero in the row's fraction format, so a row without constants yields
                ' 0. Values are read by the index of Variables, which relies on both lists being
                ' aligned.
                Dim re As New LFraction(0, Me._FractionFormat)
                For i As Integer = 0 To Me._Variables.Count - 1
                    If Me._Variables(i) = Enums.VariableTypes.Constant Then
                        re += Me._objectiveFunction.Values(i)
                    End If
                Next
                Return re
            End Get
        End Property

#End Region
#Region "New"

        ''' <summary>
        ''' initializes a new ObjectiveRow
        ''' </summary>
        ''' <param name="objFunction">the base objective function of the problem as a row</param>
        ''' <param name="problemType">the type of optimization problem maximization or minimization</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal objFunction As Row, ByVal problemType As Enums.ObjectiveTypes)
            ' The base gets default formats, but the lines below replace them with the objective
            ' function's own formats.
            MyBase.New(CInt(objFunction.M), Fractions.Enums.FractionFormats.SubScriptIntegerFraction, LinearAlgebra.Enums.MatrixFormats.Equation)
            ' Keeps the result of Clone, not the caller's row reference.
            Me._objectiveFunction = CType(objFunction.Clone, Row)
            Me._objectiveType = problemType
            Me._FractionFormat = Me._objectiveFunction.FractionFormat
            Me._MatrixElementFormat = Me._objectiveFunction.MatrixElementFormat
        End Sub

        ''' <summary>
        ''' Initializes a new ObjectiveRow.
        ''' </summary>
        ''' <param name="objFunction">The Row, containing the objective etc..</param>
        ''' <param name="problemType">The problem type: minimization or maximization</param>
        ''' <param name="format">The format the fractions should be formated as.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal objFunction As Row, ByVal problemType As Enums.ObjectiveTypes, ByVal format As Fractions.Enums.FractionFormats)
            MyBase.New(CInt(objFunction.M), format, LinearAlgebra.Enums.MatrixFormats.Equation)
            Me._objectiveFunction = CType(objFunction.Clone, Row)
            Me._objectiveType = problemType
            ' Pushes the given format into the stored objective function too, so it overrides
            ' whatever format objFunction had.
            Me.SetFractionFormat(format)
        End Sub

        ''' <summary>
        ''' initializes a new ObjectiveRow
        ''' </summary>
        ''' <param name="objFunction">the base objective function of the problem as a row</param>
        ''' <param name="problemType">the type of optimization problem maximization or minimization</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal objFunction As Row, ByVal problemType As Enums.ObjectiveTypes, ByVal varTypes() As Enums.VariableTypes)
            ' The variable types come from varTypes. The formats are again taken from objFunction,
            ' not from the defaults given to the base.
            MyBase.New(varTypes, Fractions.Enums.FractionFormats.SubScriptIntegerFraction, LinearAlgebra.Enums.MatrixFormats.Equation)
            Me._objectiveFunction = CType(objFunction.Clone, Row)
            Me._objectiveType = problemType
            Me._FractionFormat = Me._objectiveFunction.FractionFormat
            Me._MatrixElementFormat = Me._objectiveFunction.MatrixElementFormat
        End Sub

        ''' <summary>
        ''' Initializes a new ObjectiveRow.
        ''' </summary>
        ''' <param name="objFunction">The Row, containing the objective etc..</param>
        ''' <param name="problemType">The problem type: minimization or maximization</param>
        ''' <param name="format">The format the fractions should be formated as.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal objFunction As Row, ByVal problemType As Enums.ObjectiveTypes, ByVal varTypes() As Enums.VariableTypes, ByVal format As Fractions.Enums.FractionFormats)
            MyBase.New(varTypes, format, LinearAlgebra.Enums.MatrixFormats.Equation)
            Me._objectiveFunction = CType(objFunction.Clone, Row)
            Me._objectiveType = problemType
            Me.SetFractionFormat(format)
        End Sub

#End Region
#Region "functions/subs"
        ''' <summary>
        ''' Sets the FractionFormat of the ObjectiveRow and its objective function to format
        ''' </summary>
        ''' <param name="format"></param>
        ''' <remarks></remarks>
        Public Overrides Sub SetFractionFormat(ByVal format As Fractions.Enums.FractionFormats)
            ' Sets this row's format and the objective function's format together, so ToString and
            ' ConstantValue print in the same format.
            Me._FractionFormat = format
            Me._objectiveFunction.SetFractionFormat(format)
        End Sub

        Public Overrides Sub SetMatrixToStringFormat(ByVal format As LinearAlgebra.Enums.MatrixFormats)
            Me._MatrixElementFormat = format
            Me._objectiveFunction.MatrixElementFormat = format
        End Sub

        Public Overrides Function ToString() As String
            Dim rstr As String = String.Empty
            Dim VariableNumberPerType As New Dictionary(Of Enums.VariableTypes, UInt32) From {{Enums.VariableTypes.Normal, 0UI},
                                                                        {Enums.VariableTypes.Artificial, 0UI},
                                                                        {Enums.VariableTypes.Slack, 0UI},
                                                                        {Enums.VariableTypes.Surplus, 0UI},
                                                                        {Enums.VariableTypes.ReducedCostCoefficient, 0UI},
                                                                        {Enums.VariableTypes.Solution, 0UI},
                                                                        {Enums.VariableTypes.Constant, 0UI}}
            ' Any objective type other than these two gets no prefix.
            Select Case Me._objectiveType
                Case Enums.ObjectiveTypes.Minimization
                    rstr &= "min.: "
                Case Enums.ObjectiveTypes.Maximization
                    rstr &= "max.: "
            End Select

            ' The first coefficient is printed with its own sign. Later ones get "+ " or "- "
            ' followed by the absolute value, e.g. values 3, -2, 5 print as "3… - 2… + 5…". The
            ' counters above start at zero on every call.
            For i = 0 To Me._objectiveFunction.M - 1
                If i = 0 Then
                    rstr &= String.Format("{0}{1} ",
                                          Me._objectiveFunction.Values(0).ToString,
                                          Me.DetermineVariableType(CUInt(i), VariableNumberPerType))
                ElseIf i = Me._objectiveFunction.M - 1 Then
                    ' The last term has no trailing space. With a single element only the first
                    ' branch runs, so the output ends in a space.
                    rstr &= String.Format("{0}{1}",
                                    IIf(Me._objectiveFunction.Values(CInt(i)) >= 0, "+ " & Me._objectiveFunction.Values(CInt(i)).ToString, "- " & (-Me._objectiveFunction.Values(CInt(i))).ToString),
                                    Me.DetermineVariableType(CUInt(i), VariableNumberPerType))
                Else
                    rstr &= String.Format("{0}{1} ",
                                          IIf(Me._objectiveFunction.Values(CInt(i)) >= 0, "+ " & Me._objectiveFunction.Values(CInt(i)).ToString, "- " & (-Me._objectiveFunction.Values(CInt(i))).ToString),
                                          Me.DetermineVariableType(CUInt(i), VariableNumberPerType))
                End If
            Next
            Return rstr
        End Function

        Public Overrides Function ToStringMatrix() As String
            Throw New NotImplementedException
        End Function

        Public Overrides Function ToStringNoBrackets() As String
            Throw New NotImplementedException
        End Function

        Public Overrides Function ToStringEquation() As String
            Throw New NotImplementedException
        End Function

        Public Overrides Function ToStringDraw() As String
            Throw New NotImplementedException
        End Function

        Public Overrides Function ToStringShortEquation() As String
            Throw New NotImplementedException
        End Function

        Public Overrides Function ToStringSolution() As String
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' Inserts an element at the index specified by index.
        ''' </summary>
        ''' <param name="value"></param>
        ''' <param name="index"></param>
        ''' <param name="type"></param>
        ''' <remarks></remarks>
        Public Overrides Sub InsertElement(ByVal value As Fractions.LFraction, ByVal index As Integer, ByVal type As Enums.VariableTypes)
            ' Any negative index appends at the end, the same as AddElement.
            If index < 0 Then
                Me._objectiveFunction.Values.Add(CType(value.Clone, LFraction))
                Me.Variables.Add(type)
                Exit Sub
            End If
            ' The value is cloned, so later changes to the caller's fraction do not reach this
            ' row.
            Me._objectiveFunction.Values.Insert(index, CType(value.Clone, LFraction))
            Me.Variables.Insert(index, type)
        End Sub

        ''' <summary>
        ''' Adds an element to the end of the ObjectiveRow.
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Public Overrides Sub AddElement(ByVal value As Fractions.LFraction, ByVal type As Enums.VariableTypes)
            Me._objectiveFunction.Values.Add(CType(value.Clone, LFraction))
            Me.Variables.Add(type)
        End Sub

        ''' <summary>
        ''' Removes the element at the index specified by index.
        ''' </summary>
        ''' <param name="index"></param>
        ''' <remarks></remarks>
        Public Overrides Sub RemoveElement(ByVal index As Integer)
            ' Values is removed first. If RemoveAt throws for an out-of-range index, Variables is
            ' left unchanged.
            Me._objectiveFunction.Values.RemoveAt(index)
            Me.Variables.RemoveAt(index)
        End Sub

        ''' <summary>
        ''' Removes all constant values from the objective function.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub RemoveConstants()
            ' Walks from the end so that removing an element does not shift the indices still to
            ' be visited. E.g. constants at 1 and 3 are removed at 3, then at 1.
            For i As Integer = Me._Variables.Count - 1 To 0 Step -1
                If Me._Variables(i) = Enums.VariableTypes.Constant Then
                    Me.RemoveElement(i)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Gets all variabels except constants.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetVariablesWithoutConstants() As Enums.VariableTypes()
            ' Keeps the original order of the non-constant types.
            Dim la As New List(Of Enums.VariableTypes)
            For Each va In Me._Variables
                If va <> Enums.VariableTypes.Constant Then
                    la.Add(va)
                End If
            Next
            Return la.ToArray
        End Function

        ''' <summary>
        ''' switches the ObjectiveType and the values inside the ObjectiveFunction
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub SwitchObjectiveType()
            ' Any type other than Maximization becomes Maximization.
            If Me._objectiveType = Enums.ObjectiveTypes.Maximization Then
                Me._objectiveType = Enums.ObjectiveTypes.Minimization
            Else
                Me._objectiveType = Enums.ObjectiveTypes.Maximization
            End If

            ' Negating every coefficient keeps the problem equivalent: maximizing f is the same as
            ' minimizing -f. Constants are negated as well.
            Me._objectiveFunction = -Me._objectiveFunction
        End Sub

        ''' <summary>
        ''' Sets the ObjectiveType of the ObjectiveFunction.
        ''' </summary>
        ''' <param name="objType"></param>
        ''' <remarks></remarks>
        Public Sub SetObjectiveType(ByVal objType As Enums.ObjectiveTypes)
            ' Switches only on a real change, so the coefficients are negated at most once.
            ' Repeating the same call changes nothing.
            If objType <> Me.ObjectiveType Then
                Me.SwitchObjectiveType()
            End If
        End Sub


#End Region
#Region "operators"

        Public Shared Operator =(ByVal a As ObjectiveRow, ByVal b As ObjectiveRow) As Boolean
            ' Variable types are not compared, only the function and the objective type. Both
            ' operands must be non-Nothing, since their fields are read directly.
            If a._objectiveFunction = b._objectiveFunction AndAlso a._objectiveType = b._objectiveType Then
                Return True
            End If
            Return False
        End Operator

        Public Shared Operator <>(ByVal a As ObjectiveRow, ByVal b As ObjectiveRow) As Boolean
            Return Not a = b
        End Operator

#End Region
    End Class
End Namespace
