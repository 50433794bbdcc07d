Namespace WinAPI.User32Enums
    ''' <summary>
    ''' The SW_* show commands of WINDOWPLACEMENT.showCmd.
    ''' </summary>
    Public Enum ShowWinCmd As Integer
        ''' <summary>
        ''' The numbers match the native SW_ constants, so a value can be passed straight through as
        ''' showCmd.
        ''' </summary>
        Hide = 0
        ShowNormal = 1
        ShowMinimized = 2
        ShowMaximized = 3
        ShowNoActivate = 4
        Show = 5
        Minimize = 6
        ShowMinNoActive = 7
        ShowNa = 8
        ''' <summary>
        ''' Returns a minimized or maximized window to its normal size and position.
        ''' </summary>
        Restore = 9
        ShowDefault = 10
        ForceMinimize = 11
    End Enum
End Namespace
