' Option bits for changing display settings. Low bits from &H1 to &H200 are options, and the three
' high bits &H10000000 to &H40000000 name reset choices.
Namespace WinAPI.User32Enums
    <Flags()>
    Public Enum ChangeDisplaySettingsFlags As UInteger
        None = &H0
        Updateregistry = &H1
        Test = &H2
        Fullscreen = &H4
        CdsGlobal = &H8
        SetPrimary = &H10
        Videoparameters = &H20
        EnableUnsafeModes = &H100
        DisableUnsafeModes = &H200
        Reset = &H40000000
        ResetEx = &H20000000
        Noreset = &H10000000
    End Enum
End Namespace
