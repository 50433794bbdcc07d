' Special mode numbers below zero, -1 and -2, chosen apart from ordinary non-negative mode
' indexes.
Namespace WinAPI.User32Enums
    <Flags()>
    Public Enum ModeNum
        EnumRegistrySettings = -2
        EnumCurrentSettings = -1
    End Enum
End Namespace
