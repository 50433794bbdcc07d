' Names the visit phases of an Euler tour of a tree; values start at 1, so an unset zero matches
' no member.
Namespace Collections.Enums
    Public Enum EulerTourStates
        PreVisit = 1
        PostVisit = 2
        InVisit = 3
    End Enum
End Namespace
