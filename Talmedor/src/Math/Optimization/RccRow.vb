' Holds one row of coefficients together with a per-position variable type list inherited from
' RowTyped and a separate solution value shown as z. Every constructor clones the incoming
' coefficient row, and the arithmetic operators always build a fresh RccRow instead of changing an
' operand. Coefficients and variable types are kept index-aligned by the insert, add and remove
' methods, which change both lists at the same position. Combining with an LpRow applies its ARow
' to the coefficients and its B to z, the way a tableau row operation would. Fraction and matrix
' formats are pushed down into the contained row so that its printed output matches this row.
Option Explicit On
Imports Talmedor.Math.Fractions
Imports Talmedor.Math.LinearAlgebra

Namespace Math.Optimization
    Public Class RccRow
        Inherits RowTyped

        ''' <summary>
        ''' Clones the coefficient row and the solution, and copies the variable types into a new
        ''' array. The four-argument constructor then clones the row once more and applies the
        ''' stored fraction format, so the clone shares no row or solution object with this
        ''' instance.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Return New RccRow(CType(Me._reducedCostCoefficients.Clone, Row), Me.Variables.ToArray, CType(Me._solution.Clone, LFraction), Me._FractionFormat)
        End Function
#Region "variables and porperties"

        ''' <summary>
        ''' The reference cannot change after construction, but its Values are changed in place by
        ''' InsertElement, AddElement and RemoveElement.
        ''' </summary>
        Private ReadOnly _reducedCostCoefficients As Row

        ''' <summary>
        ''' Gets the ReducedCostCoefficients as a row.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ReducedCostCoefficients() As Row
            Get
                Return Me._reducedCostCoefficients
            End Get
        End Property

        ''' <summary>
        ''' Stored by reference. The constructors keep the caller's object rather than a copy, and
        ''' the setter does the same.
        ''' </summary>
        Private _solution As LFraction

        ''' <summary>
        ''' Gets or sets the value of the Solution of the RccRow.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Solution() As LFraction
            Get
                Return Me._solution
            End Get
            Set(ByVal value As LFraction)
                ' The value is replaced only when the <> operator reports a difference, so
                ' assigning an equal fraction keeps the existing object and its format.
                If Me._solution <> value Then
                    Me._solution = value
                End If
            End Set
        End Property

#End Region
#Region "new"

        ''' <summary>
        ''' Creates a new RccRow.
        ''' </summary>
        ''' <param name="cc">The Rows represent the ReducedCostCoefficients.</param>
        ''' <param name="solution">The value of the solution of this RccRow. Can be Nothing.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal cc As Row, Optional ByVal solution As LFraction = Nothing)
            ' The base receives the element count and a single ReducedCostCoefficient type rather
            ' than a type array. The fixed fraction format passed here is then overwritten by the
            ' coefficient row's own format further down.
            MyBase.New(CInt(cc.M), Enums.VariableTypes.ReducedCostCoefficient, Fractions.Enums.FractionFormats.SubScriptIntegerFraction, LinearAlgebra.Enums.MatrixFormats.Equation)
            Me._reducedCostCoefficients = CType(cc.Clone, Row)
            ' A missing solution becomes zero in the coefficient row's format, so z always exists
            ' for ToString, the operators and SetFractionFormat.
            If solution Is Nothing Then
                Me._solution = New LFraction(0, cc.FractionFormat)
            Else
                Me._solution = solution
                ' Because the passed object itself is kept, changing its Format here also changes
                ' the instance the caller holds.
                Me._solution.Format = cc.FractionFormat
            End If
            ' The fraction and matrix formats are taken from the cloned row, so this row and its
            ' coefficients start out formatted alike.
            Me._FractionFormat = Me._reducedCostCoefficients.FractionFormat
            Me._MatrixElementFormat = Me._reducedCostCoefficients.MatrixElementFormat
        End Sub

        ''' <summary>
        ''' Creates a new RccRow.
        ''' </summary>
        ''' <param name="cc">The Rows represent the ReducedCostCoefficients.</param>
        ''' <param name="solution">The value of the solution of this RccRow. Can be Nothing.</param>
        ''' <param name="format">The format of the fractions.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal cc As Row, ByVal solution As LFraction, ByVal format As Fractions.Enums.FractionFormats)
            ' The constructor used by every arithmetic operator. It takes no type array, so
            ' results get their types from this base call rather than from the operands.
            MyBase.New(CInt(cc.M), Enums.VariableTypes.ReducedCostCoefficient, format, LinearAlgebra.Enums.MatrixFormats.Equation)
            Me._reducedCostCoefficients = CType(cc.Clone, Row)
            If solution Is Nothing Then
                Me._solution = New LFraction(0, cc.FractionFormat)
            Else
                Me._solution = solution
            End If
            ' Applies the requested format to this row, to its cloned coefficients and to the
            ' solution, which overrides whatever format the solution arrived with.
            Me.SetFractionFormat(format)
        End Sub

        ''' <summary>
        ''' Creates a new RccRow.
        ''' </summary>
        ''' <param name="cc">The Rows represent the ReducedCostCoefficients.</param>
        ''' <param name="solution">The value of the solution of this RccRow. Can be Nothing.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal cc As Row, ByVal varTypes() As Enums.VariableTypes, Optional ByVal solution As LFraction = Nothing)
            ' The variable types come from varTypes. Their count is expected to match cc.M, since
            ' later edits treat the two lists as index-aligned.
            MyBase.New(varTypes, Fractions.Enums.FractionFormats.SubScriptIntegerFraction, LinearAlgebra.Enums.MatrixFormats.Equation)
            Me._reducedCostCoefficients = CType(cc.Clone, Row)
            If solution Is Nothing Then
                Me._solution = New LFraction(0, cc.FractionFormat)
            Else
                Me._solution = solution
                Me._solution.Format = cc.FractionFormat
            End If
            Me._FractionFormat = Me._reducedCostCoefficients.FractionFormat
            Me._MatrixElementFormat = Me._reducedCostCoefficients.MatrixElementFormat
        End Sub

        ''' <summary>
        ''' Creates a new RccRow.
        ''' </summary>
        ''' <param name="cc">The Rows represent the ReducedCostCoefficients.</param>
        ''' <param name="solution">The value of the solution of this RccRow. Can be Nothing.</param>
        ''' <param name="format">THe format of the fractions.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal cc As Row, ByVal varTypes() As Enums.VariableTypes, ByVal solution As LFraction, ByVal format As Fractions.Enums.FractionFormats)
            ' Like the varTypes constructor above, but the explicit format wins over the
            ' coefficient row's format through SetFractionFormat.
            MyBase.New(varTypes, format, LinearAlgebra.Enums.MatrixFormats.Equation)
            Me._reducedCostCoefficients = CType(cc.Clone, Row)
            If solution Is Nothing Then
                Me._solution = New LFraction(0, cc.FractionFormat)
            Else
                Me._solution = solution
            End If
            Me.SetFractionFormat(format)
        End Sub
#End Region
#Region "functions / subs"

        ''' <summary>
        ''' Sets the FractionFormat of the RccRow.
        ''' </summary>
        ''' <param name="format"></param>
        ''' <remarks></remarks>
        Public Overrides Sub SetFractionFormat(ByVal format As Fractions.Enums.FractionFormats)
            ' All three places that hold a format are updated together, so the coefficients, the
            ' solution and this row's own setting stay consistent.
            Me._FractionFormat = format
            Me._reducedCostCoefficients.SetFractionFormat(format)
            ' Changes the Format on the stored solution object, which may be the instance a caller
            ' passed in.
            Me._solution.Format = format
        End Sub

        Public Overrides Sub SetMatrixToStringFormat(ByVal format As LinearAlgebra.Enums.MatrixFormats)
            Me._MatrixElementFormat = format
            Me._reducedCostCoefficients.MatrixElementFormat = format
        End Sub

        ''' <summary>
        ''' Builds "label=value" pairs separated by ", " and then appends "; z=" with the solution.
        ''' For example, coefficients 2 and -1 with labels L1 and L2 and z=0 give "L1=2, L2=-1;
        ''' z=0".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim rstr As String = String.Empty
            ' A new dictionary with every variable type at zero is passed to DetermineVariableType
            ' at each index, so whatever that method records starts over on each ToString call.
            Dim VariableNumberPerType As New Dictionary(Of Enums.VariableTypes, UInt32) From {{Enums.VariableTypes.Normal, 0UI},
                                                                        {Enums.VariableTypes.Artificial, 0UI},
                                                                        {Enums.VariableTypes.Slack, 0UI},
                                                                        {Enums.VariableTypes.Surplus, 0UI},
                                                                        {Enums.VariableTypes.ReducedCostCoefficient, 0UI},
                                                                        {Enums.VariableTypes.Solution, 0UI},
                                                                        {Enums.VariableTypes.Constant, 0UI}}
            For i = 0 To Me._reducedCostCoefficients.M - 1
                ' The last element is written without the trailing separator. With zero elements
                ' the loop does nothing and only "; z=..." is produced.
                If i = Me._reducedCostCoefficients.M - 1 Then
                    rstr &= String.Format("{1}={0}",
                                                Me._reducedCostCoefficients.Values(CInt(i)).ToString,
                                                Me.DetermineVariableType(CUInt(i), VariableNumberPerType))
                Else
                    rstr &= String.Format("{1}={0}, ",
                                          Me._reducedCostCoefficients.Values(CInt(i)).ToString,
                                          Me.DetermineVariableType(CUInt(i), VariableNumberPerType))
                End If
            Next
            ' The solution is formatted through its own ToString, using the format set on it.
            rstr &= String.Format("; z={0}", Me._solution)
            Return rstr
        End Function

        Public Overrides Function ToStringMatrix() As String
            Throw New NotImplementedException()
        End Function

        Public Overrides Function ToStringNoBrackets() As String
            Throw New NotImplementedException()
        End Function

        Public Overrides Function ToStringEquation() As String
            Throw New NotImplementedException()
        End Function

        Public Overrides Function ToStringDraw() As String
            Throw New NotImplementedException()
        End Function

        Public Overrides Function ToStringShortEquation() As String
            Throw New NotImplementedException()
        End Function

        Public Overrides Function ToStringSolution() As String
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Inserts an element of type Enums.VariableTypes.ReducedCostCoefficient at the index specified by the index.
        ''' </summary>
        ''' <param name="value"></param>
        ''' <param name="index"></param>
        ''' <remarks></remarks>
        Public Overloads Sub InsertElement(ByVal value As LFraction, ByVal index As Integer)
            ' Inserts with the ReducedCostCoefficient type, so callers that only supply a value
            ' still keep the two lists aligned.
            Me.InsertElement(value, index, Enums.VariableTypes.ReducedCostCoefficient)
        End Sub

        Public Overrides Sub InsertElement(ByVal value As LFraction, ByVal index As Integer, ByVal type As Enums.VariableTypes)
            ' Only -1 means append. Any other index goes straight to Insert on both lists.
            If index = -1 Then
                Me._reducedCostCoefficients.Values.Add(CType(value.Clone, LFraction))
                Me._Variables.Add(type)
                Exit Sub
            End If
            ' The value is cloned, so later changes to the caller's fraction do not reach this
            ' row. The type is inserted at the same index to keep the lists aligned.
            Me._reducedCostCoefficients.Values.Insert(index, CType(value.Clone, LFraction))
            Me._Variables.Insert(index, type)
        End Sub

        ''' <summary>
        ''' Adds an element of type Enums.VariableTypes.ReducedCostCoefficient at the end of the RccRow.
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Public Overloads Sub AddElement(ByVal value As LFraction)
            Me.AddElement(value, Enums.VariableTypes.ReducedCostCoefficient)
        End Sub

        Public Overrides Sub AddElement(ByVal value As LFraction, ByVal type As Enums.VariableTypes)
            Me._reducedCostCoefficients.Values.Add(CType(value.Clone, LFraction))
            Me._Variables.Add(type)
        End Sub

        Public Overrides Sub RemoveElement(ByVal index As Integer)
            ' Removing from both lists at the same index keeps every remaining coefficient paired
            ' with its variable type.
            Me._reducedCostCoefficients.Values.RemoveAt(index)
            Me.Variables.RemoveAt(index)
        End Sub
