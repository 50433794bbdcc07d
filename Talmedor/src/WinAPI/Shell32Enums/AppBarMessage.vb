Namespace WinAPI.Shell32Enums
    ''' <summary>
    ''' The ABM_* messages of SHAppBarMessage.
    ''' </summary>
    Public Enum AppBarMessage As Integer
        ''' <summary>
        ''' The values must match the native ABM_ numbers; [New] is bracketed because New is a
        ''' keyword.
        ''' </summary>
        [New] = 0
        Remove = 1
        QueryPos = 2
        SetPos = 3
        GetState = 4
        ''' <summary>
        ''' Fills the rectangle in AppBarData with the taskbar's screen position.
        ''' </summary>
        GetTaskbarPos = 5
        Activate = 6
        GetAutoHideBar = 7
        SetAutoHideBar = 8
        WindowPosChanged = 9
        SetState = 10
    End Enum
End Namespace
