' Wraps a Row of solution values together with one variable type per value, and renders it as a
' list of label=value pairs. Every constructor stores the result of the given Row's Clone, not the
' Row itself. The format setters pass changes on to the wrapped Row, so its own renderers follow
' this object's formats. Element changes update the values and the variable types at the same
' index, so the two stay aligned by position. Equality looks only at the wrapped rows.
Imports Talmedor.Math.Optimization.Enums
Imports Talmedor.Math.LinearAlgebra.Enums
Imports Talmedor.Math.LinearAlgebra
Imports Talmedor.Math.Fractions
Imports Talmedor.Math.Fractions.Enums

Namespace Math.Optimization
Public Class SolutionRow
    Inherits RowTyped
    'Clone
    Private ReadOnly _solution As Row
    Public Overrides Function Clone() As Object
        ' Passes a clone of the wrapped row and a fresh array of the variable types, so the copy
        ' does not share the type list with this object.
        Return New SolutionRow(_solution.Clone, _Variables.ToArray, _FractionFormat, _MatrixElementFormat)
    End Function
    Public ReadOnly Property Solution As Row
        Get
            Return _solution
        End Get
    End Property
    'Constructor
    Public Sub New(ByVal sol As Row)
        ' Gives every value a Normal type and copies both formats from sol into the fields only,
        ' leaving the clone's own formats as they are.
        MyBase.New(sol.M)
        _solution = sol.Clone
        _FractionFormat = sol.FractionFormat
        _MatrixElementFormat = sol.MatrixElementFormat
    End Sub
    Public Sub New(ByVal sol As Row, ByVal format As FractionFormats)
        ' Forces the Solution format. The setters are then called because the base constructor
        ' only wrote the fields, and the wrapped clone must get the formats too.
        MyBase.New(CInt(sol.M), format, MatrixFormats.Solution)
        _solution = sol.Clone
        SetFractionFormat(format)
        SetMatrixToStringFormat(MatrixFormats.Solution)
    End Sub
    Public Sub New(ByVal sol As Row, ByVal format As FractionFormats, ByVal mFormat As MatrixFormats)
        ' As above, but the caller picks the matrix format.
        MyBase.New(CInt(sol.M), format, mFormat)
        _solution = sol.Clone
        SetFractionFormat(format)
        SetMatrixToStringFormat(mFormat)
    End Sub
    Public Sub New(ByVal sol As Row, ByVal varTypes As VariableTypes())
        ' varTypes should have one entry per value, because rendering looks up Variables by each
        ' value's position.
        MyBase.New(varTypes)
        _solution = sol.Clone
        ' The fraction format is copied from sol into the field only. The matrix format is forced
        ' to Solution through the setter, so it does reach the clone.
        _FractionFormat = sol.FractionFormat
        SetMatrixToStringFormat(MatrixFormats.Solution)
    End Sub
    Public Sub New(ByVal sol As Row, ByVal varTypes As VariableTypes(), ByVal format As FractionFormats)
        MyBase.New(varTypes, format, MatrixFormats.Solution)
        _solution = sol.Clone
        SetFractionFormat(format)
        SetMatrixToStringFormat(MatrixFormats.Solution)
    End Sub
    Public Sub New(ByVal sol As Row, ByVal varTypes As VariableTypes(), ByVal format As FractionFormats, ByVal mFormat As MatrixFormats)
        MyBase.New(varTypes, format, mFormat)
        _solution = sol.Clone
        SetFractionFormat(format)
        SetMatrixToStringFormat(mFormat)
    End Sub

    'Fraction representation
    Public Overrides Sub SetFractionFormat(format As FractionFormats)
        ' Keeps this object and the wrapped row on the same fraction format.
        _FractionFormat = format
        _solution.SetFractionFormat(format)
    End Sub
    'Matrix representation
    Public Overrides Sub SetMatrixToStringFormat(format As MatrixFormats)
        _MatrixElementFormat = format
        ' Assigns through the row's property, which may skip its own setter when the row already
        ' has this format.
        _solution.MatrixElementFormat = format
    End Sub
    'Matrix to string
    Public Overrides Function ToStringMatrix() As String
        Return _solution.ToStringMatrix
    End Function

    Public Overrides Function ToStringNoBrackets() As String
        Return _solution.ToStringNoBrackets
    End Function

    Public Overrides Function ToStringEquation() As String
        ' Equation and ShortEquation both give the label=value list.
        Return ToStringSolution()
    End Function

    Public Overrides Function ToStringDraw() As String
        ' Draw uses the row's no-brackets form.
        Return _solution.ToStringNoBrackets
    End Function

    Public Overrides Function ToStringShortEquation() As String
        Return ToStringSolution()
    End Function

    Public Overrides Function ToStringSolution() As String
        Dim result As String = String.Empty
        ' Starts every per-type counter at zero, so labels are numbered per type in value order.
        ' Values [3, 0, 5] with types [Normal, Slack, Solution] render as x₁=3, s₁=0, z=5, with
        ' each value shown by its own ToString. A row with no values gives an empty string.
        Dim varCount As Dictionary(Of VariableTypes, UInteger) = New Dictionary(Of VariableTypes, UInteger) From
            {
                {Enums.VariableTypes.Normal, 0},
                {Enums.VariableTypes.Artificial, 0},
                {Enums.VariableTypes.Slack, 0},
                {Enums.VariableTypes.Surplus, 0},
                {Enums.VariableTypes.ReducedCostCoefficient, 0},
                {Enums.VariableTypes.Solution, 0},
                {Enums.VariableTypes.Constant, 0}
            }
        For x As Int64 = 0 To _solution.M - 1
            ' Only the last pair has no trailing ", ".
            If x = _solution.M - 1 Then
                result &= String.Format("{1}={0}", _solution.Values(x).ToString, DetermineVariableType(x, varCount))
            Else
                result &= String.Format("{1}={0}, ", _solution.Values(x).ToString, DetermineVariableType(x, varCount))
            End If
        Next
        Return result
    End Function
    'Element manipulation
    Public Overrides Sub InsertElement(value As LFraction, index As Integer, type As VariableTypes)
        ' A negative index appends. Otherwise the value and its type are inserted at the same
        ' position, so later entries shift together.
        If index < 0 Then
            _solution.Values.Add(value.Clone)
            Variables.Add(type)
        Else
            _solution.Values.Insert(index, value.Clone)
            Variables.Insert(index, type)
        End If
    End Sub

    Public Overrides Sub AddElement(value As LFraction, type As VariableTypes)
        _solution.Values.Add(value.Clone)
        Variables.Add(type)
    End Sub

    Public Overrides Sub RemoveElement(index As Integer)
        ' Removes the value and its type at the same index so positions stay aligned.
        _solution.Values.RemoveAt(index)
        Variables.RemoveAt(index)
    End Sub

    'Operator
    Public Shared Operator =(a As SolutionRow, b As SolutionRow) As Boolean
        ' Two Nothing operands are equal, and exactly one Nothing is unequal, before any field is
        ' read.
        If a Is Nothing AndAlso b Is Nothing Then Return True
        If a Is Nothing OrElse b Is Nothing Then Return False

        ' Only the wrapped rows are compared with Row's = operator. Variable types and formats
        ' play no part.
        If a._solution = b._solution Then
            Return True
        End If
        Return False
    End Operator

    Public Shared Operator <>(a As SolutionRow, b As SolutionRow) As Boolean
        ' Defined as the negation of =, so it handles Nothing the same way.
        Return Not (a = b)
    End Operator
End Class
End Namespace
