' Input kinds numbered by declaration order: Mouse 0, Keyboard 1, Hardware 2.
Namespace WinAPI.User32Enums
    Public Enum InputType
        Mouse
        Keyboard
        Hardware
    End Enum
End Namespace
