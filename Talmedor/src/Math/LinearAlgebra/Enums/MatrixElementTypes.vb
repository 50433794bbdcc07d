' Chooses whether a matrix element is a row (1) or a column (2).
Namespace Math.LinearAlgebra.Enums
    Public Enum MatrixElementTypes
        Row = 1
        Column = 2
    End Enum
End Namespace
