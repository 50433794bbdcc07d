' App bar state bits: AutoHide is 1 and AlwaysOnTop is 2, so both together give 3.
Namespace WinAPI.Shell32Enums
    Public Enum AppBarState
        AutoHide = 1
        AlwaysOnTop = 2
    End Enum
End Namespace
