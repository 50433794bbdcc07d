' Mouse event bits, each a distinct power of two from &H1 to &H8000, so a down and an up can be
' sent together. For example, LeftDown Or LeftUp gives &H6.
Namespace WinAPI.User32Enums
    <Flags()>
    Public Enum MouseEventF As UInteger
        Absolute = &H8000
        HWheel = &H1000
        Move = &H1
        MoveNoCoalesce = &H2000
        LeftDown = &H2
        LeftUp = &H4
        RightDown = &H8
        RightUp = &H10
        MiddleDown = &H20
        MiddleUp = &H40
        VirtualDesk = &H4000
        Wheel = &H800
        XDown = &H80
        XUp = &H100
    End Enum
End Namespace
