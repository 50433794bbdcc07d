' Keyboard event bits &H1 to &H8, combinable; for example KeyUp Or ScanCode is &HA.
Namespace WinAPI.User32Enums
    <Flags()>
    Public Enum KeyBoardEventF
        ExtendedKey = &H1
        KeyUp = &H2
        Unicode = &H4
        ScanCode = &H8
    End Enum
End Namespace
