' The four screen edges, numbered 0 to 3 in declaration order, the same order as AppBarEdge.
Namespace Display.Enums
    Public Enum TaskBarPosition
        Left
        Top
        Right
        Bottom
    End Enum
End Namespace
