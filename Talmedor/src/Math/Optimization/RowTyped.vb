' Base for rows whose entries each carry a variable type, holding the list of types plus a
' fraction format and a matrix format shared with subclasses. ToString chooses one of six abstract
' renderers from the matrix format. Changing either format through its property stores it and then
' calls the matching abstract setter, so a subclass can pass the format on to the data it wraps.
' Constructors write the formats straight to the fields instead. DetermineVariableType turns a
' position into a label such as x₁ or s₂, which subclasses use when rendering.
Imports Talmedor.Math.Optimization.Enums
Imports Talmedor.Math.LinearAlgebra.Enums
Imports Talmedor.Math.LinearAlgebra
Imports Talmedor.Math.Fractions
Imports Talmedor.Math.Fractions.Enums

Namespace Math.Optimization
Public MustInherit Class RowTyped
    Implements ICloneable
    'Clone
    Public MustOverride Function Clone() As Object Implements ICloneable.Clone
    'Conversion
    Public Overrides Function ToString() As String
        ' Each known format maps to its own renderer.
        Select Case _MatrixElementFormat
            Case MatrixFormats.Draw
                Return ToStringDraw()
            Case MatrixFormats.Equation
                Return ToStringEquation()
            Case MatrixFormats.MatrixRepresentation
                Return ToStringMatrix()
            Case MatrixFormats.NoBrackets
                Return ToStringNoBrackets()
            Case MatrixFormats.Solution
                Return ToStringSolution()
            Case MatrixFormats.ShortEquation
                Return ToStringShortEquation()
        End Select
        ' Any value not matched above, including an undefined enum value, is rendered in equation
        ' form.
        Return ToStringEquation()
    End Function
    'Fraction representation
    Public MustOverride Sub SetFractionFormat(ByVal format As FractionFormats)
    'Matrix representation
    Public MustOverride Sub SetMatrixToStringFormat(ByVal format As MatrixFormats)
    'Matrix to string
    Public MustOverride Function ToStringMatrix() As String
    Public MustOverride Function ToStringNoBrackets() As String
    Public MustOverride Function ToStringEquation() As String
    Public MustOverride Function ToStringDraw() As String
    Public MustOverride Function ToStringShortEquation() As String
    Public MustOverride Function ToStringSolution() As String
    'Element manipulation
    Public MustOverride Sub AddElement(ByVal value As LFraction, ByVal type As VariableTypes)
    Public MustOverride Sub InsertElement(ByVal value As LFraction, ByVal index As Integer, ByVal type As VariableTypes)
    Public MustOverride Sub RemoveElement(ByVal index As Integer)
    'Variable
    Protected _Variables As List(Of VariableTypes) = New List(Of VariableTypes)

    ''' <summary>
    ''' The list itself is returned, not a copy, so callers that add or remove entries change this
    ''' row's variable types directly.
    ''' </summary>
    Public ReadOnly Property Variables As List(Of VariableTypes)
        Get
            Return _Variables
        End Get
    End Property

    ''' <summary>
    ''' The default matches the default of the constructors' optional format parameter.
    ''' </summary>
    Protected _FractionFormat As FractionFormats = FractionFormats.SubScriptIntegerFraction
    Public Property FractionFormat As FractionFormats
        Get
            Return _FractionFormat
        End Get

        Set(value As FractionFormats)
            ' The abstract setter runs only on a real change, so assigning the current value again
            ' does not re-sync a subclass's wrapped data.
            If Not _FractionFormat = value Then
                _FractionFormat = value
                ' The field is stored before the call, so an override that reads _FractionFormat
                ' already sees the new value.
                SetFractionFormat(_FractionFormat)
            End If
        End Set
    End Property

    Protected _MatrixElementFormat As MatrixFormats = MatrixFormats.Equation
    Public Property MatrixElementFormat As MatrixFormats
        Get
            Return _MatrixElementFormat
        End Get
        Set(value As MatrixFormats)
            ' As with FractionFormat, SetMatrixToStringFormat is called only when the value
            ' actually changes.
            If Not _MatrixElementFormat = value Then
                _MatrixElementFormat = value
                SetMatrixToStringFormat(_MatrixElementFormat)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creates n Normal entries; n of zero or less leaves the list empty. Formats are written to
    ''' the fields, not through the properties, so no overridden setter runs before the subclass has
    ''' set up its own data.
    ''' </summary>
    Public Sub New(ByVal n As Integer, Optional ByVal format As FractionFormats = FractionFormats.SubScriptIntegerFraction,
                   Optional ByVal mFormat As MatrixFormats = MatrixFormats.Equation)
        For x As Integer = 0 To n - 1
            _Variables.Add(VariableTypes.Normal)
        Next
        _FractionFormat = format
        _MatrixElementFormat = mFormat
    End Sub
    ''' <summary>
    ''' Same as the first constructor, but every one of the n entries gets the given type.
    ''' </summary>
    Public Sub New(ByVal n As Integer, ByVal type As VariableTypes, Optional ByVal format As FractionFormats = FractionFormats.SubScriptIntegerFraction,
                   Optional ByVal mFormat As MatrixFormats = MatrixFormats.Equation)
        For x As Integer = 0 To n - 1
            _Variables.Add(type)
        Next
        _FractionFormat = format
        _MatrixElementFormat = mFormat
    End Sub

    ''' <summary>
    ''' Copies the given types in order, one entry per element, so the array length sets the row's
    ''' variable count.
    ''' </summary>
    Public Sub New(ByVal varTypes As VariableTypes(), Optional ByVal format As FractionFormats = FractionFormats.SubScriptIntegerFraction,
                   Optional ByVal mFormat As MatrixFormats = MatrixFormats.Equation)
        _Variables.AddRange(varTypes)
        _FractionFormat = format
        _MatrixElementFormat = mFormat
    End Sub

    'Helper
    Protected Function DetermineVariableType(ByVal index As UInteger, Optional ByRef varCount As Dictionary(Of VariableTypes, UInteger) = Nothing) As String
        ' Without varCount the subscript is the position plus one. With varCount the type's
        ' counter is raised first and then used, so numbering runs per type. For types [Normal,
        ' Slack, Slack] this gives x₁, s₁, s₂ with a counter and x₁, s₂, s₃ without one. A counter
        ' dictionary must already hold a key for each counted type, or the += lookup fails.
        Select Case Variables(index)
            Case Enums.VariableTypes.Normal
                If varCount Is Nothing Then
                    Return String.Format("x{0}", MathFunctions.ConvertToSubScript(index + 1, ""))
                Else
                    varCount(VariableTypes.Normal) += 1
                    Return String.Format("x{0}", MathFunctions.ConvertToSubScript(varCount(VariableTypes.Normal), ""))
                End If
            ' Constants always use their position and never touch varCount.
            Case Enums.VariableTypes.Constant
                Return String.Format("c{0}", MathFunctions.ConvertToSubScript(index + 1, ""))
            Case Enums.VariableTypes.Artificial
                If varCount Is Nothing Then
                    Return String.Format("a{0}", MathFunctions.ConvertToSubScript(index + 1, ""))
                Else
                    varCount(VariableTypes.Artificial) += 1
                    Return String.Format("a{0}", MathFunctions.ConvertToSubScript(varCount(VariableTypes.Artificial), ""))
                End If
            Case Enums.VariableTypes.Slack
                If varCount Is Nothing Then
                    Return String.Format("s{0}", MathFunctions.ConvertToSubScript(index + 1, ""))
                Else
                    varCount(VariableTypes.Slack) += 1
                    Return String.Format("s{0}", MathFunctions.ConvertToSubScript(varCount(VariableTypes.Slack), ""))
                End If
            Case Enums.VariableTypes.Surplus
                If varCount Is Nothing Then
                    Return String.Format("su{0}", MathFunctions.ConvertToSubScript(index + 1, ""))
                Else
                    varCount(VariableTypes.Surplus) += 1
                    Return String.Format("su{0}", MathFunctions.ConvertToSubScript(varCount(VariableTypes.Surplus), ""))
                End If
            Case Enums.VariableTypes.ReducedCostCoefficient
                If varCount Is Nothing Then
                    Return String.Format("r{0}", MathFunctions.ConvertToSubScript(index + 1, ""))
                Else
                    varCount(VariableTypes.ReducedCostCoefficient) += 1
                    Return String.Format("r{0}", MathFunctions.ConvertToSubScript(varCount(VariableTypes.ReducedCostCoefficient), ""))
                End If
            ' The solution entry is always the bare label z, with no subscript and no counter
            ' change.
            Case Enums.VariableTypes.Solution
                Return String.Format("z")
            ' Any other type is labelled and counted as a normal x variable.
            Case Else
                If varCount Is Nothing Then
                    Return String.Format("x{0}", MathFunctions.ConvertToSubScript(index + 1, ""))
                Else
                    varCount(VariableTypes.Normal) += 1
                    Return String.Format("x{0}", MathFunctions.ConvertToSubScript(varCount(VariableTypes.Normal), ""))
                End If
        End Select
    End Function
End Class
End Namespace
