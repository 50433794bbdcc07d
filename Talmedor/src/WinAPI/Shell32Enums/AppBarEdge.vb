' The four screen edges, numbered 0 to 3 in declaration order.
Namespace WinAPI.Shell32Enums
    Public Enum AppBarEdge
        Left
        Top
        Right
        Bottom
    End Enum
End Namespace
