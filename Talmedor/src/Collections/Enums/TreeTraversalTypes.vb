' Selects a tree traversal order; values start at 1, so zero matches no member.
Namespace Collections.Enums
    Public Enum TreeTraversalTypes
        PreOrder = 1
        PostOrder = 2
        BreadthFirst = 3
        InOrder = 4
        EulerTour = 5
    End Enum
End Namespace
