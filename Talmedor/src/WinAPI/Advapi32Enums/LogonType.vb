' Logon kinds as sequential codes from 2 to 9, with 6 skipped.
Namespace WinAPI.Advapi32Enums
    Public Enum LogonType
        LogonInteractive = 2
        LogonNetwork = 3
        LogonBatch = 4
        LogonService = 5
        LogonUnlock = 7
        LogonNetworkCleartext = 8
        LogonNewCredentials = 9
    End Enum
End Namespace
