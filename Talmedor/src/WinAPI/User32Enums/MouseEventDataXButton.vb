' Identifies the extra mouse buttons, 1 and 2.
Namespace WinAPI.User32Enums
    Public Enum MouseEventDataXButton As UInteger
        XButton1 = &H1
        XButton2 = &H2
    End Enum
End Namespace
