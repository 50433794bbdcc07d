' Logon provider choices, numbered 0 to 3 from the default.
Namespace WinAPI.Advapi32Enums
    Public Enum LogonProvider
        ProviderDefault = 0
        ProviderWinnt35 = 1
        ProviderWinnt40 = 2
        ProviderWinnt50 = 3
    End Enum
End Namespace
