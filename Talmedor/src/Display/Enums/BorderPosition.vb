Namespace Display.Enums
    ''' <summary>
    ''' The side or corner of a window a border element sits on.
    ''' </summary>
    Public Enum BorderPosition
        Left
        Right
        Top
        Bottom
        TopLeft
        TopRight
        BottomLeft
        BottomRight
    End Enum
End Namespace
