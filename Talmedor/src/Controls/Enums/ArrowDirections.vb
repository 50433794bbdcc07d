' Flag set of the four arrow directions, one bit each, so for example Left Or Up gives 5.
Namespace Controls.Enums
    <Flags()>
    Public Enum ArrowDirections
        Left = 1
        Right = 2
        Up = 4
        Down = 8
    End Enum
End Namespace
