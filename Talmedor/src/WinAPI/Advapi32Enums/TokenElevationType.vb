' Token elevation kinds, numbered 1 to 3; zero matches none.
Namespace WinAPI.Advapi32Enums
    Public Enum TokenElevationType
        [Default] = 1
        Full = 2
        Limited = 3
    End Enum
End Namespace
