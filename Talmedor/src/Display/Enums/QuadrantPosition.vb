Namespace Display.Enums
    Public Enum QuadrantPosition
        ''' <summary>
        ''' -1 lies outside the bit range, so it marks an unresolved quadrant.
        ''' </summary>
        Unknown = -1
        Q1 = 1
        Q2 = 2
        Q3 = 4
        Q4 = 8
    End Enum
End Namespace
