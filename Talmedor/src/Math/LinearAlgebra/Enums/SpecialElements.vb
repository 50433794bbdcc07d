' Values are grouped by tens: 1 and 2 for rows, 11 and 12 for columns, 21 to 29 for whole
' matrices, so the tens digit gives the group.
Namespace Math.LinearAlgebra.Enums
    Public Enum SpecialElements
        RowZero = 1
        RowNaturalBasis = 2
        ColumnZero = 11
        ColumnNaturalBasis = 12
        Unity = 21
        Empty = 22
        EmptySquare = 23
        UpperTriangular = 24
        UnitUpperTriangular = 25
        LowerTriangular = 26
        UnitLowerTriangular = 27
        StrictlyTriangular = 28
        Diagonal = 29
    End Enum
End Namespace
