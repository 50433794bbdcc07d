' Matrix output option bits from 1 to 32, combinable with Or.
Namespace Math.LinearAlgebra.Enums
    <Flags()>
    Public Enum MatrixFormats
        MatrixRepresentation = 1
        NoBrackets = 2
        Draw = 4
        Equation = 8
        Solution = 16
        ShortEquation = 32
    End Enum
End Namespace
