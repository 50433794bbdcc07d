Namespace WinAPI.User32Enums
    ''' <summary>
    ''' Hardware scan codes (set 1) of KEYBDINPUT.wScan.
    ''' </summary>
    Public Enum ScanCode As Short
        None = 0
        Escape = &H1
        Enter = &H1C
        Space = &H39
    End Enum
End Namespace
