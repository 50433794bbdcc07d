' Three-way containment answer; None is the default value zero, followed by Full at 1 and Partial
' at 2.
Namespace Controls.Enums
    Public Enum ContainmentTypes
        None
        Full
        [Partial]
    End Enum
End Namespace
