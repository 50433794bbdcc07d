' Display orientation as quarter turns clockwise, 0 to 3.
Namespace WinAPI.User32Enums
    Public Enum DmDisplayOrientation As UInteger
        Natural = 0
        Cw90 = 1
        Cw180 = 2
        Cw270 = 3
    End Enum
End Namespace