#End Region
#Region "Operators"
        Public Shared Operator *(a As Int32, b As RccRow) As RccRow
            ' Scales the coefficients and z by the same factor. For example, 2 times coefficients
            ' 1 and -3 with z=4 gives 2 and -6 with z=8.
            Return New RccRow(a * b._reducedCostCoefficients, a * b._solution, b._FractionFormat)
        End Operator

        Public Shared Operator *(a As RccRow, b As Int32) As RccRow
            Return b * a
        End Operator

        Public Shared Operator *(a As UInt32, b As RccRow) As RccRow
            ' The UInt32 factor is converted to Long before it is multiplied with the solution.
            ' The coefficient row is multiplied by the original value.
            Return New RccRow(a * b._reducedCostCoefficients, CType(a, Long) * b._solution, b._FractionFormat)
        End Operator

        Public Shared Operator *(a As RccRow, b As UInt32) As RccRow
            Return b * a
        End Operator

        Public Shared Operator *(a As Int64, b As RccRow) As RccRow
            Return New RccRow(a * b._reducedCostCoefficients, a * b._solution, b._FractionFormat)
        End Operator

        Public Shared Operator *(a As RccRow, b As Int64) As RccRow
            Return b * a
        End Operator

        Public Shared Operator *(a As LFraction, b As RccRow) As RccRow
            Return New RccRow(a * b._reducedCostCoefficients, a * b._solution, b._FractionFormat)
        End Operator

        Public Shared Operator *(a As RccRow, b As LFraction) As RccRow
            Return b * a
        End Operator

        Public Shared Operator /(a As RccRow, b As Int32) As RccRow
            ' Divides the coefficients and the solution by the same divisor and keeps a's fraction
            ' format. The result is a new row, and a is left unchanged.
            Return New RccRow(a._reducedCostCoefficients / b, a._solution / b, a._FractionFormat)
        End Operator

        Public Shared Operator /(a As RccRow, b As UInt32) As RccRow
            Return New RccRow(a._reducedCostCoefficients / b, a._solution / CType(b, Long), a._FractionFormat)
        End Operator

        Public Shared Operator /(a As RccRow, b As Int64) As RccRow
            Return New RccRow(a._reducedCostCoefficients / b, a._solution / b, a._FractionFormat)
        End Operator

        Public Shared Operator /(a As RccRow, b As LFraction) As RccRow
            Return New RccRow(a._reducedCostCoefficients / b, a._solution / b, a._FractionFormat)
        End Operator

        Public Shared Operator -(a As RccRow, b As RccRow) As RccRow
            Return New RccRow(a._reducedCostCoefficients - b._reducedCostCoefficients, a._solution - b._solution, a._FractionFormat)
        End Operator

        Public Shared Operator -(ByVal a As RccRow, ByVal b As LpRow) As RccRow
            ' Subtracts the LpRow's ARow from the coefficients and its B from z. For example,
            ' coefficients 3 and -2 with z=0, minus ARow 1 and 1 with B=4, gives 2 and -3 with
            ' z=-4. The result keeps a's format.
            Return New RccRow(a._reducedCostCoefficients - b.ARow, a._solution - b.B, a._FractionFormat)
        End Operator

        Public Shared Operator +(a As RccRow, b As RccRow) As RccRow
            Return New RccRow(a._reducedCostCoefficients + b._reducedCostCoefficients, a._solution + b._solution, a._FractionFormat)
        End Operator

        Public Shared Operator +(ByVal a As RccRow, ByVal b As LpRow) As RccRow
            Return New RccRow(a._reducedCostCoefficients + b.ARow, a._solution + b.B, a._FractionFormat)
        End Operator

        Public Shared Operator -(a As RccRow) As RccRow
            ' Negation reuses the Int32 multiplication, so it also produces a new row built by the
            ' three-argument constructor.
            Return -1 * a
        End Operator

        ''' <summary>
        ''' Two rows are equal when their coefficient rows and solutions compare equal. Variable
        ''' types and formats are not compared.
        ''' </summary>
        Public Shared Operator =(ByVal a As RccRow, ByVal b As RccRow)
            If a._reducedCostCoefficients = b._reducedCostCoefficients AndAlso a._solution = b._solution Then
                Return True
            End If
            Return False
        End Operator

        Public Shared Operator <>(ByVal a As RccRow, ByVal b As RccRow)
            Return Not a = b
        End Operator

#End Region
    End Class
End Namespace
